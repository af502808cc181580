/*
 * Shows draw results for a chosen period, either as an on-screen list or as a printed slip.
 * OnCreate builds a period picker and a multi-select picker. LoadResultados fetches results from
 * the REST API, keeps only JB-type entries, and stores them in static fields that every instance
 * of this activity shares. LoadExtracoes then fills the picker from that cache. Executar keeps the
 * cached results whose ids are selected and passes them to ExecutarTela, which hides the header
 * and binds the adapter, or to ExecutarImpressora, which formats the slip.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Android.App;
using Android.Content.PM;
using Android.OS;
using Android.Widget;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    [Activity(Label = "Consultar Resultados", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = global::Android.Content.PM.ConfigChanges.KeyboardHidden)]            
	public class ConsultaResultadosZooAct : GActivity {

        private LinearLayout llheader;
        private PeriodoPicker perpk;
        private ExtracaoPicker extpk;
        private ListView lv;


        /// <summary>
        /// Static cache shared by all instances of this activity, so reopening the screen can reuse
        /// an earlier load. It stays null until a load succeeds.
        /// </summary>
        private static List<ExtracaoResultadoInfo> LastResultados = null;
        /// <summary>
        /// Starts at 2000-01-01, so the "older than one hour" test in LoadResultados is true before
        /// the first load.
        /// </summary>
        private static DateTime LastLoad = new DateTime(2000, 1, 1);
        /// <summary>
        /// LastInicial and LastFinal record the period that produced LastResultados; LoadResultados
        /// compares them with the picker's period before reusing the cache.
        /// </summary>
        private static DateTime LastInicial = new DateTime(2000, 1, 1);
        private static DateTime LastFinal= new DateTime(2000, 1, 1);
        
        /// <summary>
        /// loc records the last checkpoint reached, so the toast and error dialog say how far
        /// creation got before an exception.
        /// </summary>
        protected override async void OnCreate(Bundle bundle) {
            string loc = "a";
            try {
                loc = "a01"; base.OnCreate(bundle);

                SetContentView(Resource.Layout.consulta_resultado_zoo);
                xabivback.Visibility = Android.Views.ViewStates.Visible;
                SetTitulo("Resultados " + Contexto.Ctx.TituloProdutoJB());

                loc = "a02"; 
                loc = "a03";
                llheader = FindViewById<LinearLayout>(Resource.Id.conresult_llheader);
                Button bt_periodo = FindViewById<Button>(Resource.Id.conresult_bt_periodo);
                Button bt_extracao = FindViewById<Button>(Resource.Id.conresult_bt_extracao);
                Button bt_apurar = FindViewById<Button>(Resource.Id.conresult_bt_apurar);
                Button bt_imprimir = FindViewById<Button>(Resource.Id.conresult_bt_imprimir);
                lv = FindViewById<ListView>(Resource.Id.conresult_lv);

                loc = "a04";
                // The picker is given yesterday and today, then a week ago and today. Its callback
                // forces a reload, so picking a new period always refetches instead of using the
                // cache.
                perpk = new PeriodoPicker(this, bt_periodo, DateTime.Now.Date.AddDays(-1), DateTime.Now.Date, DateTime.Now.Date.AddDays(-7), DateTime.Now.Date, 10, "Período", async()=> {
                    await LoadResultados(true);
                });
                // The items of this picker are replaced by LoadExtracoes each time results are
                // loaded or reused.
                extpk = ExtracaoPicker.CreateExtracaoPickerMultiple(this, bt_extracao, false, 1, -1, Contexto.Ctx.IconeProdutoJB());

                // Apurar passes true to show the results on screen; Imprimir passes false to print
                // them.
                bt_apurar.Click += async (s,e) => { await Executar(true);  };
                bt_imprimir.Click += async (s,e) => { await Executar(false);  };

                loc = "a05"; 
                // This load is not forced, so the cache is reused if a previous instance loaded
                // the same period less than an hour ago.
                await LoadResultados(false);

                loc = "a99";
            } catch (Exception ex) {
                GToast.Show("Erro Create na:" + ex.Message + " Loc:" + loc, false);
                GDialog.ShowErrorx(this, ex, "Erro Create Cons Res  Loc:" + loc);
            }
        }

        private async Task LoadResultados(bool forcado) {
            // Reload when forced, when the cache is over an hour old, when nothing was ever
            // loaded, or when the cached period differs from the picker's; otherwise only the
            // picker is refilled from the cache.
            if (forcado || DateTime.Now.Subtract(LastLoad).TotalHours > 1 || LastResultados == null || LastInicial != perpk.DataInicial || LastFinal != perpk.DataFinal) {
                try {
                    // The query filters Data by the picker's period and adds a restriction to the
                    // context's PracaExtracaoId list.
                    QueryReq qr = Utils.CriarQueryReq(perpk.GetBetween("Data"), "");
                    qr.AddWhere(Contexto.Ctx.PracaExtracaoIdIn("PracaExtracaoId"));
                    ShowProgressDialog("", true);
                    List<ExtracaoResultadoInfo> rr = (await Contexto.Ctx.RestClient.Post<QueryReq, QueryResp<List<ExtracaoResultadoInfo>>>("api/v1/root/extracao/resultado/info/list2", qr)).Result;
                    // Only JB results are kept. The toast below checks the unfiltered rr, so it
                    // appears only when the server returned nothing at all.
                    List<ExtracaoResultadoInfo> rrs = rr.Where(x => x.Tipo == Extracao.ENTipo.JB).ToList();
                    LastResultados = rrs;
                    LastLoad = DateTime.Now;
                    // The period is stored with the results so the next unforced call can tell
                    // whether the cache matches the picker.
                    LastInicial = perpk.DataInicial;
                    LastFinal = perpk.DataFinal;
                    if (rr.Count == 0) {
                        GToast.Show("Nenhuma Extracao Localizada");
                    }
                    // The progress dialog is closed before the picker is refilled.
                    HideProgressDialog();
                    LoadExtracoes();
                } catch (Exception ex) {
                    HideProgressDialog();
                    GDialog.ShowErrorx(ex);
                }
            }else{
                LoadExtracoes();
            }
        }
        /// <summary>
        /// Maps each cached result to one ExtracaoInfo carrying its id, name and date. When nothing
        /// has been loaded, the picker is left as it is.
        /// </summary>
        private void LoadExtracoes() {
            if (LastResultados != null) {
                List<ExtracaoInfo> i = new List<ExtracaoInfo>();
                foreach (ExtracaoResultadoInfo e in LastResultados) {
                    ExtracaoInfo a = new ExtracaoInfo();
                    a.ExtracaoId = e.ExtracaoId;
                    a.Nome = e.Nome;
                    a.Data = e.Data;
                    i.Add(a);
                }
                extpk.SetItens(i);
            }
        }
        /// <summary>
        /// Example: if the cache holds ids 5, 7 and 9 and only 7 is selected, rr holds just the
        /// result with id 7. The filtering runs before ValidarSelecao, so any exception from
        /// validation or output ends in an error dialog.
        /// </summary>
        private async Task Executar(bool tela) {
            List<ExtracaoResultadoInfo> rr = new List<ExtracaoResultadoInfo>();
            // LastResultados is null until a load succeeds, so an empty list is used in its place
            // until then. A draw is kept when its ExtracaoId is among the selected picker items.
            foreach (ExtracaoResultadoInfo r in LastResultados ?? new List<ExtracaoResultadoInfo>()) {
                if (extpk.Selecionadas.FirstOrDefault(x =>x.ExtracaoId == r.ExtracaoId) != null) {
                    rr.Add(r);
                }
            }
            try {
                extpk.ValidarSelecao();
                if (tela) {
                    ExecutarTela(rr);
                }else{
                    await ExecutarImpressora(rr);
                }
            } catch (Exception fex) {
                HideProgressDialog();
                GDialog.ShowErrorx(fex);
            }
        }
        /// <summary>
        /// Builds a slip for the configured printer. Results are sorted by Tipo, then Data. A
        /// header block is added whenever Tipo changes, and a blank line goes between draws but not
        /// before the first. If the layout matches neither case, nothing is printed.
        /// </summary>
        private async Task ExecutarImpressora(List<ExtracaoResultadoInfo> rr) {
            
            GSlip ss = GSlip.Criar(Contexto.Ctx.Impressora);
            switch (ss.Layout) {
                case GSlip.ENLayout.Largo:
                    bool l = true;
                    string tp = "";
                    // The wide layout uses 48-character separators and centers the title to 23
                    // characters in FONT_3.
                    foreach (ExtracaoResultadoInfo r in rr.OrderBy(x => x.Tipo).ThenBy(x=>x.Data).ToList()) {
                        if (tp != r.Tipo.ToString()) {
                            tp = r.Tipo.ToString();
                            ss.Add(ss.FONT_2() + ss.NEGRITOON() + tp.Capitalize().Center(46));
                            ss.Add(ss.FONT_2() + "================================================");
                            ss.Add(ss.FONT_3() + Contexto.Ctx.TituloJB().Center(23));
                            ss.Add(ss.FONT_2() + "================================================");
                        }
                        if (l) {
                            l = false;
                        }else{
                            ss.AddLF(1);    
                        }
                        ss.Add(ss.FONT_3() + r.Nome);
                        ss.Add(ss.FONT_3() + r.Data.ToString("dd/MM/yy HH:mm"));
                        foreach (string s in r.Resultados) {
                            // Each result is padded with spaces and cut to exactly 12 characters:
                            // "123" prints as "123" followed by nine spaces, and longer strings
                            // are truncated.
                            ss.Add(ss.FONT_3() + (s + "              ").Substring(0,12));    
                        }
                    }
                    ss.Add(ss.FONT_2() + "================================================");
                    ss.AddLF(3);
                    await GPrinter.Criar("").Imprimir(ss);
                    break;
                // The narrow layout is the same as the wide one, but with 32-character rules and
                // centering widths of 32 and 16.
                case GSlip.ENLayout.Estreito:
                    bool l2 = true;
                    string tp2 = "";
                    foreach (ExtracaoResultadoInfo r in rr.OrderBy(x => x.Tipo).ThenBy(x=>x.Data).ToList()) {
                        if (tp2 != r.Tipo.ToString()) {
                            tp2 = r.Tipo.ToString();
                            ss.Add(ss.FONT_2() + tp2.Capitalize().Center(32));
                            ss.Add(ss.FONT_2() + "================================");
                            ss.Add(ss.FONT_3() + Contexto.Ctx.TituloJB().Center(16));
                            ss.Add(ss.FONT_2() + "================================");
                        }
                        if (l2) {
                            l2 = false;
                        }else{
                            ss.AddLF(1);    
                        }
                        ss.Add(ss.FONT_3() + r.Nome);
                        ss.Add(ss.FONT_3() + r.Data.ToString("dd/MM/yy HH:mm"));
                        foreach (string s in r.Resultados) {
                            ss.Add(ss.FONT_3() + (s + "              ").Substring(0,12));    
                        }
                    }
                    ss.Add(ss.FONT_2() + "================================");
                    ss.AddLF(3);
                    await GPrinter.Criar("").Imprimir(ss);
                    break;
            }
                
        }
        /// <summary>
        /// The adapter receives a copy sorted by Tipo, then Data. Its type headings depend on that
        /// order.
        /// </summary>
        private void ExecutarTela(List<ExtracaoResultadoInfo> rr) {
            try {
                ShowHeader(false);
                lv.Adapter = new ConsultaResultadosZooAdp(this, rr.OrderBy(x => x.Tipo).ThenBy(x=>x.Data).ToList());
            } catch (Exception ex) {
                GDialog.ShowErrorx(ex);
            }
        }

        /// <summary>
        /// While the list is showing, back returns to the header instead of closing the screen.
        /// </summary>
        public override void OnBackPressed() {
            if (llheader.Visibility == Android.Views.ViewStates.Visible) {
                base.OnBackPressed();
            }else{
                ShowHeader(true);
            }
        }
        /// <summary>
        /// The list's visibility is always set to the opposite of the header's.
        /// </summary>
        private void ShowHeader(bool show) {
            llheader.Visibility = Utils.ViewStateTrueVisibleFalseGone(show);
            lv.Visibility = Utils.ViewStateVisibleGoneGoneVisible(llheader.Visibility);
        }
    }
    /// <summary>
    /// Each row shows the draw time and its results. A type heading is added to the first row and
    /// to any row whose Tipo differs from the row before it.
    /// </summary>
    public class ConsultaResultadosZooAdp : BaseAdapter<ExtracaoResultadoInfo> {

        ConsultaResultadosZooAct Act;
        List<ExtracaoResultadoInfo> itens;

        public ConsultaResultadosZooAdp(ConsultaResultadosZooAct act, List<ExtracaoResultadoInfo> itens) {
            Act = act;
            this.itens = itens;
        }
        public override int Count {
            get { return itens.Count(); }
        }
        public override ExtracaoResultadoInfo this[int position] {
            get { return itens[position];}
        }
        public override long GetItemId(int position) {
            return position;
        }
        /// <summary>
        /// Reuses recycled rows: the holder is created when a row is first inflated, stored in Tag
        /// and read back later.
        /// </summary>
        public override Android.Views.View GetView(int position, Android.Views.View cview, Android.Views.ViewGroup parent) {
            try {
                GViewHolder h;
                if (cview == null) {
                    h = new GViewHolder();
                    cview = Act.LayoutInflater.Inflate(Resource.Layout.consulta_resultado_zoo_item, null);
                    h.tvtipo = cview.FindViewById<TextView>(Resource.Id.conresultitem_tv_tipo);
                    h.tvextracao = cview.FindViewById<TextView>(Resource.Id.conresultitem_tv_extracao);
                } else {
                    h = (GViewHolder)cview.Tag;
                }
                h.item = this[position];
                cview.Tag = h;
                // The position == 0 test short-circuits, so the first row never reads index -1.
                h.tvtipo.Visibility = Utils.ViewStateTrueVisibleFalseGone(position == 0 || this[position].Tipo != this[position - 1].Tipo);
                if (h.tvtipo.Visibility == Android.Views.ViewStates.Visible) {
                    h.tvtipo.Text = "*** " + this[position].Tipo.ToString().Capitalize();
                }
                string s = "";
                // Each result line ends with a newline, including the last one.
                foreach (string n in this[position].Resultados) {
                    s += n + Environment.NewLine;
                }
                try {
                    h.tvextracao.Text = this[position].Data.ToString("dd/MM HH:mm") + Environment.NewLine + s;
                } catch (Exception ex) {
                    h.tvextracao.Text = this[position].ExtracaoId.ToString() + " " + ex.Message;
                }
            } catch (Exception e) {
                GToast.Show("Erro Load " + e.Message, true);
            }
            return cview;
        }
        private GViewHolder GetViewHolder(Android.Views.View v) {
            return v.Tag as GViewHolder;
        }
        /// <summary>
        /// Derives from Java.Lang.Object so it can be stored in a view's Tag.
        /// </summary>
        private class GViewHolder : Java.Lang.Object {
            public ExtracaoResultadoInfo item;
            public TextView tvtipo, tvextracao;
        }
    }
}
