/*
 * Builds the Super 6 bet screen by handing EmitirLoteriaAct.Montar the game settings, a set of
 * delegates, the reprint routine and a setup callback. The delegates forward grid actions to the
 * current EmitirSuper6 held in Aposta. The callback checks the Seninha tier table, wires the tier
 * grid and starts the first bet. A back press clears Aposta.
 */
using System;
using Android.App;
using Android.Content.PM;
using Android.OS;
using Android.Views;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
	[Activity(Label = "Super 6", ScreenOrientation = ScreenOrientation.Portrait, LaunchMode = LaunchMode.SingleTask, ConfigurationChanges = ConfigChanges.KeyboardHidden)]
	public class EmitirSuper6Act : EmitirLoteriaAct
	{
		public static EmitirSuper6Act Currentx;
		public EmitirSuper6 Aposta;
		public EmitirLoteriaFaixasAdp<FaixaSeninha> FaixasAdp;

		protected override void OnCreate(Bundle bundle)
		{
			base.OnCreate(bundle);
			// Currentx is set before Montar runs, so any code reached during setup can already
			// find this instance statically.
			Currentx = this;
			Montar("Super 6", "#c62828", TipoAposta.ENTipo.S6, () => Contexto.Ctx.ExtracoesSuper6x, 1, 60, new EmitirLoteriaTela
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
				if (Contexto.Ctx.PadraoAgenteLogado.TabelaSeninha.Faixas.Count == 0)
				{
					Finish();
					throw new FieldAccessException("Nenhuma Faixa Liberada");
				}
				// A null Aposta.Faixa makes the QtDezenas comparison false, so no tier cell counts
				// as selected.
				FaixasAdp = new EmitirLoteriaFaixasAdp<FaixaSeninha>(Tela, () => Contexto.Ctx.PadraoAgenteLogado.TabelaSeninha.Faixas, f => f.QtDezenas,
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
			// A new EmitirSuper6 replaces the old one. The delegates given to Montar pick it up on
			// their next call because they read the field each time.
			Aposta = new EmitirSuper6(this);
			DezenasAdp.NotifyDataSetChanged();
		}

		public static void SolicitarReimpressao(GActivity act)
		{
			SolicitarReimpressao<EmitirSeninhaResp>(act, "s6", "ultimas6resp", EmitirSuper6.DirecionarSlip);
		}
	}
}
