/*
 * Looks up bolão de dezena results for a chosen period and shows them on screen or prints them on
 * a slip. The filter header holds a period picker and two buttons, and both buttons call Executar.
 * Executar builds a query from the picked dates and the context's praça filter, posts it, and
 * passes the results to ExecutarTela or ExecutarImpressora. The screen mode hides the header and
 * binds the list to ConsultaResultadosBolaoDezenaAdp. A back press then restores the header
 * instead of leaving.
 */
using System;
using Android.App;
using Android.Content.PM;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using System.Collections.Generic;
using BelroVan.Pcl.Dto;
using System.Linq;
using System.Threading.Tasks;

namespace com.obvovio.droid.agent
{

    [Activity(Label = "Consultar Resultados de Bolão de Dezena", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = ConfigChanges.ScreenSize)]
    public class ConsultaResultadosBolaoDezenaAct : GActivity
    {
        /// <summary>
        /// Filter area. OnBackPressed uses its visibility to tell the filter view from the results
        /// view.
        /// </summary>
        LinearLayout llheader;
        PeriodoPicker perpk;
        ListView lv;

        protected override void OnCreate(Bundle bundle)
        {
            string loc = "a";
            try
            {
                loc = "a01";
                base.OnCreate(bundle);
                SetContentView(Resource.Layout.consultaresultadosdezenafiltros);
                xabivback.Visibility = ViewStates.Visible;
                SetTitulo("Resultado de Bolão de Dezena");
                loc = "a03";
                llheader = FindViewById<LinearLayout>(Resource.Id.llheader);
                var bthj = FindViewById<Button>(Resource.Id.bthj);
                var bttela = FindViewById<Button>(Resource.Id.bttela);
                var btimp = FindViewById<Button>(Resource.Id.btimp);
                lv = FindViewById<ListView>(Resource.Id.lv);
                loc = "a04";
                // The picker is bound to the bthj button and is read by Executar through
                // GetBetween.
                perpk = new PeriodoPicker(this, bthj, DateTime.Now.Date.AddDays(-1), DateTime.Now.Date, DateTime.Now.Date.AddDays(-7), DateTime.Now.Date, 10, "Período");
                // Executar(true) selects the on-screen list and Executar(false) the printer.
                bttela.Click += async (object s, EventArgs e) =>
                {
                    await Executar(true);
                };
                btimp.Click += async (object s, EventArgs e) =>
                {
                    await Executar(false);
                };
                loc = "a99";
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(this, ex, "Erro Create Cons Res  Loc:" + loc);
            }
        }
        async Task Executar(bool tela)
        {
            try
            {
                // The picked period becomes a condition on DataSorteio, and the praça restriction
                // from Contexto is joined to it with And.
                var req = Utils.CriarQueryReq(perpk.GetBetween("DataSorteio"), "", "");
                req.AddWhere(Contexto.Ctx.PracaRifaIdIn("PracaRifaId"), "And");
                ShowProgressDialog("", true);
                var resp = await Contexto.Ctx.RestClient.Post<QueryReq, QueryResp<List<BolaoDezenaResultadoInfo>>>("api/v1/root/BolaoDezena/resultado/info/list", req, true);
                var r = resp.Result;
                // An empty result is thrown so the catch closes the progress dialog and shows the
                // message. Nothing is displayed or printed.
                if (r.Count == 0)
                {
                    throw new Exception("Nenhum Bolão de Dezena Localizado");
                }
                // The dialog is closed before output starts, so printing runs without it.
                HideProgressDialog();
                if (tela)
                {
                    ExecutarTela(r);
                }
                else
                {
                    // Errors from printing are not caught inside ExecutarImpressora, so they reach
                    // the catch below.
                    await ExecutarImpressora(r);
                }
            }
            catch (Exception ex)
            {
                HideProgressDialog();
                GDialog.ShowErrorx(ex);
            }
        }
        async Task ExecutarImpressora(List<BolaoDezenaResultadoInfo> rr)
        {
            // Each result is written as a block: draw date and id, then title, subtitle, prize and
            // winner added with a second argument of 44, and each extraction with 48. A dashed
            // separator ends each block. Three line feeds end the slip before it goes to the
            // printer.
            var gslip = GSlip.Criar();
            gslip.Add(gslip.FONT_2() + "================================================");
            gslip.Add(gslip.FONT_2() + "RESULTADO DE BOLAO DE DEZENA");
            gslip.Add(gslip.FONT_2() + "================================================");
            foreach (var r in rr)
            {
                gslip.Add(gslip.FONT_2() + "SORTEIO..:" + r.DataSorteio.ToString("dd/MM/yyyy HH:mm") + "   Id...: " + r.BolaoDezenaId.ToString());
                gslip.Add(gslip.FONT_2() + r.Titulo, 44);
                gslip.Add(gslip.FONT_2() + r.SubTitulo, 44);
                gslip.Add(gslip.FONT_2() + r.Premio, 44);
                gslip.Add(gslip.FONT_2() + r.Vencedor, 44);
                gslip.Add(gslip.FONT_2() + "EXTRACOES:");
                foreach (var ex in r.Extracoes)
                {
                    gslip.Add(gslip.FONT_2() + ex, 48);
                }
                gslip.Add(gslip.FONT_2() + "------------------------------------------------");
            }
            gslip.AddLF(3);
            var prn = GPrinter.Criar();
            await prn.Imprimir(gslip, true, false);
        }
        /// <summary>
        /// Errors while binding are shown in a dialog, and the filter header may already be hidden
        /// by then.
        /// </summary>
        void ExecutarTela(List<BolaoDezenaResultadoInfo> rr)
        {
            try
            {
                // ShowHeader(false) hides the filters and switches the list's visibility along
                // with them.
                ShowHeader(false);
                var adp = new ConsultaResultadosBolaoDezenaAdp(this, rr);
                lv.Adapter = adp;
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(ex);
            }
        }
        public override void OnBackPressed()
        {
            // With the header visible, back closes the screen. With results shown, back returns to
            // the filters and keeps the last adapter.
            if (llheader.Visibility == ViewStates.Visible)
            {
                base.OnBackPressed();
            }
            else
            {
                ShowHeader(true);
            }
        }
        void ShowHeader(bool show)
        {
            llheader.Visibility = Utils.ViewStateTrueVisibleFalseGone(show);
            // The list visibility is derived from the header's only after the header is set, so
            // the two always change together.
            lv.Visibility = Utils.ViewStateVisibleGoneGoneVisible(llheader.Visibility);
        }
    }
    /// <summary>
    /// Turns the result list into rows by inflating consultaresultadodezena0item. Rows are reused
    /// through a GViewHolder kept in each view's Tag.
    /// </summary>
    public class ConsultaResultadosBolaoDezenaAdp : BaseAdapter<BolaoDezenaResultadoInfo>
    {
        ConsultaResultadosBolaoDezenaAct Act;
        List<BolaoDezenaResultadoInfo> itens;
        public ConsultaResultadosBolaoDezenaAdp(ConsultaResultadosBolaoDezenaAct act, List<BolaoDezenaResultadoInfo> itens)
        {
            this.Act = act;
            this.itens = itens;
        }
        public override int Count
        {
            // Count comes from LINQ over the list. GetItemId returns the position itself as the
            // id.
            get { return itens.Count(); }
        }
        public override BolaoDezenaResultadoInfo this[int position]
        {
            get { return itens[position]; }
        }

        public override long GetItemId(int position)
        {
            return position;
        }

        public override View GetView(int position, View cview, ViewGroup parent)
        {
            try
            {
                // A new row looks up all its child views once and stores them in the holder. A
                // recycled row takes the holder from its Tag.
                bool novo = cview == null;
                var item = this[position];
                GViewHolder holder;
                if (novo)
                {
                    holder = new GViewHolder();
                    cview = Act.LayoutInflater.Inflate(Resource.Layout.consultaresultadodezena0item, null);
                    holder.tvtitulo = cview.FindViewById<TextView>(Resource.Id.tvtitulo);
                    holder.tvsubtitulo = cview.FindViewById<TextView>(Resource.Id.tvsubtitulo);
                    holder.tvetc = cview.FindViewById<TextView>(Resource.Id.tvetc);
                    holder.tvresultado = cview.FindViewById<TextView>(Resource.Id.tvresultado);
                    holder.tvvencedor = cview.FindViewById<TextView>(Resource.Id.tvvencedor);
                    // Twenty extraction slots, Extracao01 to Extracao20, are kept in layout order,
                    // so index i holds the i-th extraction.
                    holder.tvexts = new List<TextView>();
                    holder.tvexts.Add(cview.FindViewById<TextView>(Resource.Id.Extracao01));
                    holder.tvexts.Add(cview.FindViewById<TextView>(Resource.Id.Extracao02));
                    holder.tvexts.Add(cview.FindViewById<TextView>(Resource.Id.Extracao03));
                    holder.tvexts.Add(cview.FindViewById<TextView>(Resource.Id.Extracao04));
                    holder.tvexts.Add(cview.FindViewById<TextView>(Resource.Id.Extracao05));
                    holder.tvexts.Add(cview.FindViewById<TextView>(Resource.Id.Extracao06));
                    holder.tvexts.Add(cview.FindViewById<TextView>(Resource.Id.Extracao07));
                    holder.tvexts.Add(cview.FindViewById<TextView>(Resource.Id.Extracao08));
                    holder.tvexts.Add(cview.FindViewById<TextView>(Resource.Id.Extracao09));
                    holder.tvexts.Add(cview.FindViewById<TextView>(Resource.Id.Extracao10));
                    holder.tvexts.Add(cview.FindViewById<TextView>(Resource.Id.Extracao11));
                    holder.tvexts.Add(cview.FindViewById<TextView>(Resource.Id.Extracao12));
                    holder.tvexts.Add(cview.FindViewById<TextView>(Resource.Id.Extracao13));
                    holder.tvexts.Add(cview.FindViewById<TextView>(Resource.Id.Extracao14));
                    holder.tvexts.Add(cview.FindViewById<TextView>(Resource.Id.Extracao15));
                    holder.tvexts.Add(cview.FindViewById<TextView>(Resource.Id.Extracao16));
                    holder.tvexts.Add(cview.FindViewById<TextView>(Resource.Id.Extracao17));
                    holder.tvexts.Add(cview.FindViewById<TextView>(Resource.Id.Extracao18));
                    holder.tvexts.Add(cview.FindViewById<TextView>(Resource.Id.Extracao19));
                    holder.tvexts.Add(cview.FindViewById<TextView>(Resource.Id.Extracao20));
                }
                else
                {
                    holder = (GViewHolder)cview.Tag;
                }
                holder.item = item;
                cview.Tag = holder;
                holder.tvtitulo.Text = "*** " + item.Titulo;
                holder.tvsubtitulo.Text = item.SubTitulo;
                holder.tvetc.Text = "Sorteio:" + item.DataSorteio.ToString("dd/MM/yyyy HH:mm") + "   Id:" + item.BolaoDezenaId.ToString();
                holder.tvvencedor.Text = item.Vencedor;
                holder.tvresultado.Text = item.Resultado;
                // A recycled row may still show an earlier item's extractions, so every slot is
                // hidden first. Then the current item's extractions fill the slots in order. For
                // example, an item with 3 extractions shows slots 0 to 2 and leaves 17 hidden.
                foreach (var t in holder.tvexts)
                {
                    t.Visibility = ViewStates.Gone;
                }
                int i = 0;
                foreach (var e in item.Extracoes)
                {
                    holder.tvexts[i].Text = e;
                    holder.tvexts[i].Visibility = ViewStates.Visible;
                    i++;
                }
            }
            catch (Exception ex)
            {
                // An error while binding shows a toast, and the row is returned filled as far as
                // binding got.
                GToast.Show("Erro Load " + ex.Message, true);
            }
            return cview;
        }
        GViewHolder GetViewHolder(View v)
        {
            // Returns null when the tag is absent or is not a GViewHolder.
            return v.Tag as GViewHolder;
        }
        /// <summary>
        /// Derives from Java.Lang.Object so it can be stored in an Android view's Tag.
        /// </summary>
        class GViewHolder : Java.Lang.Object
        {
            public BolaoDezenaResultadoInfo item;
            public TextView tvtitulo;
            public TextView tvsubtitulo;
            public TextView tvetc;
            public TextView tvresultado;
            public TextView tvvencedor;
            public List<TextView> tvexts;
        }
    }

}
