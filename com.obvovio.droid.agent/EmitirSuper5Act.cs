/*
 * Runs the Super 5 bet-entry screen: OnCreate wires the layout, the grids with their adapters and
 * the click handlers, then EmitirAposta creates the EmitirSuper5 bet that the other handlers read
 * and change. The amount dialog built by InformarValor stays in sync with that bet in both
 * directions: text edits call SetValorEspecie, and CalculoChangedx events write the amount and
 * summary back. A final tap there either just closes the dialog or, when finalizing, asks the bet
 * for confirmation. The static SolicitarReimpressao reprints the last Super 5 ticket from the
 * stored response, within a time limit.
 */
using System;
using System.Collections.Generic;
using Android.App;
using Android.Content.PM;
using Android.OS;
using Android.Widget;
using BelroVan.Pcl.Dto;
using com.obvovio.droid.agent;

using Android.Util;
using Android.Views;
using Android.Text;
using System.Linq;
using Newtonsoft.Json;

using Android.Runtime;
using static com.obvovio.droid.agent.Utils;
using static com.obvovio.droid.agent.Contexto;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// SingleTask keeps at most one instance of this screen in its task, and the layout is locked
	/// to portrait.
	/// </summary>
	[Activity(Label = "Super 5", ScreenOrientation = ScreenOrientation.Portrait, LaunchMode = Android.Content.PM.LaunchMode.SingleTask, ConfigurationChanges = Android.Content.PM.ConfigChanges.KeyboardHidden, Theme="@style/Super5Theme")]
	public class EmitirSuper5Act : GActivity
	{
		#region Actividade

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
		public LinearLayout llsurpresinhas;
		public GridView gvsurpresinhas;
		public EmitirSuper5SurpresinhasAdp SurpresinhasAdp;
		public GridView gvfaixas;
		public EmitirSuper5FaixasAdp FaixasAdp;
		public GridView gvdezenas;
		public EmitirSuper5DezenasAdp DezenasAdp;
		public GridView gvapostas;
		public EmitirSuper5ApostasAdp ApostasAdp;
		public GridView gvextracoes;
		public EmitirSuper5ExtracoesAdp ExtracoesAdp;
		/// <summary>
		/// Set in OnCreate so other code can reach the live screen through the class.
		/// </summary>
		public static EmitirSuper5Act Currentx;
		/// <summary>
		/// The bet being built. EmitirAposta replaces it, OnBackPressed nulls it, and every handler
		/// below reads it when it runs.
		/// </summary>
		public EmitirSuper5 Aposta;

		/// <summary>
		/// CorHeader colours the action bar in OnCreate.
		/// </summary>
		public static Android.Graphics.Color CorHeader = Android.Graphics.Color.ParseColor("#3975b6");
		public static Android.Graphics.Color CorForeSelecionada = Android.Graphics.Color.ParseColor("#ffffff");
		public static Android.Graphics.Color CorForeNaoSelecionada = Android.Graphics.Color.ParseColor("#1f1f1f");

		protected override void OnCreate(Bundle bundle)
		{
			// Progress marker that is updated as setup advances, so the error toast and dialog can
			// show which step failed.
			string loc = "a";
			try
			{
				loc = "a01";
				base.OnCreate(bundle);

				// Create your application here
				SetContentView(Resource.Layout.emitirsuper5);
				Currentx = this;

				loc = "a02";
				AttachFloatLeftMenu(Contexto.Ctx.GetMainMenu(this, null));
				AttachFloatRightMenu(GetRightMenu());
				loc = "a02";
				var lyshell = (LinearLayout)LayoutInflater.Inflate(Resource.Layout.emitirsuper5x, null);
				// Fills the activity's main container with the Super 5 layout at full width and
				// height (-1 is match parent).
				xabllmain.AddView(lyshell, new ViewGroup.LayoutParams(-1, -1));

				SetTitulo("Super 5");

				loc = "a03";
				ActionBar.SetBackgroundDrawable(new Android.Graphics.Drawables.ColorDrawable(CorHeader));

				loc = "a04";
				// With no ranges or no draws available, the screen closes itself. The
				// FieldAccessException skips the rest of the setup and is shown as a short toast
				// rather than an error dialog.
				if (Ctx.PadraoAgenteLogado.TabelaQuininha.Faixas.Count == 0)
				{
					Finish();
					throw new FieldAccessException("Nenhuma Faixa Liberada");
				}

				if (Ctx.ExtracoesSuper5x.Count == 0)
				{
					Finish();
					throw new FieldAccessException("Nenhuma Extração Liberada");
				}

				loc = "a05";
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
				tvpremio = FindViewById<TextView>(Resource.Id.tvpremio);
				loc = "a07";
				llsurpresinhas = FindViewById<LinearLayout>(Resource.Id.llsurpresinhas);
				gvsurpresinhas = FindViewById<GridView>(Resource.Id.gvsurpresinhas);
				gvfaixas = FindViewById<GridView>(Resource.Id.gvfaixas);
				gvdezenas = FindViewById<GridView>(Resource.Id.gvdezenas);
				gvapostas = FindViewById<GridView>(Resource.Id.gvapostas);
				gvextracoes = FindViewById<GridView>(Resource.Id.gvextracoes);

				SurpresinhasAdp = new EmitirSuper5SurpresinhasAdp();
				gvsurpresinhas.Adapter = SurpresinhasAdp;
				loc = "a08";
				FaixasAdp = new EmitirSuper5FaixasAdp();
				gvfaixas.Adapter = FaixasAdp;
				loc = "a09";
				DezenasAdp = new EmitirSuper5DezenasAdp();
				gvdezenas.Adapter = DezenasAdp;
				loc = "a092";
				ApostasAdp = new EmitirSuper5ApostasAdp();
				gvapostas.Adapter = ApostasAdp;
				loc = "a10";
				ExtracoesAdp = new EmitirSuper5ExtracoesAdp();
				gvextracoes.Adapter = ExtracoesAdp;


				loc = "a11";
				// A tap on empty space in the shell acts like the finish icon, but only while that
				// icon is shown.
				lyshell.Click += delegate
				{
					if (ivfinalizar.Visibility == ViewStates.Visible)
					{
						ivfinalizar.PerformClick();
					}
				};
				// Deleting asks first: "Sim" discards the bet and starts a new one, and "Não" does
				// nothing.
				ivexcluir.Click += delegate
				{
					GDialog.ShowOptions(this, "Excluir Jogo", "", "Sim", delegate
					{
						ExcluirAposta();
					}, "Não", delegate
					{
					}, "", null, 0, 0, false);
				};
				// The finish icon opens the amount dialog in finalizing mode, which ends in a
				// confirmation request.
				ivfinalizar.Click += delegate
				{
					InformarValor(true);
				};

				loc = "a13";
				// The field Aposta hides the type of the same name in this class, so the static
				// class must be named in full here.
				ivrecuperar.Click += delegate
				{
					com.obvovio.droid.agent.Aposta.RecuperarAposta(this, TipoAposta.ENTipo.S5, tvcliente.Text);
				};

				loc = "a14";
				// The callback writes the chosen client back into tvcliente, and the current text
				// is passed in as the starting value.
				llcliente.Click += delegate
				{
					InformarCliente(delegate (string x)
					{
						tvcliente.Text = x;
					}, this, tvcliente.Text);
				};

				loc = "a15";
				llvalor.Click += delegate
				{
					InformarValor(false);
				};

				loc = "a16";
				// Shows the surprise grid and asks the bet to generate surprise picks sized by how
				// many numbers have already been chosen.
				llsurpresinha.Click += delegate
				{
					llsurpresinhas.Visibility = ViewStates.Visible;
					Aposta.SetSurpresinhas(Aposta.Dezenasx.Count);
				};

				loc = "a17";
				// Must run after the views are found, because it touches llsurpresinhas and
				// gvdezenas.
				EmitirAposta();

				loc = "a99";

				tvvaloraposta.PerformClick();

			}
			catch (FieldAccessException f)
			{
				GToast.Show(f.Message, false, ToastLength.Long);
			}
			catch (Exception lfz)
			{
				GToast.Show("Erro Create na:" + lfz.Message + " Loc:" + loc, true);
				GDialog.ShowErrorx(this, lfz, loc, "");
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
				// Drops the bet before the base handler runs, so a finished screen holds no bet.
				Aposta = null;
			}
			catch (Exception ex)
			{
				ex.Nada();
			}

			base.OnBackPressed();
		}
		protected override void OnPause()
		{
			base.OnPause();
		}
		#endregion
		#region Interface
		/// <summary>
		/// Starts an empty bet. Any previous EmitirSuper5 is replaced, and the surprise grid is
		/// hidden.
		/// </summary>
		public void EmitirAposta()
		{
			llsurpresinhas.Visibility = ViewStates.Gone;
			Aposta = new EmitirSuper5(this);
			gvdezenas.RequestFocus();
		}
		/// <summary>
		/// Called only after the user confirms the deletion.
		/// </summary>
		void ExcluirAposta()
		{
			GToast.Show("Excluir Aposta", true);
			EmitirAposta();
		}
		/// <summary>
		/// Set while the amount dialog is open and cleared by its DismissEvent, so repeated taps do
		/// not stack dialogs.
		/// </summary>
		bool InformarValorOcupado;
		/// <summary>
		/// Builds a dialog for the bet amount. The step buttons add or subtract fixed amounts, and
		/// the text box can be typed into directly. When finalizing is true, it also shows the
		/// summary and the confirm step.
		/// </summary>
		public void InformarValor(bool finalizando)
		{
			// Does nothing while the Aposta class reports it is busy, or while this dialog is
			// already open.
			if (com.obvovio.droid.agent.Aposta.Ocupado)
			{
				return;
			}
			if (InformarValorOcupado)
			{
				return;
			}
			InformarValorOcupado = true;
			var loc = "a";
			try
			{
				var gd = new GDialog(this);

				loc = "a1";
				var v = LayoutInflater.Inflate(Resource.Layout.emitirvalor, null);
				TextView tvresumo = v.FindViewById<TextView>(Resource.Id.tvresumo);
				ImageView ivfinalizar = v.FindViewById<ImageView>(Resource.Id.ivfinalizar);
				EditText etvaloraposta = v.FindViewById<EditText>(Resource.Id.etvaloraposta);
				ImageView ixlimpar = v.FindViewById<ImageView>(Resource.Id.ixlimpar);
				loc = "a2";
				var bma00010 = v.FindViewById<GButton>(Resource.Id.bma00010);
				var bme00010 = v.FindViewById<GButton>(Resource.Id.bme00010);
				var bma00050 = v.FindViewById<GButton>(Resource.Id.bma00050);
				var bme00050 = v.FindViewById<GButton>(Resource.Id.bme00050);
				var bma00100 = v.FindViewById<GButton>(Resource.Id.bma00100);
				var bme00100 = v.FindViewById<GButton>(Resource.Id.bme00100);
				var bma00500 = v.FindViewById<GButton>(Resource.Id.bma00500);
				var bme00500 = v.FindViewById<GButton>(Resource.Id.bme00500);
				var bma01000 = v.FindViewById<GButton>(Resource.Id.bma01000);
				var bme01000 = v.FindViewById<GButton>(Resource.Id.bme01000);
				var bma02000 = v.FindViewById<GButton>(Resource.Id.bma02000);
				var bme02000 = v.FindViewById<GButton>(Resource.Id.bme02000);
				loc = "a3";
				// The summary is shown only in finalizing mode; otherwise it is gone.
				tvresumo.Visibility = Utils.ViewStateTrueVisibleFalseGone(finalizando);
				loc = "a3a";
				ixlimpar.Click += delegate
				{
					ClickValor(etvaloraposta, 0);
				};
				loc = "a4";
				bma00010.Click += delegate
				{
					ClickValor(etvaloraposta, (decimal)0.1);
				};
				bme00010.Click += delegate
				{
					ClickValor(etvaloraposta, (decimal)-0.1);
				};
				bma00050.Click += delegate
				{
					ClickValor(etvaloraposta, (decimal)0.5);
				};
				bme00050.Click += delegate
				{
					ClickValor(etvaloraposta, (decimal)-0.5);
				};
				bma00100.Click += delegate
				{
					ClickValor(etvaloraposta, 1);
				};
				bme00100.Click += delegate
				{
					ClickValor(etvaloraposta, -1);
				};
				bma00500.Click += delegate
				{
					ClickValor(etvaloraposta, 5);
				};
				bme00500.Click += delegate
				{
					ClickValor(etvaloraposta, -5);
				};
				bma01000.Click += delegate
				{
					ClickValor(etvaloraposta, 10);
				};
				bme01000.Click += delegate
				{
					ClickValor(etvaloraposta, -10);
				};
				bma02000.Click += delegate
				{
					ClickValor(etvaloraposta, 20);
				};
				bme02000.Click += delegate
				{
					ClickValor(etvaloraposta, -20);
				};
				// The confirm icon enforces the bet's minimum and maximum, with a toast and no
				// dismissal when the amount is out of range. In range, it hides the keyboard, asks
				// for confirmation only when finalizing, and then closes the dialog.
				ivfinalizar.Click += async delegate
				{
					if (Aposta.VlApostaBruta < Aposta.VlApostaMinima())
					{
						GToast.Show("Valor Mínimo:" + Aposta.VlApostaMinima().ToString("n2"));
						return;
					}
					if (Aposta.VlApostaBruta > Aposta.VlApostaMaxima())
					{
						GToast.Show("Valor Máximo:" + Aposta.VlApostaMaxima().ToString("n2"));
						return;
					}
					HideKeyBoard(etvaloraposta);
					if (finalizando)
					{
						Aposta.SolicitarConfirmacaox(this);
					}
					gd.Dismiss();
				};
				loc = "a5";
				// Hides any step button that would push the amount past a limit. Example: with min
				// 1, max 50 and amount 45, +5 stays visible (50 ≤ 50), +10 and +20 become
				// invisible, and -5 stays visible (40 ≥ 1).
				etvaloraposta.TextChanged += delegate (object s, Android.Text.TextChangedEventArgs e)
				{
					var min = Aposta.VlApostaMinima();
					var max = Aposta.VlApostaMaxima();
					var ap = Aposta.VlApostaBruta;
					bma00010.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((ap + (decimal)0.1) <= max);
					bma00050.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((ap + (decimal)0.5) <= max);
					bma00100.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((ap + 1) <= max);
					bma00500.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((ap + 5) <= max);
					bma01000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((ap + 10) <= max);
					bma02000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((ap + 20) <= max);
					bme00010.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((ap - (decimal)0.1) >= min);
					bme00050.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((ap - (decimal)0.5) >= min);
					bme00100.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((ap - 1) >= min);
					bme00500.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((ap - 5) >= min);
					bme01000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((ap - 10) >= min);
					bme02000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((ap - 20) >= min);
				};
				loc = "a6";
				etvaloraposta.SetFilters(new Android.Text.IInputFilter[] { new DecimalInputFilter(10, 2) });

				// The keyboard's Send action works as the confirm icon, but only when that icon is
				// visible.
				etvaloraposta.EditorAction += delegate (object sender, TextView.EditorActionEventArgs e)
				{
					if (e.ActionId == Android.Views.InputMethods.ImeAction.Send && ivfinalizar.Visibility == ViewStates.Visible)
					{
						ivfinalizar.PerformClick();
					}
				};


				// Typed text becomes the bet amount only when it differs from the current value.
				// This check, together with the one in CalculoChangedx, stops the two handlers
				// from rewriting each other.
				etvaloraposta.TextChanged += delegate
				{
					if (etvaloraposta.Text.ToDecimal() != Aposta.VlApostaBruta)
					{
						Aposta.SetValorEspecie(etvaloraposta.Text.ToDecimal());
					}
				};

				// On each recalculation, refreshes the scrollable summary and rewrites the text
				// box only if it disagrees with the bet. A zero amount shows as an empty box.
				Aposta.CalculoChangedx += delegate
				{
					tvresumo.MovementMethod = new Android.Text.Method.ScrollingMovementMethod();
					tvresumo.Text = Aposta.GetResumo();

					if (etvaloraposta.Text.ToDecimal() != Aposta.VlApostaBruta)
					{
						etvaloraposta.Text = Aposta.VlApostaBruta == 0 ? "" : Aposta.VlApostaBruta.ToString("#,##0.00");
					}
					if (finalizando)
					{
						// The local ivfinalizar hides the activity field of the same name, so
						// this.ivfinalizar is the screen's own finish icon. In finalizing mode,
						// the dialog's confirm icon shows only when the amount is above 0 and that
						// screen icon is visible.
						ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Aposta.VlApostaBruta > 0 && this.ivfinalizar.Visibility == ViewStates.Visible);
					}
					else
					{
						ivfinalizar.Visibility = ViewStates.Visible;
					}
				};

				loc = "a7";
				// Resets the amount, then adds the saved amount back through ClickValor. If the
				// reset leaves VlApostaBruta at 0, the result equals the saved value. If the saved
				// value is 0, the second call is just another reset.
				var apost = Aposta.VlApostaBruta;
				ClickValor(etvaloraposta, 0);
				ClickValor(etvaloraposta, apost);


				// The dialog's dismissal is the only place where the busy flag is cleared.
				gd.DismissEvent += (Object s, EventArgs e) =>
				{
					InformarValorOcupado = false;
				};

				gd.SetContentView(v);
				gd.SetCanceledOnTouchOutside(true);
				gd.Show(GravityFlags.Center, -1, -1, PxWidthTelax(90), -1);
				// Full width, and height wrapping the content (-1 match parent, -2 wrap content).
				gd.Window.SetLayout(-1, -2);
				ixlimpar.RequestFocus();
				HideKeyBoard(etvaloraposta);
				loc = "99";
			}
			catch (Exception lfz)
			{
				GDialog.ShowErrorx(this, lfz, "Erro:" + loc, "");
			}
		}
		/// <summary>
		/// A step of 0 means clear the amount. Any other step is added to the current value, so
		/// +0.5 on 2.00 sets 2.50. The tvvalor argument is not read.
		/// </summary>
		void ClickValor(TextView tvvalor, decimal v)
		{
			if (v == 0)
			{
				Aposta.SetValorEspecie(0);
				return;
			}
			Aposta.SetValorEspecie(Aposta.VlApostaBruta + v);

		}
		/// <summary>
		/// Two Super 5 entries, reprint and results lookup, followed by the common items that Ctx
		/// appends.
		/// </summary>
		private List<GDispatcher> GetRightMenu()
		{
			var ret = new List<GDispatcher>();
			ret.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Reimpressão", Resource.Drawable.reimpressao_wf, "REIMPRESSAO_WF", delegate
			{
				SolicitarReimpressao(this);
			}, null, true, ""));
			ret.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Consultar Resultados", Resource.Drawable.consultarresultados_wf, "CONSULTARESULTADOS_WF", delegate
			{
				Resultado.ConsultarResultadosGeral(this, TipoAposta.ENTipo.S5);
			}, null, false, ""));

			Ctx.AddComumRightMenu(this, ret);

			return ret;
		}
		/// <summary>
		/// Static, so any GActivity can start a Super 5 reprint. Every failure is shown as an error
		/// dialog.
		/// </summary>
		public static void SolicitarReimpressao(GActivity act)
		{
			EmitirQuininhaResp ultreq;
			try
			{
				// If the last document was not a Super 5 bet, the generic last-document reprint is
				// used instead.
				if (Ctx.LoadTpUltDoc() != "s5")
				{
					Ctx.ReimpressaoUltimoDocumento(act);
					return;
				}
				// An empty stored response means there is no saved bet to reprint.
				var sultreq = Ctx.ConfigApp.Load("ultimas5resp", "", true);
				if (sultreq == "")
				{
					throw new Exception("última Aposta Não Localizada");
				}
				//Tempo Decorrido
				if (DateTime.Now.Subtract(Ctx.LoadHrUltDoc()).TotalMinutes > Ctx.AuthResp.ConfigsComum.ReimpresaoLimiteMinutos)
				{
					// The document's age in minutes is compared with the configured limit.
					// Example: with a limit of 10, a document saved 12 minutes ago is refused.
					throw new Exception("Tempo para reimpressão excedido.");
				}

				// The stored Super 5 response is read back with the EmitirQuininhaResp type.
				ultreq = DeserializeFromString<EmitirQuininhaResp>(sultreq);


				// The picker hands its chosen string to DirecionarSlip, which receives the stored
				// response and true. The second callback does nothing.
				var repick = new ReimpressaoPicker(act, async delegate (string x)
				{
					await EmitirSuper5.DirecionarSlip(act, ultreq, true, x);
				}, delegate (string x)
				{

				});
				repick.Show();

			}
			catch (Exception ex)
			{
				GDialog.ShowErrorx(act, ex, "Erro Reimpressão de Aposta", "");
			}
		}

		#endregion
	}
}
