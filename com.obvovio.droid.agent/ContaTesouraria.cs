/*
 * Opens a dialog where the user picks a period and then sees the extract of one treasury account.
 * The view button posts the period and account id to the extract endpoint. The response is then
 * turned into fixed-width text lines by GetListDetalhes and shown in a plain list. Each account in
 * the response gets an opening balance, its entries in date order, debit and credit totals, a
 * closing balance and the net change for the period.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;

using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
	public class ContaTesouraria
	{
		/// <summary>
		/// Shared by every dialog: each press of the view button overwrites them with the requested
		/// period before the request is sent.
		/// </summary>
		static DateTime dti = new DateTime(1970, 1, 1);
		static DateTime dtf = new DateTime(1970, 1, 1);
		public ContaTesouraria ()
		{
			
		}

		public static void ShowExtrato (GActivity act, int ctid, string nm)
        {
            GDialog gd = new GDialog (act);

            View v = act.LayoutInflater.Inflate (Resource.Layout.lt_contatesouraria_extrato, null);

            LinearLayout llheader = (LinearLayout)v.FindViewById (Resource.Id.llheader);

            Button btopcoes = (Button)v.FindViewById (Resource.Id.btopcoes);
            Button btvisualizar = (Button)v.FindViewById (Resource.Id.btvisualizar);
            Button btfechar = (Button)v.FindViewById (Resource.Id.btfechar);

            ListView lv = (ListView)v.FindViewById (Resource.Id.lv);
            lv.Visibility = ViewStates.Gone;

            // Both ends of the period start at today, and the next two dates run from 90 days back
            // to today.
            PeriodoPicker perpk = new PeriodoPicker (act, btopcoes,
                                                    DateTime.Now.Date,
                                                    DateTime.Now.Date, DateTime.Now.Date.AddDays (-90),
                                                    DateTime.Now.Date, 90, "Período");

            btfechar.Click += async (s, e) =>
            {           
				gd.Dismiss();
            };

			btvisualizar.Click += async (s, e) =>
            {   
                try
                {                
																	
					var rpcontasv = new ContaTesourariaExtratoReq();
					rpcontasv.Inicio = perpk.DataInicial.Date;
					rpcontasv.Final = perpk.DataFinal.Date;
					// ContasIn is sent as text, and here it carries just the one account, so id 12
					// is sent as "12".
					rpcontasv.ContasIn = ctid.ToString();

					dti = rpcontasv.Inicio;
					dtf = rpcontasv.Final;

					act.ShowProgressDialog("", true);

					var r = await Contexto.Ctx.RestClient.Post<ContaTesourariaExtratoReq, ContaTesourariaExtratoResp>("api/v1/root/contatesouraria/extrato", rpcontasv, true);

					act.HideProgressDialog();

					// Once a response arrives, the period header and the view button are hidden,
					// so a dialog shows a single extract.
					llheader.Visibility = ViewStates.Gone;
					btvisualizar.Visibility = ViewStates.Gone;
					lv.Visibility = ViewStates.Visible;



					lv.Adapter = new ArrayAdapter<string>(act, 
				                             Resource.Layout.support_simple_spinner_dropdown_item,
				                              GetListDetalhes(r).ToArray());
                    
                }
                catch (Exception ex)
                {
                    act.HideProgressDialog();
                    GDialog.ShowErrorx (act, ex, "", "");
                }
            };

            gd.SetContentView (v);

            gd.Show (GravityFlags.Center, -1, -1, Utils.PxWidthTelax(90), -1);
        }

		/// <summary>
		/// Builds the extract as display lines, account by account, keeping a running balance from
		/// the opening balance through each entry.
		/// </summary>
		public static List<string> GetListDetalhes(ContaTesourariaExtratoResp e)
		{
			var l = new List<string>();
			// Accounts come out by their Ordem value, with Nome breaking ties.
			foreach(var c in e.Contas.OrderBy(x => x.Ordem).ThenBy(y => y.Nome).ToList())
			{				
				string nm = c.Nome;

				decimal sld = c.VlSaldo;

				l.Add("CONTA: " + nm);

				// The widths 21 and 11, the two separating spaces and the two-letter CR/DB marker
				// add up to 36, the width of the dashed rules.
				l.Add("SALDO INICIAL:".Right(21, " ") + " " + c.VlSaldo.ToString("#,##0.00").Left(11, " ") + " " + (c.VlSaldo.IsCredito() ? "CR" : "DB"));
				l.Add("------------------------------------");
				l.Add("DATA- EVENTO------------ ----VALOR--");
				l.Add("HISTORICO");
				l.Add("------------------------------------");

				// Example: an opening balance of 100.00 with entries of -30.00 and +50.00 gives a
				// final balance of 120.00, a debit total of -30.00, a credit total of 50.00 and a
				// period balance of 20.00.
				decimal tot = sld;
				var ls = e.Lancamentos.Where(x => 
					x.ContaTesourariaId == c.ContaTesourariaId).OrderBy(x => x.Data).ThenBy(x => x.LancamentoTesourariaId).ToList();

				foreach(var ll in ls)
				{
						l.Add((ll.Data.ToString("dd/MM") + " " + ll.EventoTesourariaNome).Right(21) + " " + ll.Valor.ToString("#,##0.00", "#").Left(11) + " " + (ll.Valor.IsCredito() ? "CR" : "DB"));
						l.Add("  " + ll.Historico.Right(36, " "));
						tot += ll.Valor;
				}
				l.Add("------------------------------------");
				// An entry of exactly zero goes into the debit total, because the test is Valor <=
				// 0.
				l.Add("TOTAIS DEBITO:".Right(21, " ") + " " + ls.Where(x => x.Valor <= 0).Sum(x => x.Valor).ToString("#,##0.00").Left(11, " "));
				l.Add("TOTAIS CREDITO:".Right(21, " ") + " " + ls.Where(x => x.Valor > 0).Sum(x => x.Valor).ToString("#,##0.00").Left(11, " "));
				l.Add("SALDO FINAL:".Right(21, " ") + " " + tot.ToString("#,##0.00").Left(11, " "));
				l.Add(" ");

				// This equals the sum of the listed entries, since tot started at the opening
				// balance.
				l.Add("SALDO DO PERIODO:".Right(21, " ") + " " + (tot - sld).ToString("#,##0.00").Left(11, " "));
				l.Add(" ");
			}

			return l;
		}
	}
}
