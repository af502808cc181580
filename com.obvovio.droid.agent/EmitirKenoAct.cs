/*
 * Keno ticket screen. It builds the shared number-game layout for numbers 1 to 80 over the Keno
 * draws and binds every EmitirLoteriaTela delegate to the current EmitirKeno in Aposta. The tiers
 * grid is hidden. Aposta is the state the adapters read through those delegates: EmitirAposta
 * replaces it with an empty bet, and back clears it. Currentx points at the screen most recently
 * created.
 */
using Android.App;
using Android.Content.PM;
using Android.OS;
using Android.Views;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
	[Activity(Label = "Keno Zenvivik", ScreenOrientation = ScreenOrientation.Portrait, LaunchMode = LaunchMode.SingleTask, ConfigurationChanges = ConfigChanges.KeyboardHidden)]
	public class EmitirKenoAct : EmitirLoteriaAct
	{
		/// <summary>
		/// Set in OnCreate, so it refers to the last Keno screen created.
		/// </summary>
		public static EmitirKenoAct Currentx;
		public EmitirKeno Aposta;

		protected override void OnCreate(Bundle bundle)
		{
			base.OnCreate(bundle);
			Currentx = this;
			// Montar runs the final callback only after the adapters exist, so EmitirAposta can
			// notify DezenasAdp. The draws are passed as a function, so the draws adapter rereads
			// Contexto's list on each refresh.
			Montar("Keno Zenvivik", "#6a1b9a", TipoAposta.ENTipo.KE, () => Contexto.Ctx.ExtracoesKeno, 1, 80, new EmitirLoteriaTela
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
				// Keno has one fixed count of numbers, no tiers.
				gvfaixas.Visibility = ViewStates.Gone;
				EmitirAposta();
			});
		}

		public override void OnBackPressed()
		{
			// With Aposta null, Tela.Dezenasx gives null, TemAposta turns false and the adapters
			// draw no bet.
			Aposta = null;
			base.OnBackPressed();
		}

		public override void EmitirAposta()
		{
			llsurpresinhas.Visibility = ViewStates.Gone;
			Aposta = new EmitirKeno(this);
			DezenasAdp.NotifyDataSetChanged();
		}

		public static void SolicitarReimpressao(GActivity act)
		{
			// "ke" is matched against the lowercased type of the last document, and "ultimakeresp"
			// is the config key holding the last serialized response.
			SolicitarReimpressao<EmitirKenoResp>(act, "ke", "ultimakeresp", EmitirKeno.DirecionarSlip);
		}
	}
}
