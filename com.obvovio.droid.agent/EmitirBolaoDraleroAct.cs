/*
 * Builds the single-screen entry form for a lottery-pool bet and wires its controls to the current
 * EmitirBolaoDralero instance held in Aposta. OnCreate inflates the layout, binds the views, sets
 * a fresh adapter on each of the four grids and attaches click handlers, then calls EmitirAposta
 * to start a new bet. The adapters reach this screen through the static Currentx, reading Aposta
 * and LayoutInflater from it, so Currentx must be set before any grid is bound.
 * SolicitarReimpressao is static so it can reprint the last pool slip from any GActivity.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using Android.OS;
using Android.Graphics.Drawables;
using Android.Graphics;
using Android.Text;
using Android.Views.InputMethods;
using Newtonsoft.Json;
using Android.Util;
using Debug = System.Diagnostics.Debug;
using AndroidX.Work;
using BelroVan.Pcl.Dto;
using Orientation = Android.Widget.Orientation;
using Android.Views.Animations;
using Android.Provider;
using Android.Net;
using TextAlignment = Android.Views.TextAlignment;

using Pco = BelroVan.Pcl.Dto;
using AndroidX.ViewPager.Widget;
using Newtonsoft.Json.Linq;




namespace com.obvovio.droid.agent
{
	/// <summary>
	/// ConfigChanges.Orientation tells Android the activity handles orientation changes itself, so
	/// they do not recreate it and discard Aposta.
	/// </summary>
	[Activity(Label = "Bolao Max", LaunchMode = LaunchMode.SingleInstance, ConfigurationChanges = ConfigChanges.Orientation, Theme = "@style/BolaoDraleroTheme", ScreenOrientation = ScreenOrientation.Portrait)]
	public class EmitirBolaoDraleroAct : GActivity
	{

		/// <summary>
		/// The two foreground colors are shared with every adapter: white text marks a selected
		/// cell and near-black marks an unselected one.
		/// </summary>
		public static Android.Graphics.Color CorHeader = Android.Graphics.Color.ParseColor("#176028");
		public static Android.Graphics.Color CorForeSelecionada = Android.Graphics.Color.ParseColor("#ffffff");
		public static Android.Graphics.Color CorForeNaoSelecionada = Android.Graphics.Color.ParseColor("#1f1f1f");
		public LinearLayout llpremio;
		public TextView tvpremio;
		
		public ImageView ivexcluir;
		public ImageView ivfinalizar;
		public ImageView ivrecuperar;

		public LinearLayout llcliente;
		public TextView tvcliente;
		public LinearLayout llsurpresinha;
		public TextView tvfaixa;

		public LinearLayout llvalor;
		public TextView tvvaloraposta;
		public TextView tvvalorapagar;
		public TextView tvvalorpremio;

		public LinearLayout llsurpresinhas;
		public GridView gvsurpresinhas;
		public EmitirBolaoDraleroSurpresinhasAdp SurpresinhasAdp;

		public GridView gvdezenas;
		public EmitirBolaoDraleroDezenasAdp DezenasAdp;

		public GridView gvapostas;
		public EmitirBolaoDraleroApostasAdp ApostasAdp;
		
		public GridView gvextracoes;
		public EmitirBolaoDraleroExtracoesAdp ExtracoesAdp;

		/// <summary>
		/// Holds the most recently created instance; every adapter reads Aposta and LayoutInflater
		/// through it.
		/// </summary>
		public static EmitirBolaoDraleroAct Currentx;

		/// <summary>
		/// The bet being edited. EmitirAposta replaces it and OnBackPressed sets it to null; the
		/// adapters treat null as an empty bet.
		/// </summary>
		public EmitirBolaoDralero Aposta;

		protected override void OnCreate(Bundle bundle)
		{
			// Records the last step reached so an unexpected exception can be reported with where
			// it happened.
			string loc = "";
			try
			{
				base.OnCreate(bundle);
				SetContentView(Resource.Layout.aposta_emitir);

				Currentx = this;

				AttachFloatLeftMenu( Contexto.Ctx.GetMainMenu(this));
				AttachFloatRightMenu(GetRightMenu());

				LinearLayout vvcontent = (LinearLayout)LayoutInflater.Inflate(Resource.Layout.bn_emitir_default_layout, null);
				vvcontent.LayoutParameters = new ViewGroup.LayoutParams(-1, -1);
				this.xabllmain.AddView(vvcontent);

				SetTitulo("Bolão Max");
				loc = "a03";

				ActionBar.SetBackgroundDrawable(new ColorDrawable(CorHeader));

				// With no open draws the screen closes, and the FieldAccessException is caught by
				// the first handler below, which shows only a toast and skips the error dialog.
				if(Contexto.Ctx.ExtracoesBolaoDralero.Count == 0){
					Finish();
					throw new FieldAccessException("Nenhuma Extração Liberada");
				}

				loc = "a05";
				llpremio = FindViewById<LinearLayout>(Resource.Id.llpremio);
				tvpremio = FindViewById<TextView>(Resource.Id.tvpremio);
				ivexcluir = FindViewById<ImageView>(Resource.Id.ivexcluir);
				ivfinalizar = FindViewById<ImageView>(Resource.Id.ivfinalizar);
				ivrecuperar = FindViewById<ImageView>(Resource.Id.ivrecuperar);

				loc = "a06";
				llcliente = FindViewById<LinearLayout>(Resource.Id.llcliente);
				tvcliente = FindViewById<TextView>(Resource.Id.tvcliente);
				tvfaixa = FindViewById<TextView>(Resource.Id.tvfaixa);
				llsurpresinha = FindViewById<LinearLayout>(Resource.Id.llsurpresinha);

				llvalor = FindViewById<LinearLayout>(Resource.Id.llvalor);
				tvvaloraposta = FindViewById<TextView>(Resource.Id.tvvaloraposta);
				tvvalorapagar = FindViewById<TextView>(Resource.Id.tvvalorapagar);
				tvvalorpremio = FindViewById<TextView>(Resource.Id.tvvalorpremio);

				loc = "a07";
				llsurpresinhas = FindViewById<LinearLayout>(Resource.Id.llsurpresinhas);
				gvsurpresinhas = FindViewById<GridView>(Resource.Id.gvsurpresinhas);
				gvdezenas = FindViewById<GridView>(Resource.Id.gvdezenas);
				gvapostas = FindViewById<GridView>(Resource.Id.gvapostas);
				gvextracoes = FindViewById<GridView>(Resource.Id.gvextracoes);

				loc = "a08";
				SurpresinhasAdp = new EmitirBolaoDraleroSurpresinhasAdp();
				gvsurpresinhas.Adapter = SurpresinhasAdp;

				loc = "a09";
				DezenasAdp = new EmitirBolaoDraleroDezenasAdp();
				gvdezenas.Adapter = DezenasAdp;

				loc = "a092";
				ApostasAdp = new EmitirBolaoDraleroApostasAdp();
				gvapostas.Adapter = ApostasAdp;

				loc = "a10";
				ExtracoesAdp = new EmitirBolaoDraleroExtracoesAdp();
				gvextracoes.Adapter = ExtracoesAdp;

				loc = "a11";
				// A tap on the background acts as finalize, but only while the finalize icon is
				// visible.
				vvcontent.Click += (s,e)=>{
					if(ivfinalizar.Visibility == ViewStates.Visible)
						ivfinalizar.PerformClick();
				};

				ivexcluir.Click += (s, e) => 
				{
					GDialog.ShowOptions(this, "Excluir Jogo", "", "Sim", ()=>{
						ExcluirAposta();
					}, "Não", ()=>{}); 
				};

				loc = "a12";
				llpremio.Click += (s, e) => { Aposta.SolicitarConfirmacaox(this); };

				ivfinalizar.Click += (s, e) => { Aposta.SolicitarConfirmacaox(this); };

				loc = "a13";
				ivrecuperar.Click += (s, e) => { com.obvovio.droid.agent.Aposta.RecuperarAposta(this, TipoAposta.ENTipo.BN, tvcliente.Text); };

				loc = "a14";
				llcliente.Click += (s, e) => 
				{
					Utils.InformarCliente((c) => tvcliente.Text = c, this, tvcliente.Text);
				};

				loc = "a15";

				loc = "a152";

				loc = "a16";
				// Shows the bet-count grid and passes the current number of bets, so the selection
				// starts from the count already held.
				llsurpresinha.Click += (s, e) => 
				{
					llsurpresinhas.Visibility = ViewStates.Visible;
					Aposta.SetSurpresinhas(Aposta.Dezenasx.Count);
				};

				loc = "a17";
				// Runs after the adapters and handlers exist, because EmitirAposta hides the count
				// grid and notifies DezenasAdp.
				EmitirAposta();

				loc = "a19";

                loc = "a99";
				tvvaloraposta.PerformClick();

			}
			catch (FieldAccessException e)
			{
				GToast.Show(e.Message, false, ToastLength.Long);
			}
			catch (Exception e)
			{
				GToast.Show("Erro Create na:" + e.Message + " Loc:" + loc, true);
				GDialog.ShowErrorx(this, e, loc);
			}
		}

		protected override void OnResume()
		{
			base.OnResume();
		}

		public override void OnBackPressed()
		{
			try
			{
				// Clearing the bet first means any grid bound afterwards sees an empty bet.
				Aposta = null;
			}
			catch (Exception e)
			{ Utils.Nada(e); }
			base.OnBackPressed();
		}

		protected override void OnPause()
		{
			base.OnPause();
		}

		/// <summary>
		/// Discards the current bet and starts a new one; it runs at creation and again after the
		/// delete confirmation.
		/// </summary>
		public void EmitirAposta()
		{
			llsurpresinhas.Visibility = ViewStates.Gone;
			this.Aposta = new EmitirBolaoDralero(this);
			gvdezenas.RequestFocus();
			DezenasAdp.NotifyDataSetChanged();
		}

		private void ExcluirAposta()
		{
			GToast.Show("Excluir Aposta");
			EmitirAposta();
		}

		private List<GDispatcher> GetRightMenu()
		{
			var retorno = new List<GDispatcher>();

			// The reprint entry goes first, then AddComumRightMenu appends the shared entries to
			// the same list.
			retorno.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Reimpressão", Resource.Drawable.ic_menu_print, "REIMPRESSAO_WF", () => SolicitarReimpressao(this),null, true));

			Contexto.Ctx.AddComumRightMenu(this, retorno);
			return retorno;
		}

		/// <summary>
		/// When the last document was not of type "bn", the general reprint handles it. Otherwise
		/// the stored response is checked and deserialized, and a picker is shown whose choice is
		/// passed to DirecionarSlip.
		/// </summary>
		public static void SolicitarReimpressao(GActivity act)
		{
			try
			{
				if (Contexto.Ctx.LoadTpUltDoc() != "bn")
				{
					Contexto.Ctx.ReimpressaoUltimoDocumento(act);

				}
				else
				{
					var auxerp = Contexto.Ctx.ConfigApp.Load("ultimabnresp", "");
					if (auxerp == "") throw new Exception("última Aposta Não Localizada");

					// Example: with a limit of 10 minutes and the last document issued 12 minutes
					// ago, 12 > 10 and the reprint is refused.
					if ((DateTime.Now - Contexto.Ctx.LoadHrUltDoc()).TotalMinutes > Contexto.Ctx.AuthResp.ConfigsComum.ReimpresaoLimiteMinutos)
						throw new Exception("Tempo para reimpressão excedido.");

					var ultreq = Utils.DeserializeFromString<EmitirBolaoDraleroResp>(auxerp);
					var picker = new ReimpressaoPicker(act, async x => await EmitirBolaoDralero.DirecionarSlip(act, ultreq, true, x), x => { });
					picker.Show();
				}
			}
			catch (Exception e)
			{
				GDialog.ShowErrorx(act, e, "Erro Reimpressão de Aposta");
			}
		}
	}
}
