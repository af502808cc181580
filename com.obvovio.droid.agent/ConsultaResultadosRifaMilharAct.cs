/*
 * Lists draw results of the raffle type labelled by TipoAposta.ENTipo.RM and shows or prints the
 * draws the user selects. OnCreate wires the period and extraction pickers and then loads results.
 * LoadResultados fetches extraction results for the period, keeps only JB entries carrying a tag
 * marker, and caches them in static fields shared by every instance of the activity. LoadExtracoes
 * fills the extraction picker from that cache. Executar sends the selected entries either to the
 * on-screen adapter or to a slip laid out for the configured printer's width. As in the
 * list/header pair, Back returns from the list to the header before leaving.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.App;
using Android.Content.PM;
using Android.OS;
using Android.Widget;
using BelroVan.Pcl.Dto;
using static com.obvovio.droid.agent.Extensions;
using static com.obvovio.droid.agent.RestClient;
using static com.obvovio.droid.agent.Resource;

namespace com.obvovio.droid.agent
{
    [Activity(Label = "Show de Milhar", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = Android.Content.PM.ConfigChanges.KeyboardHidden)]
    public class ConsultaResultadosRifaMilharAct : GActivity
    {
        LinearLayout llheader;
        PeriodoPicker perpk;
        ExtracaoPicker extpkx;
        ListView lv;
        /// <summary>
        /// Static, so the cache outlives a single activity instance: reopening the screen within an
        /// hour for the same period reuses the last load without a request.
        /// </summary>
        static List<ExtracaoResultadoInfo> LastResultados = null;
        /// <summary>
        /// Starts at a fixed past date, so the one-hour age check fails on the first call.
        /// </summary>
        static DateTime LastLoad = new DateTime(2000, 1, 1);
        static DateTime LastInicial = new DateTime(2000, 1, 1);
        /// <summary>
        /// LastInicial and LastFinal record the period of the cached load; a cached load is reused
        /// only while the picker's period still matches them.
        /// </summary>
        static DateTime LastFinal = new DateTime(2000, 1, 1);

        protected override async void OnCreate(Bundle bundle)
        {
            string loc = "a";

            try
            {
                loc = "a01";
               
                base.OnCreate(bundle);
                SetContentView(Resource.Layout.consresmilharlayout);

                xabivback.Visibility = Android.Views.ViewStates.Visible;
                this.SetTitulo(TipoAposta.ENTipo.RM.GetLabel());
                loc = "a02";

                loc = "a03";
                llheader = FindViewById<LinearLayout>(Resource.Id.header);
                var btninicio = FindViewById<Button>(Resource.Id.btninicio);
                var btnbtnselecao = FindViewById<Button>(Resource.Id.btnselecao);
                var btnscreen = FindViewById<Button>(Resource.Id.btnscreen);
                var btnprint = FindViewById<Button>(Resource.Id.btnprint);
                lv = FindViewById<ListView>(Resource.Id.lv);

                loc = "a04";
                // The callback given to PeriodoPicker passes true, forcing a reload that bypasses
                // the cache.
                perpk = new PeriodoPicker(this, btninicio, DateTime.Now.Date.AddDays(-1), DateTime.Now.Date, DateTime.Now.Date.AddDays(-7), DateTime.Now.Date, 10, "Período", async () => { await LoadResultados(true); });
                extpkx = ExtracaoPicker.CreateExtracaoPickerMultiple(this, btnbtnselecao, false, 1, -1, TipoAposta.ENTipo.RM.GetIcon());

                btnscreen.Click += async (s, e) =>
                {
                    await Executar(true);
                };

                btnprint.Click += async (s, e) =>
                {
                    await Executar(false);
                };

                loc = "a05";
                // Loading runs last, after every control and handler exists, because its result is
                // used to fill extpkx; with a fresh cache for the same period, no request is made.
                await LoadResultados(false);

                loc = "a99";
            }
            catch (Exception ex)
            {
                GToast.Show("Erro Create na:" + ex.Message + " Loc:" + loc);
                GDialog.ShowErrorx(this, ex, "Erro Create Cons Res  Loc:" + loc, "");
            }
        }

        /// <summary>
        /// Reloads when forced, when the cache is older than one hour, when nothing is cached
        /// yet or when the period differs from the cached one; otherwise it rebuilds the picker
        /// from the cache.
        /// </summary>
        async System.Threading.Tasks.Task LoadResultados(bool forcado)
        {
            // Because LastResultados starts null and LastLoad starts far in the past, the first
            // call always fetches.
            if (forcado || (DateTime.Now.Subtract(LastLoad).TotalHours > 1) || LastResultados == null || LastInicial != perpk.DataInicial || LastFinal != perpk.DataFinal)
            {
                try
                {
                    var queryReq = Utils.CriarQueryReq(perpk.GetBetween("Data"), "", "");
                    queryReq.AddWhere(Contexto.Ctx.PracaExtracaoIdIn("PracaExtracaoId"));

                    ShowProgressDialog("", true);
                    var dbl = (await Contexto.Ctx.RestClient.Post<QueryReq, QueryResp<List<ExtracaoResultadoInfo>>>("api/v1/root/extracao/resultado/info/list2", queryReq)).Result;
                    // Keeps only JB entries whose tag contains the marker, compared in lower case;
                    // the load time and period are stored beside them so the next check can
                    // compare.
                    LastResultados = dbl.Where(x => x.Tipo == Extracao.ENTipo.JB && x.Tag.ToLower().Contains("#rfmi#")).ToList();
                    LastLoad = DateTime.Now;
                    LastInicial = perpk.DataInicial;
                    LastFinal = perpk.DataFinal;

                    // This tests the unfiltered count, so a response whose entries are all
                    // filtered out gives no toast and leaves the picker with no items.
                    if (dbl.Count == 0) GToast.Show("Nenhuma Extracao Localizada", true);

                    HideProgressDialog();
                    LoadExtracoes();
                }
                catch (Exception ex)
                {
                    // A failed load leaves the previous cache and picker untouched.
                    HideProgressDialog();
                    GDialog.ShowErrorx(ex);
                }
            }
            else
            {
                LoadExtracoes();
            }
        }
        void LoadExtracoes()
        {
            // With nothing cached, the picker keeps whatever items it already had.
            if (LastResultados != null)
            {
                // Only id, name and date are copied into the ExtracaoInfo items the picker shows;
                // the results stay in the cache.
                var data = new List<ExtracaoInfo>();
                foreach (var cada in LastResultados)
                {
                    var d = new ExtracaoInfo();
                    d.ExtracaoId = cada.ExtracaoId;
                    d.Nome = cada.Nome;
                    d.Data = cada.Data;
                    data.Add(d);
                }

                extpkx.SetItens(data);
            }
        }

        async System.Threading.Tasks.Task Executar(bool tela)
        {
            var itens = new List<ExtracaoResultadoInfo>();
            // Keeps the cached results whose ExtracaoId matches any picked extraction, in cache
            // order; a null cache gives an empty list.
            foreach (var info in LastResultados ?? new List<ExtracaoResultadoInfo>())
            {
                var ini = extpkx.Selecionadas.FirstOrDefault(x => x.ExtracaoId == info.ExtracaoId);
                if (ini != null) itens.Add(info);
            }

            try
            {
                // ValidarSelecao is called inside the try, so if it throws, the exception is shown
                // in an error dialog before any output is produced.
                extpkx.ValidarSelecao();
                if (tela)
                {
                    ExecutarTela(itens);
                    return;
                }
                else
                {
                    await ExecutarImpressora(itens);
                    return;
                }
            }
            catch (Exception ex)
            {
                HideProgressDialog();
                GDialog.ShowErrorx(ex);
            }
        }

        async System.Threading.Tasks.Task ExecutarImpressora(List<ExtracaoResultadoInfo> rr)
        {
            // The slip is created for the configured printer. Its Layout picks the wide format
            // (48-character rules, title centred in 22) or the narrow format (32-character rules,
            // title centred in 16).
            var slip = GSlip.Criar(Contexto.Ctx.Impressora);

            switch (slip.Layout)
            {
                case GSlip.ENLayout.Largo:
                    var first = true;
                    var tipoatl = "";
                    // Sorting by Tipo, then Data, prints a banner each time Tipo changes; since
                    // the cache holds only JB entries, the banner prints once, before the first
                    // entry.
                    foreach (var cada in rr.OrderBy(x => x.Tipo).ThenBy(x => x.Data).ToList())
                    {
                        if (tipoatl != cada.Tipo.ToString())
                        {
                            tipoatl = cada.Tipo.ToString();
                            slip.Add(slip.FONT_2() + "================================================");
                            slip.Add(slip.FONT_3() + slip.NEGRITOON() + TipoAposta.ENTipo.RM.GetLabel().Center(22));
                            slip.Add(slip.FONT_2() + "================================================");
                        }

                        // Puts a blank line between entries but none before the first.
                        if (first)
                            first = false;
                        else
                            slip.AddLF();

                        slip.Add(slip.FONT_3() + cada.Nome);
                        slip.Add(slip.FONT_3() + cada.Data.ToString("dd/MM/yy HH:mm"));
                        // Each result drops its fourth character, so "abcdefgh" prints as "abc
                        // efgh". A result shorter than eight characters throws, and the error
                        // reaches the dialog in Executar's catch.
                        foreach (var ccr in cada.Resultados)
                            slip.Add(slip.FONT_3() + ccr.Substring(0, 3) + " " + ccr.Substring(4, 4), 22);
                    }
                    slip.Add(slip.FONT_2() + "================================================");
                    slip.AddLF(3);
                    await GPrinter.Criar("").Imprimir(slip, true, false);
                    break;
                case GSlip.ENLayout.Estreito:
                    first = true;
                    tipoatl = "";
                    foreach (var cada in rr.OrderBy(x => x.Tipo).ThenBy(x => x.Data).ToList())
                    {
                        if (tipoatl != cada.Tipo.ToString())
                        {
                            tipoatl = cada.Tipo.ToString();
                            slip.Add(slip.FONT_2() + "================================");
                            slip.Add(slip.FONT_3() + slip.NEGRITOON() + TipoAposta.ENTipo.RM.GetLabel().Center(16));
                            slip.Add(slip.FONT_2() + "================================");
                        }

                        if (first)
                            first = false;
                        else
                            slip.AddLF();

                        slip.Add(slip.FONT_3() + cada.Nome);
                        slip.Add(slip.FONT_3() + cada.Data.ToString("dd/MM/yy HH:mm"));
                        // Padding with sixteen spaces and then cutting to eleven characters makes
                        // every line exactly eleven wide; "abc efgh" (8 characters) gains three
                        // trailing spaces.
                        foreach (var ccr in cada.Resultados)
                            slip.Add(slip.FONT_3() + (ccr.Substring(0, 3) + " " + ccr.Substring(4, 4) + "                ").Substring(0, 11), 16);
                    }
                    slip.Add(slip.FONT_2() + "================================");
                    slip.AddLF(3);
                    await GPrinter.Criar("").Imprimir(slip, true, false);
                    break;
            }
        }

        void ExecutarTela(List<ExtracaoResultadoInfo> rr)
        {
            try
            {
                ShowHeader(false);
                // Uses the same Tipo-then-Data order as the printout, so the screen and the slip
                // list the draws alike.
                var adp = new ConsultaResultadosRifaMilharAdpz(this, rr.OrderBy(x => x.Tipo).ThenBy(x => x.Data).ToList());
                lv.Adapter = adp;
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(ex);
            }
        }

        public override void OnBackPressed()
        {
            if (llheader.Visibility == Android.Views.ViewStates.Visible)
            {
                base.OnBackPressed();
                return;
            }

            ShowHeader(true);
        }

        void ShowHeader(bool show)
        {
            llheader.Visibility = show.ViewStateTrueVisibleFalseGone();
            lv.Visibility = llheader.Visibility.ViewStateVisibleGoneGoneVisible(); ;
        }
    }

    public class ConsultaResultadosRifaMilharAdpz : BaseAdapter<ExtracaoResultadoInfo>
    {
        /// <summary>
        /// Caches a row's two text views so that reused rows skip the lookups.
        /// </summary>
        private class GViewHolder : Java.Lang.Object
        {
            public ExtracaoResultadoInfo item;
            public TextView tvtipo;
            public TextView tvextracao;
        }

        ConsultaResultadosRifaMilharAct Act;
        List<ExtracaoResultadoInfo> itens;

        public ConsultaResultadosRifaMilharAdpz(ConsultaResultadosRifaMilharAct act, List<ExtracaoResultadoInfo> itens)
        {
            this.Act = act;
            this.itens = itens;
        }

        public override int Count { get { return itens.Count(); } }
        public override ExtracaoResultadoInfo this[int position] { get { return itens[position]; } }
        public override long GetItemId(int position)
        {
            return position;
        }
        public override Android.Views.View GetView(int position, Android.Views.View cview, Android.Views.ViewGroup parent)
        {
            try
            {
                // A null cview means a new row is inflated; otherwise the holder left in its Tag
                // by an earlier call is reused.
                var primeira = (cview == null);
                var item = this[position];
                GViewHolder holder;
                if (primeira)
                {
                    holder = new GViewHolder();
                    cview = Act.LayoutInflater.Inflate(Resource.Layout.consrestypenumberwithletterslist_item, null);
                    holder.tvtipo = cview.FindViewById<TextView>(Resource.Id.tvtipo);
                    holder.tvextracao = cview.FindViewById<TextView>(Resource.Id.tvextracao);
                }
                else
                {
                    holder = (GViewHolder)cview.Tag;
                }
                holder.item = item;
                cview.Tag = holder;

                // The type label is made Invisible, not Gone, so it keeps its space in the row
                // layout.
                holder.tvtipo.Visibility = Android.Views.ViewStates.Invisible;

                var strr = "";
                // Builds one line per result with the same character reshaping as the printout,
                // each line ending in a newline.
                foreach (var cada in item.Resultados)
                    strr = strr + cada.Substring(0, 3) + " " + cada.Substring(4, 4) + System.Environment.NewLine;

                // If the date line fails, the row shows the extraction id and the error text
                // instead.
                try
                {
                    holder.tvextracao.Text = item.Data.ToString("dd/MM HH:mm") + System.Environment.NewLine + strr;
                }
                catch (Exception ex)
                {
                    holder.tvextracao.Text = item.ExtracaoId.ToString() + " " + ex.Message;
                }
            }
            catch (Exception ex)
            {
                // Other errors, such as a result too short to slice, are toasted, and the view is
                // still returned.
                GToast.Show("Erro Load " + ex.Message, true);
            }

            return cview;
        }
        GViewHolder GetViewHolder(Android.Views.View v)
        {
            return v.Tag as GViewHolder;
        }
    }
}
