/*
 * Opens a dialog for changing an agency's limit and extra limit, and turns a prize table into
 * display lines. AlterarLimite shows the current values read-only and keeps OK visible only while
 * the new values pass a check. On OK it posts an AlterarLimiteAgencia through
 * Contexto.Ctx.RestClient. After a successful post it writes the new values into act.AgenciaWf and
 * awaits ShowDetalhes(true) before dismissing. GetTabelaJbxx reads each band of a TabelaZoo and
 * emits a "label: value" line for every permitted one, in a fixed order.
 */
using System;
using System.Collections.Generic;
using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Util;
using Android.Graphics;

using System.Timers;
using Android.Views.InputMethods;
using Android.Views;
using Android.Widget;
using Newtonsoft.Json;
using System.Net.Http;
using Java.Util;
using Android.Text;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// Static helpers only; each method works from its arguments and Contexto.Ctx, and the class
	/// keeps no state.
	/// </summary>
	public class Agencia
	{
		public static void AlterarLimite(PainelAgenciaAct act)
		{
			string ss = "a";
			try
			{
				ss = "b1";
				var gd = new GDialog(act);

				var v = act.LayoutInflater.Inflate(Resource.Layout.AlterarLimite, null);
				ss = "b2";
				var etvlatual = v.FindViewById<EditText>(Resource.Id.etvlatual);
				var etvlatualextra = v.FindViewById<EditText>(Resource.Id.etvlatualextra);
				var etvllimnovo = v.FindViewById<EditText>(Resource.Id.etvllimnovo);
				var etvllimextranovo = v.FindViewById<EditText>(Resource.Id.etvllimextranovo);
				var ivcleartevb = v.FindViewById<ImageView>(Resource.Id.ivcleartevb);
				var etobs = v.FindViewById<EditText>(Resource.Id.etobs);
				var btok = v.FindViewById<Button>(Resource.Id.ok);
				var btcanc = v.FindViewById<Button>(Resource.Id.cancelar);

				// OK starts hidden. Only the TextChanged handlers below make it visible, so an
				// untouched dialog cannot be submitted by tapping or by the Go key.
				btok.Visibility = ViewStates.Invisible;

				ss = "b3";
				// The "#,##0.00" pattern takes its separators from the current culture. For
				// example, 1234.5 shows as "1,234.50" with comma grouping or "1.234,50" with dot
				// grouping.
				etvlatual.Text = act.AgenciaWf.VlLimite.ToString("#,##0.00");
				etvlatualextra.Text = act.AgenciaWf.VlLimiteExtra.ToString("#,##0.00");

				// The current-value fields are display only; the user edits just the two new-value
				// fields and the observation.
				etvlatual.Enabled = false;
				etvlatualextra.Enabled = false;

				etobs.Text = "";

				ss = "b4";
				// The clear icon empties only the new limit field. That change runs the
				// TextChanged check again, so OK hides.
				ivcleartevb.Click += (object s, EventArgs e) =>
				{
					etvllimnovo.Text = "";
				};
				ss = "b5";
				etvllimnovo.SetFilters(new IInputFilter[] { new DecimalInputFilter(10, 2) });
				etvllimnovo.TextChanged += (object s, TextChangedEventArgs e) =>
				{
					// OK is visible only when the new limit is strictly positive and the new extra
					// is not negative. For example, "500" and "0" show it, while "0" and "100"
					// hide it. Both handlers read both fields, so editing either one re-evaluates
					// the same rule.
					btok.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(etvllimnovo.Text.ToDecimal() > 0 && etvllimextranovo.Text.ToDecimal() >= 0);
				};
				etvllimnovo.Text = "";

				ss = "b55";
				etvllimextranovo.SetFilters(new IInputFilter[] { new DecimalInputFilter(10, 2) });
				etvllimextranovo.TextChanged += (object s, TextChangedEventArgs e) =>
				{
					btok.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(etvllimnovo.Text.ToDecimal() > 0 && etvllimextranovo.Text.ToDecimal() >= 0);
				};

				etvllimextranovo.Text = "";
				// The Go key submits only through PerformClick and only while OK is visible, so
				// the keyboard cannot bypass the visibility rule.
				etvllimnovo.EditorAction += (object sender, TextView.EditorActionEventArgs e2) =>
				{
					if (e2.ActionId == ImeAction.Go)
					{
						if (btok.Visibility == ViewStates.Visible)
						{
							btok.PerformClick();
						}
					}
				};
				// The observation field gets the same Go shortcut; the new extra field has none.
				etobs.EditorAction += (object sender, TextView.EditorActionEventArgs e2) =>
				{
					if (e2.ActionId == ImeAction.Go)
					{
						if (btok.Visibility == ViewStates.Visible)
						{
							btok.PerformClick();
						}
					}
				};
				ss = "b6";
				btok.Click += async (object s, EventArgs e) =>
				{
					try
					{
						// The progress dialog is hidden on both the success path and in the catch,
						// so no exit leaves it showing.
						act.ShowProgressDialog("", true);

						act.HideKeyBoard(etvllimnovo);
						AlterarLimiteAgencia al = new AlterarLimiteAgencia();
						al.AgenciaId = act.AgenciaWf.AgenciaId;
						al.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
						al.Observacao = etobs.Text;
						al.NovoValor = etvllimnovo.Text.ToDecimal();
						al.NovoValorExtra = etvllimextranovo.Text.ToDecimal();
						// The observation is not part of the visibility rule, so an empty
						// observation is rejected only here. The throw goes to the catch below,
						// which shows this message and leaves the dialog open.
						if (al.NovoValor <= 0 || al.Observacao == "" || al.NovoValorExtra < 0)
							throw new Exception("Informe o Novo Valor e a Observação");

						// If the post throws, the catch runs before AgenciaWf is touched, so the
						// local limits stay unchanged and the dialog remains open for another try.
						var ret = await Contexto.Ctx.RestClient.Post<AlterarLimiteAgencia, string>("api/v1/root/Agencia/limite", al);
						act.HideProgressDialog();
						GDialog.ShowMessage("Limite Alterado Com Sucesso", "", "OK");

						// The local copy is updated only after the server call succeeds.
						// ShowDetalhes then redraws with the new values before the dialog closes.
						act.AgenciaWf.VlLimite = al.NovoValor;
						act.AgenciaWf.VlLimiteExtra = al.NovoValorExtra;
						await act.ShowDetalhes(true);
						gd.Dismiss();
					}
					catch (Exception ex)
					{
						act.HideProgressDialog();
						GDialog.ShowErrorx(ex);
					}
				};
				ss = "b7";
				// Cancel closes without sending anything or changing AgenciaWf. It hides the
				// keyboard first so the keyboard does not outlive the dialog.
				btcanc.Click += (object s, EventArgs e) =>
				{
					act.HideKeyBoard(etvllimnovo);
					gd.Dismiss();
				};
				ss = "b8";
				gd.SetContentView(v);
				// Tapping outside the dialog also closes it, with the same effect as Cancel apart
				// from the keyboard call.
				gd.SetCanceledOnTouchOutside(true);
				ss = "b8";
				gd.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(90), -1);
				// The keyboard opens on the new limit field right after showing, so typing can
				// start at once.
				act.ShowKeyBoard(etvllimnovo);
				ss = "b9";
				ss = "b10";
			}
			catch (Exception ex) { GDialog.ShowErrorx(act, ex); }
		}

		/// <summary>
		/// Returns an empty list for a null or non-permitted table. Otherwise each permitted band
		/// adds its prize formatted with "N", which uses culture separators and two decimals, e.g.
		/// 4000 gives "4,000.00" with comma grouping. FaixaL adds three lines from one flag.
		/// FaixaMP adds up to seven lines.
		/// </summary>
		public static List<string> GetTabelaJbxx(TabelaZoo tab)
		{
			if (tab == null || !tab.Permitido)
				return new List<string>();
			List<string> ll = new List<string>();

			if (tab.FaixaM.Permitido) ll.Add("Milhar: " + tab.FaixaM.FtPremio.ToString("N"));
			if (tab.FaixaC.Permitido) ll.Add("Centena: " + tab.FaixaC.FtPremio.ToString("N"));
			if (tab.FaixaDZ.Permitido) ll.Add("Dezena: " + tab.FaixaDZ.FtPremio.ToString("N"));
			if (tab.FaixaDDZ.Permitido) ll.Add("Duque Dezena: " + tab.FaixaDDZ.FtPremio.ToString("N"));
			if (tab.FaixaDDZC.Permitido) ll.Add("Duque Dez Combinada: " + tab.FaixaDDZC.FtPremio.ToString("N"));
			if (tab.FaixaTDZ.Permitido) ll.Add("Terno Dezena: " + tab.FaixaTDZ.FtPremio.ToString("N"));
			if (tab.FaixaTDZC.Permitido) ll.Add("terno dezena Combinado: " + tab.FaixaTDZC.FtPremio.ToString("N"));
			if (tab.FaixaU.Permitido) ll.Add("Unidade: " + tab.FaixaU.FtPremio.ToString("N"));
			if (tab.FaixaP.Permitido) ll.Add("Passe: " + tab.FaixaP.FtPremio.ToString("N"));
			if (tab.FaixaL.Permitido) ll.Add("Loto 3: " + tab.FaixaL.FtPremio3.ToString("N"));
			if (tab.FaixaL.Permitido) ll.Add("Loto 4: " + tab.FaixaL.FtPremio4.ToString("N"));
			if (tab.FaixaL.Permitido) ll.Add("Loto 5: " + tab.FaixaL.FtPremio5.ToString("N"));
			if (tab.FaixaSM.Permitido) ll.Add("Super Milhar: " + tab.FaixaSM.FtPremio.ToString("N"));
			if (tab.FaixaG.Permitido) ll.Add("Grupo: " + tab.FaixaG.FtPremio.ToString("N"));
			if (tab.FaixaGC.Permitido) ll.Add("Grupo Combinado: " + tab.FaixaGC.FtPremio.ToString("N"));
			if (tab.FaixaDG.Permitido) ll.Add("Duque Grupo: " + tab.FaixaDG.FtPremio.ToString("N"));
			if (tab.FaixaDGC.Permitido) ll.Add("Duque Grupo Colocado: " + tab.FaixaDGC.FtPremio.ToString("N"));
			if (tab.FaixaTG.Permitido) ll.Add("Terno Grupo: " + tab.FaixaTG.FtPremio.ToString("N"));
			if (tab.FaixaTGC.Permitido) ll.Add("Terno Grupo Colocado: " + tab.FaixaTGC.FtPremio.ToString("N"));
			if (tab.FaixaQUAG.Permitido) ll.Add("Quadra Grupo: " + tab.FaixaQUAG.FtPremio.ToString("N"));
			if (tab.FaixaQUIG.Permitido) ll.Add("Quina Grupo: " + tab.FaixaQUIG.FtPremio.ToString("N"));
			// Each FaixaMP line also needs its own prize above zero. With FtPremio1 = 100 and the
			// rest 0, only "Milhar POP 1" appears.
			if (tab.FaixaMP.Permitido && tab.FaixaMP.FtPremio1 > 0) ll.Add("Milhar POP 1: " + tab.FaixaMP.FtPremio1.ToString("N"));
			if (tab.FaixaMP.Permitido && tab.FaixaMP.FtPremio2 > 0) ll.Add("Milhar POP 2: " + tab.FaixaMP.FtPremio2.ToString("N"));
			if (tab.FaixaMP.Permitido && tab.FaixaMP.FtPremio3 > 0) ll.Add("Milhar POP 3: " + tab.FaixaMP.FtPremio3.ToString("N"));
			if (tab.FaixaMP.Permitido && tab.FaixaMP.FtPremio4 > 0) ll.Add("Milhar POP 4: " + tab.FaixaMP.FtPremio4.ToString("N"));
			if (tab.FaixaMP.Permitido && tab.FaixaMP.FtPremio5 > 0) ll.Add("Milhar POP 5: " + tab.FaixaMP.FtPremio5.ToString("N"));
			if (tab.FaixaMP.Permitido && tab.FaixaMP.FtPremio6 > 0) ll.Add("Milhar POP 6: " + tab.FaixaMP.FtPremio6.ToString("N"));
			if (tab.FaixaMP.Permitido && tab.FaixaMP.FtPremio7 > 0) ll.Add("Milhar POP 7: " + tab.FaixaMP.FtPremio7.ToString("N"));

			return ll;
		}

	}
}
