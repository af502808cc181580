/*
 * Loads extraction results for a chosen date period and lets the user view or print those of the
 * extractions they pick. Results come from the server into static fields that act as a cache
 * shared by every instance of the activity. The extraction picker is filled from that cache, and
 * either button filters the cache down to the picked extractions. The screen path hands that list
 * to the adapter at the end, which renders each entry's date and shortened result lines. The print
 * path builds a slip in one of two widths and sends it to the printer.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Linq;
using Android.App;
using Android.OS;
using Android.Views;
using Android.Widget;
using Android.Content;
using Android.Content.PM;
using Android.Graphics;
using BelroVan.Pcl.Dto;


namespace com.obvovio.droid.agent
{
	/// <summary>
	/// Portrait is fixed, and a keyboard-hidden change does not recreate the activity, so the
	/// loaded list and picker state survive it.
	/// </summary>
	[Activity(Label = "Show de Dezena", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = ConfigChanges.KeyboardHidden)]
    public class ConsultaResultadosRifaDezenaAct : GActivity
	{
        /// <summary>
        /// Static, so the cache outlives this activity instance; reopening the screen can reuse it
        /// without a server call.
        /// </summary>
        private static List<ExtracaoResultadoInfo> LastResultados = null;
        /// <summary>
        /// The year-2000 sentinel makes the elapsed time far over an hour, so the first load in a
        /// process always goes to the server.
        /// </summary>
        private static DateTime LastLoad = new DateTime(2000, 1, 1);
        private static DateTime LastInicial = new DateTime(2000, 1, 1);
        private static DateTime LastFinal = new DateTime(2000, 1, 1);
        private LinearLayout llheader;
        private PeriodoPicker perpk;

        private ExtracaoPicker extpkx;
        private ListView lv;

		protected async override void OnCreate(Bundle bundle)
		{
            // Breadcrumb updated before each step and included in the error toast and dialog to
            // show which step failed.
            string loc = "a";
			try
			{
                loc = "a01";
				base.OnCreate(bundle);
		        SetContentView(Resource.Layout.frm_consultaresultadosrifadezena);
                xabivback.Visibility = ViewStates.Visible;
                SetTitulo(TipoAposta.ENTipo.RD.GetLabel());

                loc = "a02";
				loc = "a03";
				this.llheader = FindViewById<LinearLayout>(Resource.Id.llheader);
                var btnperiodo = FindViewById<Button>(Resource.Id.btnperiodo);
                var btnextracao = FindViewById<Button>(Resource.Id.btnextracao);
                var btnexecutar = FindViewById<Button>(Resource.Id.btnexecutar);
                var btnimprimir = FindViewById<Button>(Resource.Id.btnimprimir);
                lv = FindViewById<ListView>(Resource.Id.lv);

				loc = "a04";
				// The callback passed here always forces a server reload rather than going through
				// the cache check.
				this.perpk = new PeriodoPicker(this, btnperiodo, DateTime.Now.Date.AddDays(-1), DateTime.Now.Date,
																  DateTime.Now.Date.AddDays(-7), DateTime.Now.Date, 10,
																  "Período", async () => { await this.LoadResultados(true); });

                extpkx = ExtracaoPicker.CreateExtracaoPickerMultiple(this, btnextracao, false, 1, -1, TipoAposta.ENTipo.RD.GetIcon());
                // Both buttons share Executar: true renders the list on screen, false prints a
                // slip.
                btnexecutar.Click += async delegate {
                    await this.Executar(true);
                };
                btnimprimir.Click += async delegate {
                    await this.Executar(false);
                };
                
                loc = "a05";
                // A non-forced load, so a cache under an hour old is reused only if it was filled
                // for the period the picker now shows.
                await this.LoadResultados(false);

				loc = "a99";
			}			
			catch (Exception exc)
			{
                GToast.Show("Erro Create na:" + exc.Message + " Loc:" + loc);
				GDialog.ShowErrorx(this, exc, "Erro Create Cons Res  Loc:" + loc);

			}
		}

        /// <summary>
        /// Reloads from the server when forced, when the last load is more than an hour old, when
        /// the period differs from the cached one, or when nothing is cached yet. Otherwise the
        /// picker is just refilled from the cache.
        /// </summary>
        private async Task LoadResultados(bool forcado)
        {
            // Example: a load at 10:00 checked again at 11:30 is 1.5 hours old, so it reloads even
            // if the period is unchanged. If the server call fails, the cache and the picker keep
            // their previous contents.
            if (forcado || (DateTime.Now.Subtract(LastLoad).TotalHours > 1 || LastResultados == null
                || LastInicial != perpk.DataInicial || LastFinal != perpk.DataFinal))
            {
                try
                {
                    var qr = Utils.CriarQueryReq(perpk.GetBetween("Data"), "","");
                    qr.AddWhere(Contexto.Ctx.PracaExtracaoIdIn("PracaExtracaoId"));

                    this.ShowProgressDialog("");
                    var todos = (await Contexto.Ctx.RestClient.Post<QueryReq, QueryResp<List<ExtracaoResultadoInfo>>>
                                        ("api/v1/root/extracao/resultado/info/list2", qr, true)).Result;


                    // Keeps only JB-type results whose tag contains the marker, ignoring case;
                    // every later path works on this filtered list.
                    LastResultados = todos.Where(x => x.Tipo == Extracao.ENTipo.JB && x.Tag.ToLower().Contains("#rfdz#")).ToList();
                    // The period is recorded with the load time so the next non-forced call can
                    // tell whether the cache still matches the picker.
                    LastLoad = DateTime.Now;
                    LastInicial = perpk.DataInicial;
                    LastFinal = perpk.DataFinal;
                    // Tested on the unfiltered list, so the toast appears only when the server
                    // returned nothing at all, not when the filter removed everything.
                    if (todos.Count == 0)
                    {
                        GToast.Show("Nenhuma Extracao Localizada", true);
                    }
                    // The dialog is hidden before the picker is refilled; the catch hides it too
                    // so a failure does not leave it open.
                    this.HideProgressDialog();
                    LoadExtracoes();
                }
                catch (Exception ex)
                {
                    this.HideProgressDialog();
                    GDialog.ShowErrorx(ex);
                }
            }
            else
            {
                LoadExtracoes();
            }
        }

        private void LoadExtracoes()
        {
            // Null only until the first successful load; in that case the picker keeps whatever
            // items it had.
            if (LastResultados != null)
            {
                // Each cached result becomes one picker item carrying only its id, name and date.
                var es = new List<ExtracaoInfo>();
                foreach (var i in LastResultados)
                {
                    var e = new ExtracaoInfo();
                    e.ExtracaoId = i.ExtracaoId;
                    e.Nome = i.Nome;
                    e.Data = i.Data;
                    es.Add(e);
                }

                extpkx.SetItens(es);
            }

            
        }


        /// <summary>
        /// The filtered list is built before validation, so a failed selection check goes to the
        /// catch and nothing is shown or printed.
        /// </summary>
        private async Task Executar(bool tela)
        {
            var rr = new List<ExtracaoResultadoInfo>();
            // With nothing cached, an empty list is used, so the loop runs zero times.
            foreach (var r in LastResultados ?? new List<ExtracaoResultadoInfo>())
            {
                // Matches by ExtracaoId and keeps the cache's order; sorting is left to the output
                // methods.
                if (extpkx.Selecionadas.FirstOrDefault(x => x.ExtracaoId == r.ExtracaoId) != null)
                {
                    rr.Add(r);
                }
            }

            try
            {
                extpkx.ValidarSelecao();

                if (tela)
                {
                    this.ExecutarTela(rr);
                }
                else
                {
                    await this.ExecutarImpressora(rr);
                }
            }
            catch (Exception e)
            {
                this.HideProgressDialog();
                GDialog.ShowErrorx(e);
            }
        }

        
        /// <summary>
        /// The two layouts differ only in rule width (48 vs 32 characters) and the centering width
        /// of the banner; any other layout prints nothing.
        /// </summary>
        private async Task ExecutarImpressora(List<ExtracaoResultadoInfo> rr)
        {
            var sb = GSlip.Criar(Contexto.Ctx.Impressora);

            switch (sb.Layout)
            {
                case GSlip.ENLayout.Largo:
                    var flag = true;
                    var ttt = "";
                    // Since the cache holds only JB results, every entry shares one Tipo and the
                    // banner is printed once, before the first entry.
                    foreach (var r in rr.OrderBy(x => x.Tipo).ThenBy(x => x.Data).ToList())
                    {
                        if (ttt != r.Tipo.ToString()) { 
                            ttt = r.Tipo.ToString();
                            sb.Add(sb.FONT_2() + "================================================");
                            sb.Add(sb.FONT_3() + sb.NEGRITOON() + TipoAposta.ENTipo.RD.GetLabel().Center(22));
                            sb.Add(sb.FONT_2() + "================================================");
                        }
                        // The flag adds a blank line between extractions but not before the first
                        // one.
                        if (flag)
                        {
                            flag = false;
                        }
                        else
                        {
                            sb.AddLF();
                        }
                        sb.Add(sb.FONT_3() + r.Nome);
                        sb.Add(sb.FONT_3() + r.Data.ToString("dd/MM/yy HH:mm"));
                        foreach (var n in r.Resultados)
                        {
                            // Each result line is its first three characters, a space and the two
                            // characters at index 6; "12345678" becomes "123 78". A result shorter
                            // than eight characters throws, and the exception reaches Executar's
                            // catch.
                            sb.Add(sb.FONT_3() + n.Substring(0, 3) + " " + n.Substring(6, 2), 22);
                        }
                    }
                    sb.Add(sb.FONT_2() + "================================================");
                    sb.AddLF(3);
                    
                    // The printer is called only after the whole slip is built, so an exception
                    // earlier in the loop prints nothing.
                    await GPrinter.Criar("").Imprimir(sb);
                    break;
                case GSlip.ENLayout.Estreito:
                    var flag2 = true;
                    var ttt2 = "";
                    foreach (var r in rr.OrderBy(x => x.Tipo).ThenBy(x => x.Data).ToList())
                    {
                        if (ttt2 != r.Tipo.ToString())
                        {
                            ttt2 = r.Tipo.ToString();
                            sb.Add(sb.FONT_2() + "================================");
                            sb.Add(sb.FONT_3() + sb.NEGRITOON() + "Show Dezena".Center(16));
                            sb.Add(sb.FONT_2() + "================================");
                        }
                        if (flag2)
                        {
                            flag2 = false;
                        }
                        else
                        {
                            sb.AddLF();
                        }
                        sb.Add(sb.FONT_3() + r.Nome);
                        sb.Add(sb.FONT_3() + r.Data.ToString("dd/MM/yy HH:mm"));
                        foreach (var n in r.Resultados)
                        {
                            // The line is padded with spaces and cut to 11 characters, so "123 78"
                            // becomes "123 78" plus five spaces, giving every entry the same
                            // width.
                            sb.Add(sb.FONT_3() + (n.Substring(0, 3) + " " + n.Substring(6, 2) + "                ").Substring(0, 11), 16);
                        }
                    }
                    sb.Add(sb.FONT_2() + "================================");
                    sb.AddLF(3);
                    
                    await GPrinter.Criar("").Imprimir(sb);
                    break;

            }
        }

        /// <summary>
        /// Hides the filter header and shows the list, sorted by type then date as on the printed
        /// slip.
        /// </summary>
        private void ExecutarTela(List<ExtracaoResultadoInfo>  rr)
        {
            try
            {
                this.ShowHeader(false);
                var a = new ConsultaResultadosRifaDezenaAdpz(this, rr.OrderBy(x => x.Tipo).ThenBy(x => x.Data).ToList());

                lv.Adapter = a;
            }
            catch (Exception exc)
            {
                GDialog.ShowErrorx(exc);
            }
        }

        /// <summary>
        /// Back first returns from the list to the filter header; only when the header is already
        /// visible does it leave the activity.
        /// </summary>
        public override void OnBackPressed()
        {
            if (llheader.Visibility == ViewStates.Visible)
            {
                base.OnBackPressed();
            }
            else
            {
                ShowHeader(true);
            }
        }

        private void ShowHeader(bool show)
        {
            // The list's visibility is derived from the header's, so one call switches both views.
            this.llheader.Visibility = show.ViewStateTrueVisibleFalseGone();
            this.lv.Visibility = this.llheader.Visibility.ViewStateVisibleGoneGoneVisible();
        }

    }


	/// <summary>
	/// Feeds the result list to the ListView, one row per extraction, with the row's position used
	/// as its id.
	/// </summary>
	public class ConsultaResultadosRifaDezenaAdpz : BaseAdapter<ExtracaoResultadoInfo>
	{
		private ConsultaResultadosRifaDezenaAct Act;
		private List<ExtracaoResultadoInfo> itens;
	
		public ConsultaResultadosRifaDezenaAdpz(ConsultaResultadosRifaDezenaAct act, List<ExtracaoResultadoInfo> itens)
		{
			this.Act = act;
			this.itens = itens;
		}
		public override int Count => itens.Count();

		public override ExtracaoResultadoInfo this[int position] => itens[position];

        public override long GetItemId(int position)
		{
			return position;
		}

        private class GViewHolder : Java.Lang.Object 
		{
            public ExtracaoResultadoInfo item;
            public TextView tvtipo;
            public TextView tvextracao;
		}

        /// <summary>
        /// A new row is inflated only when no recycled view is given; otherwise the holder stored
        /// in the view's Tag is reused and rebound to the current item.
        /// </summary>
        public override View GetView(int position, View cview, ViewGroup parent)
		{
			try
			{
                var nv = cview == null;
                ExtracaoResultadoInfo m = this[position];

                GViewHolder h;
				if (nv)
				{
                    h = new GViewHolder();
                    cview = Act.LayoutInflater.Inflate(Resource.Layout.linha_consultaextracaohistoricorifadezena, null);
                    h.tvtipo = cview.FindViewById<TextView>(Resource.Id.tvtipo);
                    h.tvextracao = cview.FindViewById<TextView>(Resource.Id.tvextracao);
				}
				else
				{
					h = (GViewHolder)cview.Tag;
				}
                h.item = m;
                cview.Tag = h;

                // The type field is hidden on every row but still takes space, since Invisible
                // keeps its layout.
                h.tvtipo.Visibility = ViewStates.Invisible;
                var res = "";
                foreach (var r in m.Resultados)
                {
                    // The same three-plus-two character cut as on the slip, one result per line; a
                    // short result string throws and is reported by the outer toast.
                    res = res + r.Substring(0, 3) + " " + r.Substring(6, 2) + Environment.NewLine;
                }

                try
                {
                    // If formatting fails, the inner catch replaces the text with the extraction
                    // id and the error message, so the row still shows something.
                    h.tvextracao.Text = m.Data.ToString("dd/MM HH:mm") + Environment.NewLine + res;
                }
                catch (Exception exc)
                {

                    h.tvextracao.Text = m.ExtracaoId + " " + exc.Message;
                }
            }
			catch (Exception exc)
			{
                GToast.Show("Erro Load " + exc.Message, true);
			}
            return cview;
		}

        private GViewHolder GetViewHolder(View v)
        {
            return v.Tag as GViewHolder;
        }

    }


}
