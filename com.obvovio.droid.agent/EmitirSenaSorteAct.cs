/*
 * Builds the Sena Zenvivik bet screen on the shared EmitirLoteriaAct. It passes Montar this game's
 * settings, a set of delegates that forward grid actions to the Aposta field, the reprint routine
 * and a setup callback. The delegates read Aposta on every call, so they follow each new bet that
 * EmitirAposta creates. A back press clears the field.
 */
using System;
using Android.App;
using Android.Content.PM;
using Android.OS;
using Android.Views;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
	[Activity(Label = "Sena Zenvivik", ScreenOrientation = ScreenOrientation.Portrait, LaunchMode = LaunchMode.SingleTask, ConfigurationChanges = ConfigChanges.KeyboardHidden)]
	public class EmitirSenaSorteAct : EmitirLoteriaAct
	{
		public static EmitirSenaSorteAct Currentx;
		public EmitirSenaSorte Aposta;
		public EmitirLoteriaFaixasAdp<FaixaSenaSorte> FaixasAdp;

		protected override void OnCreate(Bundle bundle)
		{
			base.OnCreate(bundle);
			Currentx = this;
			// Only Dezenasx and Preferidas allow a null Aposta, and they return null in that case.
			// The other delegates dereference the field directly, so they need a bet to exist.
			Montar("Sena Zenvivik", "#2e7d32", TipoAposta.ENTipo.SS, () => Contexto.Ctx.ExtracoesSenaSorte, 1, 60, new EmitirLoteriaTela
			{
				Act = this,
				Dezenasx = () => Aposta?.Dezenasx,
				Preferidas = () => Aposta?.Preferidas,
				UltimaDezena = d => Aposta.UltimaDezena(d),
				SelecionarDezena = d => Aposta.SelecionarDezena(d),
				SelecionarPreferida = d => Aposta.SelecionarPreferida(d),
				ContemExtracao = e => Aposta.ContemExtracao(e),
				SelecionarExtracao = e => Aposta.SelecionarExtracao(e),
				SetSurpresinhas = q => Aposta.SetSurpresinhas(q),
				VlApostaBruta = () => Aposta.VlApostaBruta,
				SetValorEspecie = v => Aposta.SetValorEspecie(v),
				SolicitarConfirmacaox = a => Aposta.SolicitarConfirmacaox(a),
			}, SolicitarReimpressao, () =>
			{
				// The bet starts on the first tier, so the table must hold one.
				if (Contexto.Ctx.PadraoAgenteLogado.TabelaSenaSorte.Faixas.Count == 0)
				{
					// Finish is called before the throw, so the activity still ends even though
					// the exception stops the rest of this callback.
					Finish();
					throw new FieldAccessException("Nenhuma Faixa Liberada");
				}
				// Tiers are matched by QtDezenas, not by reference. If Aposta.Faixa has 7 numbers,
				// the item whose QtDezenas is 7 is highlighted. A null Faixa highlights none.
				FaixasAdp = new EmitirLoteriaFaixasAdp<FaixaSenaSorte>(Tela, () => Contexto.Ctx.PadraoAgenteLogado.TabelaSenaSorte.Faixas, f => f.QtDezenas,
					f => Aposta.Faixa?.QtDezenas == f.QtDezenas, f => Aposta.SelecionarFaixa(f));
				gvfaixas.Adapter = FaixasAdp;
				EmitirAposta();
			});
		}

		public override void OnBackPressed()
		{
			Aposta = null;
			base.OnBackPressed();
		}

		public override void EmitirAposta()
		{
			llsurpresinhas.Visibility = ViewStates.Gone;
			Aposta = new EmitirSenaSorte(this);
			DezenasAdp.NotifyDataSetChanged();
		}

		public static void SolicitarReimpressao(GActivity act)
		{
			SolicitarReimpressao<EmitirSenaSorteResp>(act, "ss", "ultimaSSresp", EmitirSenaSorte.DirecionarSlip);
		}
	}
}
