/*
 * Lets the user pick a date period and a set of extraction types, fetches the matching extraction
 * results from the server, and either lists them on screen or prints them on a slip. OnCreate
 * wires the two pickers and two buttons that both call Executar, which builds the query, posts it
 * and passes any non-empty result to ExecutarTela or ExecutarImpressora. Both outputs sort by Tipo
 * then Data and write a type heading only where Tipo changes. The header panel and the list are
 * shown one at a time, and Back returns from the list to the header before leaving the activity.
 */
using Android.App;
using Android.Content.PM;
using Android.OS;
using Android.Widget;
using BelroVan.Pcl.Dto;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using static Android.Content.PM.PackageManager;

namespace com.obvovio.droid.agent
{
    [Activity(Label = "Consultar Resultados", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = Android.Content.PM.ConfigChanges.KeyboardHidden)]
    public class ConsultaResultadosExtracaoAct : GActivity
    {
        private LinearLayout llheader;
        private PeriodoPicker perpk;
        private TipoExtracaoPickerx textpk;
        private ListView lv;
        protected override void OnCreate(Bundle bundle)
        {
            // loc records the last step reached, so the toast and dialog in the catch tell where
            // OnCreate failed, e.g. "a03" if a view lookup threw.
            string loc = "a";
            try
            {
                loc = "a01";
                base.OnCreate(bundle);
                SetContentView(Resource.Layout.consultaresultados_ext_layout);
                xabivback.Visibility = Android.Views.ViewStates.Visible;
                SetTitulo("Resultados");
                loc = "a03";
                llheader = FindViewById<LinearLayout>(Resource.Id.llheader);
                Button btperiodo = FindViewById<Button>(Resource.Id.btperiodo);
                Button btextracao = FindViewById<Button>(Resource.Id.btextracao);
                Button btcons = FindViewById<Button>(Resource.Id.btcons);
                Button btimp = FindViewById<Button>(Resource.Id.btimp);
                lv = FindViewById<ListView>(Resource.Id.lv);

                loc = "a04";

                // Every date here comes from DateTime.Now.Date, so all of them fall at local
                // midnight; the picker draws itself on btperiodo and later supplies the Data range
                // filter.
                perpk = new PeriodoPicker(this, btperiodo, DateTime.Now.Date.AddDays(-1), DateTime.Now.Date, DateTime.Now.Date.AddDays(-7), DateTime.Now.Date, 10);
                // textpk draws itself on btextracao; its selection later becomes the Tipo IN
                // filter of the query.
                textpk = TipoExtracaoPickerx.CreateTipoExtracaoPickerMultiple(this, btextracao, false
                    , 1, -1, true, true, false, true, true, true, true, true, true, true, true, false, true);

                // Both buttons share Executar: true fills the list, false prints. Executar catches
                // its own exceptions, so nothing escapes these async event handlers.
                btcons.Click += async (s, e) => await Executar(true);
                btimp.Click += async (s, e) => await Executar(false);

                loc = "a99";
            }
            catch (Exception ex)
            {
                // The error is reported twice, as a short toast and as a dialog, and both carry
                // loc.
                GToast.Show("Erro Create na:" + ex.Message + " Loc:" + loc, false, ToastLength.Short);
                GDialog.ShowErrorx(this, ex, "Erro Create Cons Res  Loc:" + loc, "", false);
            }
        }
        /// <summary>
        /// Runs the query for both buttons; tela chooses the screen list over the printer, and loc
        /// ("1", "2", "3") tells which stage failed in the error dialog.
        /// </summary>
        private async Task Executar(bool tela)
        {
            string loc = "1";
            try
            {
                // Runs before any request is built; if it throws, the catch shows the error with
                // loc "1" and nothing is sent.
                textpk.ValidarSelecao();

                // The query starts with a Data range from the period picker, and each AddWhere
                // below joins a further condition with "And".
                QueryReq req = Utils.CriarQueryReq(perpk.GetBetween("Data"), "", "");
                req.AddWhere(textpk.GetIn(false, "Tipo", false), "And");
                // Also limits the results to the PracaExtracaoId values held by Contexto.Ctx.
                req.AddWhere(Contexto.Ctx.PracaExtracaoIdIn("PracaExtracaoId"), "And");
                loc = "2";
                // The progress dialog is shown only once the query is built; after that it is
                // hidden either below or in the catch.
                ShowProgressDialog("", true);
                List<BelroVan.Pcl.Dto.ExtracaoResultadoInfo> rr = (await Contexto.Ctx.RestClient.Post<QueryReq, QueryResp<List<BelroVan.Pcl.Dto.ExtracaoResultadoInfo>>>("api/v1/root/extracao/resultado/info/list2", req)).Result;
                // An empty list becomes an exception, so the user sees "Nenhuma Extracao
                // Localizado" in the error dialog under loc "2".
                if (rr.Count == 0)
                    throw new Exception("Nenhuma Extracao Localizado");
                HideProgressDialog();
                loc = "3";
                if (tela)
                    ExecutarTela(rr);
                else
                    await ExecutarImpressora(rr);
            }
            catch (Exception ex)
            {
                HideProgressDialog();
                GDialog.ShowErrorx(this, ex, "Erro Carregando " + loc, "", false);
               
            }
        }

        /// <summary>
        /// Builds a slip for the printer held in Contexto.Ctx. sl.Layout picks the width: Largo
        /// uses 48-character separator lines, Estreito uses 32.
        /// </summary>
        private async Task ExecutarImpressora(List<ExtracaoResultadoInfo> rr)
        {
            GSlip sl = GSlip.Criar(Contexto.Ctx.Impressora);


            // tipoant holds the type name of the last heading written; it starts empty, so the
            // first record always gets a heading.
            string tipoant = "";

            // Sorting by Tipo puts each type into one block, so its heading is written once, with
            // that type's results in Data order below it.
            foreach (BelroVan.Pcl.Dto.ExtracaoResultadoInfo x in rr.OrderBy(x=>x.Tipo).ThenBy(x=>x.Data).ToList())
            {
                if (tipoant != x.Tipo.ToString())
                {
                    // If Layout matches neither case, tipoant is not updated, no heading is
                    // written, and the check repeats on the next record.
                    switch (sl.Layout)
                    {
                        case GSlip.ENLayout.Largo:
                            tipoant = x.Tipo.ToString();
                            sl.Add(sl.FONT_2() + sl.NEGRITOON() + ((String)tipoant.Capitalize() ).Center(46));
                            sl.Add(sl.FONT_2() + "================================================");
                            // FONT_3 is used here with centring to 23 columns, half the 46 used
                            // for the line above.
                            sl.Add(sl.FONT_3() + ((String)Extracao.GetTipoExtenso(x.Tipo)).Center(23));
                            sl.Add(sl.FONT_2() + "================================================");
                            break;
                        case GSlip.ENLayout.Estreito:
                            tipoant = x.Tipo.ToString();
                            sl.Add(sl.FONT_2() + sl.NEGRITOON() + ((String)tipoant.Capitalize()).Center(32));
                            sl.Add(sl.FONT_2() + "================================");
                            sl.Add(sl.FONT_2() + ((String)Extracao.GetTipoExtenso(x.Tipo)).Center(32));
                            sl.Add(sl.FONT_2() + "================================");
                            break;
                    }
                }

                // Only records of the twelve LT types listed get a result line; records of any
                // other type add only their type heading.
                if (x.Tipo == BelroVan.Pcl.Dto.Extracao.ENTipo.LT24 
                    || x.Tipo == BelroVan.Pcl.Dto.Extracao.ENTipo.LT_FEDERAL
                    || x.Tipo == BelroVan.Pcl.Dto.Extracao.ENTipo.LT_LOTECE
                    || x.Tipo == BelroVan.Pcl.Dto.Extracao.ENTipo.LT_LOTEP
                    || x.Tipo == BelroVan.Pcl.Dto.Extracao.ENTipo.LT_LOTERJ
                    || x.Tipo == BelroVan.Pcl.Dto.Extracao.ENTipo.LT_LOTESC
                    || x.Tipo == BelroVan.Pcl.Dto.Extracao.ENTipo.LT_LOTIMANIA
                    || x.Tipo == BelroVan.Pcl.Dto.Extracao.ENTipo.LT_MINASNOITE
                    || x.Tipo == BelroVan.Pcl.Dto.Extracao.ENTipo.LT_NACIONAL
                    || x.Tipo == BelroVan.Pcl.Dto.Extracao.ENTipo.LT_NORDESTE
                    || x.Tipo == BelroVan.Pcl.Dto.Extracao.ENTipo.LT_TIMEMANIA
                    || x.Tipo == BelroVan.Pcl.Dto.Extracao.ENTipo.LT_TRIPLAL)
                {
                    switch (sl.Layout)
                    {
                        case GSlip.ENLayout.Largo:
                            // Hyphens in the result become spaces, so "1234-5678" prints as "05/03
                            // 20:00 1234 5678"; the extra argument to Add is 44 here and 32 for
                            // Estreito.
                            sl.Add(sl.FONT_2() + x.Data.ToString("dd/MM HH:mm") + " " + sl.FONT_2() + x.Resultado.Replace("-", " "), 44);
                            sl.Add(sl.FONT_2() + "================================================");
                            break;
                        case GSlip.ENLayout.Estreito:
                            sl.Add(sl.FONT_2() + x.Data.ToString("dd/MM HH:mm") + " " + sl.FONT_2() + x.Resultado.Replace("-", " "), 32);
                            sl.Add(sl.FONT_2() + "================================");
                            break;
                    }
                }

                
            }

            // Three blank lines are appended before the whole slip is sent to the printer in one
            // call.
            sl.AddLF(3);

            await GPrinter.Criar().Imprimir(sl, true, false, -1, -1);

        }

        /// <summary>
        /// Swaps the header for the list and binds it to an adapter over the same Tipo/Data order
        /// that printing uses; the adapter's headings depend on that order.
        /// </summary>
        private void ExecutarTela(List<ExtracaoResultadoInfo> rr)
        {
            try
            {
                ShowHeader(false);
                var cons = new ConsultaResultadosExtracaoAdp(this, rr.OrderBy(x => x.Tipo).ThenBy(x => x.Data).ToList());
                lv.Adapter = cons;
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(ex, "", "", false);
            }
        }


        /// <summary>
        /// Back leaves the activity only while the header panel is visible; from the list it first
        /// brings the header back.
        /// </summary>
        public override void OnBackPressed()
        {
            if (llheader.Visibility == Android.Views.ViewStates.Visible)
                base.OnBackPressed();
            else
                ShowHeader(true);
        }
        /// <summary>
        /// Keeps llheader and lv mutually exclusive: whenever one is visible, the other is Gone.
        /// </summary>
        private void ShowHeader(bool show)
        {
            llheader.Visibility = show ? Android.Views.ViewStates.Visible: Android.Views.ViewStates.Gone;
            lv.Visibility = llheader.Visibility == Android.Views.ViewStates.Visible ? Android.Views.ViewStates.Gone : Android.Views.ViewStates.Visible;

        }


    }

    /// <summary>
    /// Serves the sorted results to the ListView, one row per result, with a type heading on the
    /// first row of each Tipo block.
    /// </summary>
    public class ConsultaResultadosExtracaoAdp : BaseAdapter<ExtracaoResultadoInfo>
    {
        ConsultaResultadosExtracaoAct Act;
        List<ExtracaoResultadoInfo> itens;
        public ConsultaResultadosExtracaoAdp(ConsultaResultadosExtracaoAct act, List<ExtracaoResultadoInfo> itens)
        {
            this.Act = act;
            this.itens = itens;
        }

        public override int Count
        {
            get
            {
                return itens.Count();
            }
        }

        public override ExtracaoResultadoInfo this[int position]
        {
            get
            {
                return itens[position];
            }
        }

        public override long GetItemId(int position)
        {
            // The row position doubles as the item id.
            return position;
        }

        public override Android.Views.View GetView(int position, Android.Views.View convertView, Android.Views.ViewGroup parent)
        {
            try
            {
                ExtracaoResultadoInfo item = this[position];
                GViewHolder holder;
                // A new row inflates the item layout and creates a holder, which is stored in Tag
                // below; a recycled row takes back the holder it already carries in Tag.
                if (convertView == null) // no view to re-use, create new
                {
                    holder = new GViewHolder();
                    convertView = Act.LayoutInflater.Inflate(Resource.Layout.consultaresultados_ext_item, null);
                    holder.tvtipo = convertView.FindViewById<TextView>(Resource.Id.tvtipo);
                    holder.tvextracao = convertView.FindViewById<TextView>(Resource.Id.tvextracao);
                }
                else
                    holder = (GViewHolder)convertView.Tag;
                holder.item = item;
                convertView.Tag = holder;

                // The heading shows on row 0 or wherever Tipo differs from the previous row, which
                // works only because the list is sorted by Tipo. Visibility is set on every call
                // because a recycled row may still show an old heading.
                holder.tvtipo.Visibility = position == 0 || item.Tipo != itens[position - 1].Tipo? Android.Views.ViewStates.Visible:Android.Views.ViewStates.Gone;
                if (holder.tvtipo.Visibility == Android.Views.ViewStates.Visible)
                    holder.tvtipo.Text = "*** " + item.Tipo.ToString().Capitalize();
                
                string res = "";
                // The result is split on "-" and numbered one per line, so "1234-5678" becomes "1
                // - 1234", then "2 - 5678", each followed by a newline.
                string[] resr = item.Resultado.Split("-".ToCharArray());
                int ix = 0;
                foreach(var x in resr)
                {
                    ix++;
                    res += ix.ToString() + " - " + x;
                    res += Environment.NewLine;
                }

                try
                {
                    holder.tvextracao.Text = item.Data.ToString("dd/MM HH:mm") + Environment.NewLine + res;
                }
                catch(Exception ex)
                {
                    // If building the text fails, the row shows the ExtracaoId and the error
                    // message instead.
                    holder.tvextracao.Text = item.ExtracaoId.ToString() + " " + ex.Message;
                }



            }
            catch (Exception ex)
            {
                // A failure anywhere in the row shows a toast and still returns convertView, which
                // is null if the error came before inflation.
                GToast.Show("Erro Load " + ex.Message, true, ToastLength.Short);
            }
            return convertView;

        }

        /// <summary>
        /// Derives from Java.Lang.Object so that it can be stored in a View's Tag.
        /// </summary>
        private class GViewHolder : Java.Lang.Object
        {
            public BelroVan.Pcl.Dto.ExtracaoResultadoInfo item;
            public TextView tvtipo;
            public TextView tvextracao;
        }
        private GViewHolder GetViewHolder(Android.Views.View v)
        {
            return v.Tag as GViewHolder;
        }

    }
}
