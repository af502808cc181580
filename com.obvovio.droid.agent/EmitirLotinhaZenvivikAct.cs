/*
 * Lotinha Zenvivik ticket screen. It builds the shared number-game layout for numbers 1 to 25 over
 * its own draw list and binds every EmitirLoteriaTela delegate to the current
 * EmitirLotinhaZenvivik in Aposta. A tiers grid reads TabelaLotinhaZenvivik of the logged agent
 * live. The callback given to Montar refuses an empty tier table, builds the tiers adapter and
 * then the first bet. EmitirAposta swaps in a new empty bet, and back sets Aposta to null so every
 * adapter sees no bet.
 */
using System;
using Android.App;
using Android.Content.PM;
using Android.OS;
using Android.Views;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
	[Activity(Label = "Lotinha Zenvivik", ScreenOrientation = ScreenOrientation.Portrait, LaunchMode = LaunchMode.SingleTask, ConfigurationChanges = ConfigChanges.KeyboardHidden)]
	public class EmitirLotinhaZenvivikAct : EmitirLoteriaAct
	{
		public static EmitirLotinhaZenvivikAct Currentx;
		public EmitirLotinhaZenvivik Aposta;
		public EmitirLoteriaFaixasAdp<FaixaLotinhaZenvivik> FaixasAdp;

		protected override void OnCreate(Bundle bundle)
		{
			base.OnCreate(bundle);
			Currentx = this;
			Montar("Lotinha Zenvivik", "#00695c", TipoAposta.ENTipo.LD, () => Contexto.Ctx.ExtracoesLotinhaZenvivik, 1, 25, new EmitirLoteriaTela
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
				if (Contexto.Ctx.PadraoAgenteLogado.TabelaLotinhaZenvivik.Faixas.Count == 0)
				{
					// Finish closes the screen first. The thrown FieldAccessException is caught in
					// Montar, which shows its message as a long toast instead of an error dialog.
					Finish();
					throw new FieldAccessException("Nenhuma Faixa Liberada");
				}
				// Selection compares QtDezenas between the tier and the bet's Faixa; when Faixa is
				// null the comparison is false and nothing is highlighted. A tap hands the tier to
				// the bet's SelecionarFaixa.
				FaixasAdp = new EmitirLoteriaFaixasAdp<FaixaLotinhaZenvivik>(Tela, () => Contexto.Ctx.PadraoAgenteLogado.TabelaLotinhaZenvivik.Faixas, f => f.QtDezenas,
					f => Aposta.Faixa?.QtDezenas == f.QtDezenas, f => Aposta.SelecionarFaixa(f));
				gvfaixas.Adapter = FaixasAdp;
				// Called only after gvfaixas has its adapter, so the first bet and the tier grid
				// appear together.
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
			Aposta = new EmitirLotinhaZenvivik(this);
			DezenasAdp.NotifyDataSetChanged();
		}

		public static void SolicitarReimpressao(GActivity act)
		{
			// Reprints only when the last document's lowercased type is "ld". Otherwise the
			// generic reprint runs; "ultimaldresp" holds the serialized EmitirLotinhaZenvivikResp.
			SolicitarReimpressao<EmitirLotinhaZenvivikResp>(act, "ld", "ultimaldresp", EmitirLotinhaZenvivik.DirecionarSlip);
		}
	}
}
