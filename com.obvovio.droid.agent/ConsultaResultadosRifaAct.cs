/*
 * Shows raffle results for a chosen draw period, either as a list on screen or as a printed slip.
 * The activity builds a query from the period picker and the raffle locations allowed by the
 * current context, and posts it to the server. It then hands the returned list to the adapter
 * below or to a slip printer. Header and list are shown as alternatives: displaying results hides
 * the header, and Back brings the header back before it leaves the activity. The adapter reuses
 * row views by keeping a holder object in each view's Tag.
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
    [Activity(Label = "Consultar Resultados de Rifa", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = Android.Content.PM.ConfigChanges.KeyboardHidden)]
    public class ConsultaResultadosRifaAct : GActivity
    {
        /// <summary>
        /// Holds the period picker and the action buttons; while it is visible the results list is
        /// gone, and the reverse.
        /// </summary>
        LinearLayout llheader;
        PeriodoPicker perpk;
        ListView lv;

        protected override void OnCreate(Bundle bundle)
        {
            // loc records the last step reached, so the error messages name where creation failed,
            // e.g. "a04" if building the picker throws.
            string loc = "a";

            try
            {
                loc = "a01";
                base.OnCreate(bundle);
                SetContentView(Resource.Layout.consresrifalayout);
                xabivback.Visibility = Android.Views.ViewStates.Visible;

                this.SetTitulo("Resultados de Rifas");

                loc = "a03";
                llheader = FindViewById<LinearLayout>(Resource.Id.header);
                var btninicio = FindViewById<Button>(Resource.Id.btninicio);
                var btnscreen = FindViewById<Button>(Resource.Id.btnscreen);
                var btnprint = FindViewById<Button>(Resource.Id.btnprint);
                lv = FindViewById<ListView>(Resource.Id.lv);

                loc = "a04";
                perpk = new PeriodoPicker(this, btninicio, DateTime.Now.Date.AddDays(-1), DateTime.Now.Date, DateTime.Now.Date.AddDays(-7), DateTime.Now.Date, 10, "Período", null);

                // Both buttons run the same query; the flag only chooses screen output (true) or
                // printer output (false).
                btnscreen.Click += async (s, e) =>
                {
                    await Executar(true);
                };

                btnprint.Click += async (s, e) =>
                {
                    await Executar(false);
                };

                loc = "a99";
            }
            catch (Exception ex)
            {
                GToast.Show("Erro Create na:" + ex.Message + " Loc:" + loc);
                GDialog.ShowErrorx(this, ex, "Erro Create Cons Res  Loc:" + loc, "");
            }
        }

        async System.Threading.Tasks.Task Executar(bool tela)
        {
            try
            {
                // Filters on DataSorteio within the picked period, then narrows the query to the
                // raffle locations the current context allows.
                var queryReq = Utils.CriarQueryReq(perpk.GetBetween("DataSorteio"), "", "");
                queryReq.AddWhere(Contexto.Ctx.PracaRifaIdIn("PracaRifaId"));

                ShowProgressDialog("", true);
                var dbl = (await Contexto.Ctx.RestClient.Post<QueryReq, QueryResp<List<RifaResultadoInfo>>>("api/v1/root/Rifa/resultado/info/list", queryReq)).Result;
                // Throwing here, before HideProgressDialog, sends control to the catch, which
                // hides the dialog and shows this message instead of an empty list or slip.
                if (dbl.Count == 0) throw new Exception("Nenhuma Rifa Localizada");
                HideProgressDialog();

                if (tela)
                {
                    ExecutarTela(dbl);
                    return;
                }
                else
                {
                    await ExecutarImpressora(dbl);
                    return;
                }
            }
            catch (Exception ex)
            {
                HideProgressDialog();
                GDialog.ShowErrorx(ex);
            }
        }

        async System.Threading.Tasks.Task ExecutarImpressora(List<RifaResultadoInfo> rr)
        {
            // Each raffle prints as a line with its draw date and id, then title, subtitle and
            // result, then a dashed rule; three line feeds follow the last entry.
            var slip = GSlip.Criar("");
            slip.Add(slip.FONT_2() + "================================================");
            slip.Add(slip.FONT_2() + "RESULTADO DE RIFA");
            slip.Add(slip.FONT_2() + "================================================");

            foreach (var cada in rr)
            {
                slip.Add(slip.FONT_2() + "SORTEIO..:" + cada.DataSorteio.ToString("dd/MM/yyyy HH:mm") + "   Id...: " + cada.RifaId.ToString());
                slip.Add(slip.FONT_2() + "  " +  cada.Titulo, 44);
                slip.Add(slip.FONT_2() + "  " +  cada.SubTitulo, 44);
                slip.Add(slip.FONT_2() + "RESULTADO:" + cada.Resultado, 44);
                slip.Add(slip.FONT_2() + "------------------------------------------------");
            }
            slip.AddLF(3);
            await GPrinter.Criar("").Imprimir(slip, true, false);
        }

        void ExecutarTela(List<RifaResultadoInfo> rr)
        {
            try
            {
                // Hiding the header also makes the list visible, so a later Back press returns to
                // the form.
                ShowHeader(false);
                var adp = new ConsultaResultadosRifaAdp(this, rr);
                lv.Adapter = adp;
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(ex);
            }
        }

        /// <summary>
        /// When results are showing, Back restores the header; the activity closes only when the
        /// header is already visible.
        /// </summary>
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
            // The list's visibility is always the opposite of the header's.
            lv.Visibility = llheader.Visibility.ViewStateVisibleGoneGoneVisible(); ;
        }
    }

    public class ConsultaResultadosRifaAdp : BaseAdapter<RifaResultadoInfo>
    {
        /// <summary>
        /// Caches a row's text views so that a reused row skips the FindViewById lookups.
        /// </summary>
        private class GViewHolder : Java.Lang.Object
        {
            public RifaResultadoInfo item;
            public TextView tvtitulo;
            public TextView tvsubtitulo;
            public TextView tvetc;
            public TextView tvresultado;
        }

        ConsultaResultadosRifaAct Act;
        List<RifaResultadoInfo> itens;

        public ConsultaResultadosRifaAdp(ConsultaResultadosRifaAct act, List<RifaResultadoInfo> itens)
        {
            this.Act = act;
            this.itens = itens;
        }

        public override int Count { get { return itens.Count(); } }
        public override RifaResultadoInfo this[int position] { get { return itens[position]; } }
        public override long GetItemId(int position)
        {
            // The row id is simply its position in the list.
            return position;
        }
        public override Android.Views.View GetView(int position, Android.Views.View cview, Android.Views.ViewGroup parent)
        {
            try
            {
                // A null cview means a new row must be inflated; otherwise the holder stored in
                // its Tag by an earlier call is reused and only the texts are rebound.
                var primeira = (cview == null);
                var item = this[position];
                GViewHolder holder;
                if (primeira)
                {
                    holder = new GViewHolder();
                    cview = Act.LayoutInflater.Inflate(Resource.Layout.consresrifalist_item, null);
                    holder.tvtitulo = cview.FindViewById<TextView>(Resource.Id.tvtitulo);
                    holder.tvsubtitulo = cview.FindViewById<TextView>(Resource.Id.tvsubtitulo);
                    holder.tvetc = cview.FindViewById<TextView>(Resource.Id.tvetc);
                    holder.tvresultado = cview.FindViewById<TextView>(Resource.Id.tvresultado);
                }
                else
                {
                    holder = (GViewHolder)cview.Tag;
                }
                holder.item = item;
                cview.Tag = holder;

                holder.tvtitulo.Text = item.Titulo;
                holder.tvsubtitulo.Text = item.SubTitulo;
                holder.tvetc.Text = "Sorteio:" + item.DataSorteio.ToString("dd/MM/yyyy HH:mm") + "   Id:" + item.RifaId.ToString();
                holder.tvresultado.Text = item.Resultado;
            }
            catch (Exception ex)
            {
                // A binding error is toasted and the view is still returned, which is null if the
                // failure happened before inflation.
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
