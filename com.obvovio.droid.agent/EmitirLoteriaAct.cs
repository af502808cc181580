using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Android.Graphics.Drawables;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// The views and wiring the number-game screens share (Keno, Quina and Sena Zenvivik, Lotinha,
	/// Lotinha Zenvivik, Super 6, Super Mania): pick numbers, quick picks, draws, value, emit,
	/// recover, reprint and results. Each screen binds its own bet through Tela.
	/// </summary>
	public abstract class EmitirLoteriaAct : GActivity
	{
		public ImageView ivexcluir;
		public ImageView ivfinalizar;
		public ImageView ivrecuperar;
		public LinearLayout llcliente;
		public TextView tvcliente;
		public TextView tvfaixa;
		public LinearLayout llsurpresinha;
		public LinearLayout llvalor;
		public TextView tvvaloraposta;
		public TextView tvvalorapagar;
		public TextView tvpremio;
		/// <summary>
		/// Super 6, Lotinha, Lotinha Zenvivik and Super Mania name the prize view so; it is tvpremio.
		/// </summary>
		public TextView tvvalorpremio;
		public LinearLayout llsurpresinhas;
		public GridView gvsurpresinhas;
		public EmitirLoteriaSurpresinhasAdp SurpresinhasAdp;
		public GridView gvfaixas;
		public GridView gvdezenas;
		public EmitirLoteriaDezenasAdp DezenasAdp;
		public GridView gvapostas;
		public EmitirLoteriaApostasAdp ApostasAdp;
		public GridView gvextracoes;
		public EmitirLoteriaExtracoesAdp ExtracoesAdp;

		protected EmitirLoteriaTela Tela;

		/// <summary>
		/// Starts a new empty bet, replacing the previous one.
		/// </summary>
		public abstract void EmitirAposta();

		/// <summary>
		/// Builds the screen; criar then makes the tiers adapter and the first bet. With no open
		/// draw the screen closes and only a toast says why.
		/// </summary>
		protected void Montar(string titulo, string corHeader, TipoAposta.ENTipo tipo, Func<List<ExtracaoWorkForceAux>> extracoes, int primeira, int ultima,
			EmitirLoteriaTela tela, Action<GActivity> reimpressao, Action criar)
		{
			string loc = "a";
			try
			{
				Tela = tela;
				SetContentView(Resource.Layout.emitirsuper5);
				AttachFloatLeftMenu(Contexto.Ctx.GetMainMenu(this));
				var menu = new List<GDispatcher>();
				menu.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Reimpressão", Resource.Drawable.reimpressao_wf, "REIMPRESSAO_WF", () => reimpressao(this), null, true, ""));
				menu.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Consultar Resultados", Resource.Drawable.consultarresultados_wf, "CONSULTARESULTADOS_WF", () => Resultado.ConsultarResultadosGeral(this, tipo), null, false, ""));
				Contexto.Ctx.AddComumRightMenu(this, menu);
				AttachFloatRightMenu(menu);
				SetTitulo(titulo);
				ActionBar.SetBackgroundDrawable(new ColorDrawable(Android.Graphics.Color.ParseColor(corHeader)));

				loc = "a04";
				if (extracoes().Count == 0)
				{
					Finish();
					throw new FieldAccessException("Nenhuma Extração Liberada");
				}

				loc = "a05";
				ivexcluir = FindViewById<ImageView>(Resource.Id.ivexcluir);
				ivfinalizar = FindViewById<ImageView>(Resource.Id.ivfinalizar);
				ivrecuperar = FindViewById<ImageView>(Resource.Id.ivrecuperar);
				llcliente = FindViewById<LinearLayout>(Resource.Id.llcliente);
				tvcliente = FindViewById<TextView>(Resource.Id.tvcliente);
				tvfaixa = FindViewById<TextView>(Resource.Id.tvfaixa);
				llsurpresinha = FindViewById<LinearLayout>(Resource.Id.llsurpresinha);
				llvalor = FindViewById<LinearLayout>(Resource.Id.llvalor);
				tvvaloraposta = FindViewById<TextView>(Resource.Id.tvvaloraposta);
				tvvalorapagar = FindViewById<TextView>(Resource.Id.tvvalorapagar);
				tvpremio = FindViewById<TextView>(Resource.Id.tvpremio);
				tvvalorpremio = tvpremio;
				llsurpresinhas = FindViewById<LinearLayout>(Resource.Id.llsurpresinhas);
				gvsurpresinhas = FindViewById<GridView>(Resource.Id.gvsurpresinhas);
				gvfaixas = FindViewById<GridView>(Resource.Id.gvfaixas);
				gvdezenas = FindViewById<GridView>(Resource.Id.gvdezenas);
				gvapostas = FindViewById<GridView>(Resource.Id.gvapostas);
				gvextracoes = FindViewById<GridView>(Resource.Id.gvextracoes);

				loc = "a08";
				SurpresinhasAdp = new EmitirLoteriaSurpresinhasAdp(tela);
				gvsurpresinhas.Adapter = SurpresinhasAdp;
				DezenasAdp = new EmitirLoteriaDezenasAdp(tela, primeira, ultima);
				gvdezenas.Adapter = DezenasAdp;
				ApostasAdp = new EmitirLoteriaApostasAdp(tela);
				gvapostas.Adapter = ApostasAdp;
				ExtracoesAdp = new EmitirLoteriaExtracoesAdp(tela, extracoes);
				gvextracoes.Adapter = ExtracoesAdp;

				loc = "a11";
				ivexcluir.Click += (s, e) => GDialog.ShowOptions(this, "Excluir Jogo", "", "Sim", () => { GToast.Show("Excluir Aposta", true); EmitirAposta(); }, "Não", () => { });
				ivfinalizar.Click += (s, e) => InformarValor(true);
				ivrecuperar.Click += (s, e) => com.obvovio.droid.agent.Aposta.RecuperarAposta(this, tipo, tvcliente.Text);
				llcliente.Click += (s, e) => Utils.InformarCliente(x => tvcliente.Text = x, this, tvcliente.Text);
				llvalor.Click += (s, e) => InformarValor(false);
				llsurpresinha.Click += (s, e) =>
				{
					llsurpresinhas.Visibility = ViewStates.Visible;
					// As many quick picks as the bet has sets.
					tela.SetSurpresinhas(tela.Dezenasx().Count);
				};

				loc = "a17";
				criar();
			}
			catch (FieldAccessException f)
			{
				GToast.Show(f.Message, false, ToastLength.Long);
			}
			catch (Exception ex)
			{
				GToast.Show("Erro Create na:" + ex.Message + " Loc:" + loc, true);
				GDialog.ShowErrorx(this, ex, loc);
			}
		}

		/// <summary>
		/// Asks the bet's value; when finalizing, the bet is then confirmed and sent. The limits
		/// are checked by the bet before sending.
		/// </summary>
		void InformarValor(bool finalizando)
		{
			if (com.obvovio.droid.agent.Aposta.Ocupado)
			{
				return;
			}
			Utils.InformarValor(x =>
			{
				Tela.SetValorEspecie(x);
				if (finalizando)
				{
					Tela.SolicitarConfirmacaox(this);
				}
			}, this, "Valor da Aposta", Tela.VlApostaBruta());
		}

		/// <summary>
		/// Reprints the last ticket when it was of this product (tp, compared in lower case as
		/// Contexto does) and is within the reprint time limit; any other last document goes to the
		/// generic reprint.
		/// </summary>
		public static void SolicitarReimpressao<T>(GActivity act, string tp, string chave, Func<GActivity, T, bool, string, Task> direcionar)
		{
			try
			{
				if (Contexto.Ctx.LoadTpUltDoc().ToLower() != tp)
				{
					Contexto.Ctx.ReimpressaoUltimoDocumento(act);
					return;
				}
				var sultresp = Contexto.Ctx.ConfigApp.Load(chave, "", true);
				if (sultresp == "")
				{
					throw new Exception("última Aposta Não Localizada");
				}
				if (DateTime.Now.Subtract(Contexto.Ctx.LoadHrUltDoc()).TotalMinutes > Contexto.Ctx.AuthResp.ConfigsComum.ReimpresaoLimiteMinutos)
				{
					throw new Exception("Tempo para reimpressão excedido.");
				}
				var ultresp = Utils.DeserializeFromString<T>(sultresp);
				new ReimpressaoPicker(act, async x => await direcionar(act, ultresp, true, x), x => { }).Show();
			}
			catch (Exception ex)
			{
				GDialog.ShowErrorx(act, ex, "Erro Reimpressão de Aposta");
			}
		}
	}
}
