/*
 * Queries extraction results for a chosen period and keeps only those of type JB whose tag
 * contains "#rfdg#". It caches them in static fields shared by every instance of the activity, and
 * lets the user pick extractions to show in a list or to print. OnCreate wires the period and
 * extraction pickers, then LoadResultados either fetches or reuses the cache, and LoadExtracoes
 * fills the extraction picker from it. Executar keeps the cached results whose ExtracaoId is
 * selected and sends them to ExecutarTela (list through the adapter) or ExecutarImpressora (slip
 * sized by printer layout). The header and the list swap visibility, and Back returns to the
 * header before leaving.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using Newtonsoft.Json;
using BelroVan.Pcl.Dto;


namespace com.obvovio.droid.agent
{

    /// <summary>
    /// Portrait only; with KeyboardHidden in ConfigurationChanges, Android does not recreate the
    /// activity when the keyboard is hidden or shown.
    /// </summary>
    [Activity(ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = Android.Content.PM.ConfigChanges.KeyboardHidden, Label = "Show de Grupo")]
    public class ConsultaResultadosRifaGrupoAct : GActivity
    {
        
        private LinearLayout llheader;
        private PeriodoPicker perpk;
        private ExtracaoPicker extpkx;
        /// <summary>
        /// These static fields outlive the activity instance, so reopening the screen within the
        /// same process can reuse the last fetch.
        /// </summary>
        private static List<ExtracaoResultadoInfo> LastResultados = null;
        /// <summary>
        /// Starting in the year 2000 makes the first age check in LoadResultados exceed one hour,
        /// so the first load always fetches.
        /// </summary>
        private static DateTime LastLoad = new DateTime(2000, 1, 1);
        /// <summary>
        /// LastInicial and LastFinal record the period of the cached fetch; a different picker
        /// period invalidates the cache.
        /// </summary>
        private static DateTime LastInicial = new DateTime(2000, 1, 1);
        private static DateTime LastFinal = new DateTime(2000, 1, 1);
        private ListView lv;
        
        protected async override void OnCreate(Bundle bundle)
        {
            // loc records the last step reached and is appended to the error messages in the
            // catch, so a failure in OnCreate can be located.
            string loc = "a";

            try
            {

                loc = "a01";
                base.OnCreate(bundle);




                SetContentView(Resource.Layout.consultaresultadosrifagrupoact);

                xabivback.Visibility = ViewStates.Visible;
                SetTitulo(TipoAposta.ENTipo.RG.GetLabel());

                loc = "a02";

                loc = "a03";

                llheader = FindViewById<LinearLayout>(Resource.Id.consultaresultadosrifagrupoact_llheader);
                Button btopcoes = FindViewById<Button>(Resource.Id.consultaresultadosrifagrupoact_btopcoes);
                Button btextracao = FindViewById<Button>(Resource.Id.consultaresultadosrifagrupoact_btextracao);
                Button btok = FindViewById<Button>(Resource.Id.consultaresultadosrifagrupoact_btok);
                Button btcancelar = FindViewById<Button>(Resource.Id.consultaresultadosrifagrupoact_btcancelar);
                lv = FindViewById<ListView>(Resource.Id.consultaresultadosrifagrupoact_lv);

                loc = "a04";


                // Defaults to yesterday through today; the callback forces a refetch that bypasses
                // the cache whenever the picker invokes it.
                this.perpk = new PeriodoPicker(
                  this,
                  btopcoes,
                  DateTime.Now.Date.AddDays(-1),
                  DateTime.Now.Date,
                  DateTime.Now.Date.AddDays(-7),
                  DateTime.Now.Date,
                  10,
                  "Período",
                  async () => await LoadResultados(true)
                  );

                // Items for this picker are supplied later by LoadExtracoes through SetItens.
                this.extpkx = ExtracaoPicker.CreateExtracaoPickerMultiple(this, btextracao, false, 1, -1, TipoAposta.ENTipo.RG.GetIcon());

                btok.Click += async delegate
                {
                    await Executar(true);

                };
                // The second button prints rather than cancels: Executar(false) routes to
                // ExecutarImpressora.
                btcancelar.Click += async delegate
                {
                    await Executar(false);
                };





                loc = "a05";


                // Not forced, so a cache younger than one hour for the same period is reused
                // instead of calling the server.
                await LoadResultados(false);

                loc = "a99";
            }
      
            catch (Exception e)
            {


                GToast.Show("Erro Create na:" + e.Message + " Loc:" + loc, false);
                GDialog.ShowErrorx(this, e, "Erro Create Cons Res  Loc:" + loc,"", false);



            }
        }
        /// <summary>
        /// Fetches when forced, when the cache is more than one hour old, when nothing is cached
        /// yet or when the period differs from the cached one. Otherwise it only refills the picker
        /// from the cache.
        /// </summary>
        private async Task LoadResultados(bool forcado)
        {
            // Example: results cached at 10:00 for the same period are reused when the screen is
            // reopened at 10:40, but at 11:05 the age is about 1.08 hours, which is over 1, so
            // they are fetched again.
            if (forcado || DateTime.Now.Subtract(LastLoad).TotalHours > 1 || LastResultados == null || LastInicial != perpk.DataInicial || LastFinal != perpk.DataFinal)
            {

                try
                {

                    // The query restricts Data to the picker's period and PracaExtracaoId to the
                    // context's ids.
                    var qr = Utils.CriarQueryReq(perpk.GetBetween("Data"));

                    qr.AddWhere(Contexto.Ctx.PracaExtracaoIdIn("PracaExtracaoId"));
                    
                    ShowProgressDialog();

                    var resp = await Contexto.Ctx.RestClient.Post<QueryReq, QueryResp<List<ExtracaoResultadoInfo>>>("api/v1/root/extracao/resultado/info/list2", qr);
                    var lista = resp.Result;

                    // Only JB results tagged "#rfdg#" are kept; lowering the tag makes the match
                    // case-insensitive.
                    LastResultados = (from x in lista where x.Tipo == Extracao.ENTipo.JB && x.Tag.ToLower().Contains("#rfdg#") select x).ToList();
                    LastLoad = DateTime.Now;
                    LastInicial = perpk.DataInicial;
                    LastFinal = perpk.DataFinal;

                    // This tests the unfiltered server list, so when results arrive but none pass
                    // the filter above, no toast is shown.
                    if (lista.Count == 0)
                    {
                        GToast.Show("Nenhuma Extracao Localizada");
                    }


                    HideProgressDialog();

                    LoadExtracoes();

                }
                catch (Exception ex)
                {
                    // On failure the static cache keeps its previous contents and the picker is
                    // not refilled.
                    HideProgressDialog();
                    GDialog.ShowErrorx(ex);
                }
            }
            else
            {
                LoadExtracoes();
            }
        }


        /// <summary>
        /// Copies id, name and date from each cached result into the picker's items; when nothing
        /// is cached the picker is left unchanged.
        /// </summary>
        private void LoadExtracoes()
        {

            if (LastResultados != null)
            {

               
                List<ExtracaoInfo> extracoes = new List<ExtracaoInfo>();

                foreach (var r in LastResultados)
                {

                    var ex = new ExtracaoInfo();
          
                    ex.ExtracaoId = r.ExtracaoId;

                    ex.Nome = r.Nome;
                    ex.Data = r.Data;
                    extracoes.Add(ex);

                }

                this.extpkx.SetItens(extracoes);

            }
          
        }

        private async Task Executar(bool tela)
        {
            var rr = new List<ExtracaoResultadoInfo>();
               
            // A null cache is treated as empty; results are matched to the picker selection by
            // ExtracaoId.
            foreach (var rs in LastResultados ?? new List<ExtracaoResultadoInfo>())
            {
                if (extpkx.Selecionadas.FirstOrDefault(x => x.ExtracaoId == rs.ExtracaoId) != null)
                {
                    rr.Add(rs);
                }
            }

            try
            {
                // Any exception from validation, display or printing is reported by the catch
                // below, which also hides a progress dialog.
                extpkx.ValidarSelecao();





                if (tela)
                {
                    ExecutarTela(rr);
                }
                else
                {
                    
               
                   await ExecutarImpressora(rr);

                }
            }

            catch (Exception e)
            {
                HideProgressDialog();
                GDialog.ShowErrorx(e);
            }
        }

        private async Task ExecutarImpressora(List<ExtracaoResultadoInfo> rr)
        {
            // Only the Largo and Estreito layouts produce output; any other layout value falls
            // through the switch and prints nothing.
            var slip = GSlip.Criar(Contexto.Ctx.Impressora);

            switch (slip.Layout)
            {
                case GSlip.ENLayout.Largo:
                    {
                        bool isfirst = true;
                        string ant = "";
                        // Sorted by Tipo then Data; a banner is written whenever Tipo changes, and
                        // because the cache holds only JB results it appears once. The banner text
                        // is the RG label whatever the Tipo.
                        foreach (var r in rr.OrderBy(x => x.Tipo).ThenBy(x => x.Data).ToList())
                        {

                            if (ant != r.Tipo.ToString())
                            {
                                ant = r.Tipo.ToString();
                                slip.Add(slip.FONT_2() + "================================================");
                                slip.Add(slip.FONT_3() + slip.NEGRITOON() + TipoAposta.ENTipo.RG.GetLabel().Center(22));
                                slip.Add(slip.FONT_2() + "================================================");
                            }
                        


                            // A blank line separates result blocks but is skipped before the first
                            // one.
                            if (isfirst)
                            {
                                isfirst = false;
                            }
                            else
                            {
                                slip.AddLF(1);
                            }

                            slip.Add(slip.FONT_3() + r.Nome);
                            slip.Add(slip.FONT_3() + r.Data.ToString("dd/MM/yy HH:mm"));

                            foreach (var rd in r.Resultados)
                            {
                                // Each result prints its first three characters, a space and
                                // everything from index 9 on, so each string must be at least 9
                                // characters long. Example: a 14-character string prints
                                // characters 0–2 and then 9–13.
                                slip.Add(slip.FONT_3() + rd.Substring(0, 3) + " " + rd.Substring(9), 22);
                            }
                        }

                        slip.Add(slip.FONT_2() + "================================================");
                        slip.AddLF(3);
                        // The slip is sent only once every block and the closing rule have been
                        // added.
                        await GPrinter.Criar("").Imprimir(slip, true, false);
                        break;
                    }



                // Same structure as Largo but with shorter rules, the label centred in 16, and
                // only two characters taken from index 9, so each string needs at least 11
                // characters.
                case GSlip.ENLayout.Estreito:
                    {
                        bool isfirst = true;
                        string ant = "";
                        foreach (var r in rr.OrderBy(x => x.Tipo).ThenBy(x => x.Data).ToList())
                        {

                            if (ant != r.Tipo.ToString())
                            {
                                ant = r.Tipo.ToString();
                                slip.Add(slip.FONT_2() + "================================");
                                slip.Add(slip.FONT_3() + slip.NEGRITOON() + TipoAposta.ENTipo.RG.GetLabel().Center(16));
                                slip.Add(slip.FONT_2() + "================================");
                            }


                            if (isfirst)
                            {
                                isfirst = false;
                            }
                            else
                            {
                                slip.AddLF(1);
                            }

                            slip.Add(slip.FONT_3() + r.Nome);
                            slip.Add(slip.FONT_3() + r.Data.ToString("dd/MM/yy HH:mm"));

                            foreach (var rd in r.Resultados)
                            {
                                slip.Add(slip.FONT_3() + rd.Substring(0, 3) + " " + rd.Substring(9, 2), 15);
                            }

                        }

                        slip.Add(slip.FONT_2() + "================================");
                        slip.AddLF(3);
                        await GPrinter.Criar("").Imprimir(slip, true, false);
                        break;
                    }

            }

        
 
        }



        private void ExecutarTela(List<ExtracaoResultadoInfo> rr)
        {
            try
            {
                // Hiding the header makes the list visible, since ShowHeader sets the two views to
                // opposite states.
                ShowHeader(false);

                ConsultaResultadosRifaGrupoAdpz ad = new ConsultaResultadosRifaGrupoAdpz(this, (from x in rr orderby x.Tipo, x.Data select x).ToList());

                 lv.Adapter = ad;
            }
            catch (Exception e)
            {
                GDialog.ShowErrorx(e);
            }
        }


        /// <summary>
        /// From the result list, Back restores the header instead of closing; only from the header
        /// does it leave the activity.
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
            // The list's visibility is derived from the header's, so exactly one of the two is
            // shown.
            llheader.Visibility = Utils.ViewStateTrueVisibleFalseGone(show);
            lv.Visibility = Utils.ViewStateVisibleGoneGoneVisible(llheader.Visibility);
        }



    }





    /// <summary>
    /// Builds one row per result, reusing row views through a holder stored in the view's Tag.
    /// </summary>
    public class ConsultaResultadosRifaGrupoAdpz : BaseAdapter<ExtracaoResultadoInfo>
    {
        private ConsultaResultadosRifaGrupoAct Act;

        private List<ExtracaoResultadoInfo> itens;

        public ConsultaResultadosRifaGrupoAdpz(ConsultaResultadosRifaGrupoAct act, List<ExtracaoResultadoInfo> itens)
        {
            Act = act;
            this.itens = itens;
        }

        /// <summary>
        /// Extends Java.Lang.Object so it can be stored in View.Tag; it caches the row's TextViews
        /// to avoid repeated FindViewById calls.
        /// </summary>
        private class GViewHolder : Java.Lang.Object
        {
            public ExtracaoResultadoInfo item;
            public TextView tvtipo;
            public TextView tvextracao;
        }


        public override int Count => itens.Count();

        public override ExtracaoResultadoInfo this[int position] => itens[position];

        public override long GetItemId(int position)
        {
            return position;
        }

        public override View GetView(int position, View cview, ViewGroup parent)
        {
            try
            {
                // A null convertView means a new row must be inflated; otherwise the holder saved
                // in its Tag is reused.
                var addnovo = cview == null;

                ExtracaoResultadoInfo item = this[position];

                GViewHolder holder;

                if (addnovo)
                {
                    holder = new GViewHolder();
                    cview = Act.LayoutInflater.Inflate(Resource.Layout.consultaresultadosrifagrupoitem, null);

                  
                    holder.tvtipo = cview.FindViewById<TextView>(Resource.Id.consultaresultadosrifagrupoitem_tvtipo);

                    holder.tvextracao = cview.FindViewById<TextView>(Resource.Id.consultaresultadosrifagrupoitem_tvextracao);

                   

                }
                else
                {
                    holder = (GViewHolder)cview.Tag;
                }

                holder.item = item;
                cview.Tag = holder;


                // Invisible rather than Gone, so tvtipo stays hidden but still takes up its space
                // in the row layout.
                holder.tvtipo.Visibility = ViewStates.Invisible;






                string dzentos = "";

                foreach (var rd in item.Resultados)
                {
             
                    // Same format as the narrow slip: the first three characters and two
                    // characters from index 9, one result per line.
                    dzentos += rd.Substring(0,3) + " " + rd.Substring(9, 2) + System.Environment.NewLine;
                }



                try
                {
                    holder.tvextracao.Text = item.Data.ToString("dd/MM HH:mm") + System.Environment.NewLine + dzentos;
                }
                catch (Exception ex)
                {
                    // If formatting fails, the row shows the extraction id and the error message
                    // instead.
                    holder.tvextracao.Text = item.ExtracaoId.ToString() + " " + ex.Message;
                }

            }
            catch (Exception e)
            {
                GToast.Show("Erro Load " + e.Message, true);
            }
            return cview;
        }
        private GViewHolder GetViewHolder(View v)
        {
            return v.Tag as GViewHolder;
        }


    }
}
