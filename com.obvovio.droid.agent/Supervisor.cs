/*
 * Shows a popup where a supervisor's summary for a chosen period can be viewed as a list or
 * printed. Both buttons request the same list of text lines from the supervisor summary endpoint,
 * using the picker's dates and the pending checkbox. Viewing fills a ListView; printing formats
 * the lines into a slip and closes the dialog. Static fields hold the dates the picker starts from
 * and are set to today the first time the popup opens.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Android.Graphics;
using Android.Runtime;
using Android.Util;
using Android.Views;
using Android.Widget;
using com.obvovio.droid.agent;
using Extensions = com.obvovio.droid.agent.Extensions;
using Thread = System.Threading.Thread;

namespace com.obvovio.droid.agent
{
	using Newtonsoft.Json;

	using BelroVan.Pcl.Dto;


	public class Supervisor
	{
		/// <summary>
		/// Year 1970 marks these as not yet set; ShowResumoDiarioPopup replaces them with today's
		/// date on first use.
		/// </summary>
		private static DateTime dti = new DateTime(1970, 1, 1);

		private static DateTime dtf = new DateTime(1970, 1, 1);

		public static void ShowResumoDiarioPopup(GActivity act, SupervisorBaseWorkForce sup)
		{
			GDialog gd = new GDialog(act);
			View v = act.LayoutInflater.Inflate(Resource.Layout.lt_supervisor_resumo, null);
			TextView etv = v.FindViewById<TextView>(Resource.Id.tvtitulo);
			etv.Text = "Res Sup " + sup.Nome;
			LinearLayout llheader = v.FindViewById<LinearLayout>(Resource.Id.llheader);
			Button saa = v.FindViewById<Button>(Resource.Id.btopcoes);
			CheckBox cbpend = v.FindViewById<CheckBox>(Resource.Id.cbpend);
			ListView lv = v.FindViewById<ListView>(Resource.Id.lv);
			lv.Visibility = ViewStates.Gone;
			Button btvisualizar = v.FindViewById<Button>(Resource.Id.btvisualizar);
			Button btimprimir = v.FindViewById<Button>(Resource.Id.btimprimir);
			Button btfechar = v.FindViewById<Button>(Resource.Id.btfechar);
			lv.Visibility = ViewStates.Gone;
			if (dti.Year == 1970)
			{
				dti = DateTime.Now.Date;
			}
			if (dtf.Year == 1970)
			{
				dtf = DateTime.Now.Date;
			}
			// Both request handlers read DataInicial and DataFinal from ppk when clicked, not from
			// dti and dtf.
			PeriodoPicker ppk = new PeriodoPicker(act, saa, dti, dtf, DateTime.Now.Date.AddDays(-92), DateTime.Now.Date, 90, "Período");
			btvisualizar.Click += async delegate (object s, EventArgs e)
			{
				try
				{
					act.ShowProgressDialog("", true);
					// URL shape: supervisor 7 with pending checked gives
					// api/v1/root/supervisor/resumo/7/<start>/<end>/1, with each date written as
					// eight yyyyMMdd digits.
					var lines = await Contexto.Ctx.RestClient.Get<List<string>>("api/v1/root/supervisor/resumo/" + sup.SupervisorId.ToString() + "/" + ppk.DataInicial.ToString("yyyyMMdd") + "/" + ppk.DataFinal.ToString("yyyyMMdd") + "/" + (cbpend.Checked ? "1" : "0"), true, null);
					act.HideProgressDialog();
					// After a successful load, the header and both action buttons are hidden,
					// leaving only the list and Fechar. On failure they stay visible so the user
					// can retry.
					llheader.Visibility = ViewStates.Gone;
					lv.Visibility = ViewStates.Visible;
					btimprimir.Visibility = ViewStates.Gone;
					btvisualizar.Visibility = ViewStates.Gone;
					lv.Adapter = new ArrayAdapter<string>(act, Resource.Layout.simple_list_item_1, lines.ToArray<string>());
				}
				catch (Exception ex2)
				{
					act.HideProgressDialog();
					GDialog.ShowErrorx(act, ex2, "", "", false);
				}
			};
			btimprimir.Click += async delegate (object s, EventArgs e)
			{
				try
				{
					act.ShowProgressDialog("", true);
					var lines = await Contexto.Ctx.RestClient.Get<List<string>>("api/v1/root/supervisor/resumo/" + sup.SupervisorId.ToString() + "/" + ppk.DataInicial.ToString("yyyyMMdd") + "/" + ppk.DataFinal.ToString("yyyyMMdd") + "/" + (cbpend.Checked ? "1" : "0"), true, null);
					act.HideProgressDialog();
					llheader.Visibility = ViewStates.Gone;
					btimprimir.Visibility = ViewStates.Gone;
					btvisualizar.Visibility = ViewStates.Gone;
					GSlip slp = GSlip.Criar("");
					foreach (string st in lines)
					{
						// Each line gets the FONT_2 prefix and is passed through Extensions.Right
						// with width 48 and space fill before being added.
						slp.Add(slp.FONT_2() + Extensions.Right(st, 48, " "));
					}
					// Three line feeds follow the last line. The slip then prints, and the dialog
					// closes only if printing did not throw.
					slp.AddLF(3);
					await GPrinter.Criar("").Imprimir(slp, true, false, -1, -1);
					gd.Dismiss();
				}
				catch (Exception ex2)
				{
					act.HideProgressDialog();
					GDialog.ShowErrorx(act, ex2, "", "", false);
				}
			};
			btfechar.Click += async delegate (object s, EventArgs e)
			{
				gd.Dismiss();
			};
			gd.SetContentView(v);
			gd.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(90m), -1);
		}
	}
}
