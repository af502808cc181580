/*
 * Lets the user pick one modality and one or more tournaments, then lists the upcoming events of
 * those tournaments with their odds, either on screen or on a printed slip. Both buttons run
 * Executar, which checks the pickers, gathers the events through GetEvts and sets the GrupoOdd and
 * GrupoOddOdds fields from the first event's modality. Both output paths read those fields, so
 * they must be set before either path runs. The screen path swaps the filter header for a list fed
 * by ConsultaCotacoesRalroZaAdp, and the back key swaps them back before it leaves the activity.
 * Both outputs place odds in the same three columns, keyed by each group's SequenciaColuna.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using Android.Util;
using System.Threading.Tasks;
using BelroVan.Pcl.Dto;
using Android.Content.PM;

namespace com.obvovio.droid.agent
{
    [Activity(Label = "Consultar Cotações", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = Android.Content.PM.ConfigChanges.Orientation)]
    public class ConsultaCotacoesRalroZaAct : GActivity
    {
        /// <summary>
        /// Filter area holding the pickers and buttons. Its visibility decides whether back leaves
        /// the activity or returns from the result list.
        /// </summary>
        LinearLayout llheader;
        ModalidadeEventoPicker modapk;
        TorneioEventoPicker tornpk;
        ListView lv;
        /// <summary>
        /// Set by Executar to the group with sequence 1 and PM coverage for the modality of the
        /// first listed event.
        /// </summary>
        GrupoOdd GrupoOdd;
        /// <summary>
        /// Odd definitions returned by GrupoOdd.GetOdds. Each entry with the event's modality, PM
        /// coverage and sequence 1 fills one column, chosen by its SequenciaColuna.
        /// </summary>
        List<GrupoOdd> GrupoOddOdds;

        protected override void OnCreate(Bundle bundle)
        {
            // Location text appended to the error dialog. It becomes "a01" before any step that
            // can fail, so a setup failure reports "a01".
            string m = "a";
            try
            {
                m = "a01";
                base.OnCreate(bundle);
                SetContentView(Resource.Layout.ConsultaCotacoesRalroZaAct);
                base.xabivback.Visibility = ViewStates.Visible;
                SetTitulo("Cotações");

                llheader = FindViewById<LinearLayout>(Resource.Id.llheader);
                Button b = FindViewById<Button>(Resource.Id.btnmoda);
                Button b2 = FindViewById<Button>(Resource.Id.btntorn);
                Button b3 = FindViewById<Button>(Resource.Id.btnsearch);
                Button b4 = FindViewById<Button>(Resource.Id.btnprint);
                this.lv = FindViewById<ListView>(Resource.Id.lvitens);

                modapk = ModalidadeEventoPicker.CreateModalidadeEventoPickerSingle(this, b, false, Contexto.Ctx.ModalidadesEvento, null, "Selecionar Modalidade");
                tornpk = TorneioEventoPicker.CreateTorneioEventoPickerMultiple(this, b2, modapk, 1, 20, "Selecionar Torneios");
                b2.Enabled = true;
                // Search fills the on-screen list and print sends the same data to the printer.
                // Both await Executar, whose own catch turns failures into a toast.
                b3.Click += async delegate
                {
                    await Executar(true);
                };
                b4.Click += async delegate
                {
                    await Executar(false);
                };
                m = "a99";
            }
            catch (Exception ee)
            {
                GDialog.ShowErrorx(this, ee, " Loc:" + m, "", false);
            }
        }

        private async Task Executar(bool tela)
        {
            try
            {
                modapk.ValidarSelecao();
                tornpk.ValidarSelecao();
                List<EventoWorkForce> ls = GetEvts();
                // An empty result stops here, before ls[0] is read for the modality lookup.
                if (ls.Count == 0)
                {
                    throw new Exception("Nenhum Evento Localizado");
                }
                // Only ls[0].MI chooses the group. Later rendering filters GrupoOddOdds by each
                // event's own MI, so an event of another modality shows blank columns unless that
                // list holds entries for its modality.
                this.GrupoOdd = Contexto.Ctx.AuthResp.GruposOdd.FirstOrDefault(x => x.ModalidadeId == ls[0].MI && x.SequenciaGrupo==1 && x.Cobertura==Mercado.ENCobertura.PM);
                if (this.GrupoOdd == null)
                {
                    throw new Exception("Falta Parametrizar Grupo de odd 1");
                }

                this.GrupoOddOdds = GrupoOdd.GetOdds(Contexto.Ctx.AuthResp.GruposOdd);
                if (this.GrupoOddOdds.Count == 0)
                {
                    throw new Exception("Falta Parametrizar Grupo de odd 1-Sem Itens");
                }

                if (tela)
                {
                    ExecutarTela(ls);
                }
                else
                {
                    await ExecutarImpressora(ls);
                }
                
            }
            catch (Exception ee)
            {
                // The messages thrown above end here as a short toast, and a throw stops the
                // method before anything is drawn or printed.
                GToast.Show(ee.Message, true, ToastLength.Short);
            }
        }


        /// <summary>
        /// Collects, for every selected tournament, the events that have at least one PM odd and
        /// start after now, then sorts them by Ordem, IniL and No. Tournament is not a sort key, so
        /// one tournament's events sit together only when that ordering happens to keep them
        /// together.
        /// </summary>
        private List<EventoWorkForce> GetEvts()
        {
            List<EventoWorkForce> l = new List<EventoWorkForce>();
            foreach(TorneioEvento te in tornpk.Selecionados)
            {
                // Events with a null or empty OsPM are dropped, so every returned event has odds
                // to show. IniL must be strictly later than DateTime.Now.
                l.AddRange(Contexto.Ctx.Eventos.Where(x => x.TI == te.TI && x.OsPM!=null && x.OsPM.Count>0 && x.IniL > DateTime.Now).ToList());
            }
            return l.OrderBy(x => x.Ordem).ThenBy(x => x.IniL).ThenBy(x => x.No).ToList();
        }
        /// <summary>
        /// Builds one slip with a title block, then for each event a date/name line and a line of
        /// three odd values. A tournament header and the column titles are written whenever TI
        /// differs from the previous event's TI. With events ordered by tournament 5, 7, 5, the
        /// slip gets three headers, not two. A failing event is reported by toast and skipped, and
        /// the slip is printed after the loop ends.
        /// </summary>
        private async Task ExecutarImpressora(List<EventoWorkForce> ls)
        {
            GSlip s = GSlip.Criar("");
            s.Add(s.FONT_2() + "================================================");
            s.Add(s.FONT_3() + "        COTACOES  ");
            s.Add(s.FONT_2() + "================================================");
            
            // Zero stands for "no tournament yet", so the first event gets a header unless its TI
            // is 0.
            int idtorneio = 0;
            foreach (EventoWorkForce e in ls)
            {
                try
                {
                    if (e.TI != idtorneio)
                    {
                        idtorneio = e.TI;
                        s.Add(s.FONT_2() + s.NEGRITOON() + e.TorneioNome.Capitalize().CenterString(46));
                        // One slot per column, and a slot with no definition stays empty. A
                        // SequenciaColuna outside 1 to 3 throws, and the catch below skips that
                        // event.
                        List<string> ltit = new List<string>() { "", "", "" };
                        foreach (GrupoOdd g in this.GrupoOddOdds.Where(x => x.ModalidadeId == e.MI && x.Cobertura == Mercado.ENCobertura.PM && x.SequenciaGrupo == 1))
                        {
                            ltit[g.SequenciaColuna - 1] = g.NomeColuna;
                        }

                        // Titles and values both start with the same ten-space indent, so the two
                        // rows line up column by column.
                        string ltitpr = "          ";
                        foreach (string v in ltit)
                        {
                            ltitpr += v.Right(12, " ");
                        }
                        s.Add(s.FONT_2() + ltitpr);
                       
                        s.Add(s.FONT_2() + "------------------------------------------------");
                    }
                    string evtr = e.Ini.ToString("dd/MM HH:mm") + " " + e.No.Capitalize();
                    s.Add(s.FONT_2() + evtr.Right(48, " "));
                    List<string> l = new List<string>() { "", "", "" };

                    foreach (GrupoOdd g in this.GrupoOddOdds.Where(x => x.ModalidadeId== e.MI && x.Cobertura == Mercado.ENCobertura.PM && x.SequenciaGrupo == 1))
                    {
                        // An odd fills a column only when its MI, Od and Fa equal the group's
                        // MercadoId, Odd and Faixa; otherwise the slot stays blank. A Co of 2.5 is
                        // written as 2.50 by "n2", using the current culture's separator.
                        EventoOddRootWorkForce od = e.OsPM.FirstOrDefault(x => x.MI == g.MercadoId && x.Od == g.Odd && x.Fa == g.Faixa);
                        if (od != null)
                        {
                            l[g.SequenciaColuna - 1] = od.Co.ToString("n2");
                        }
                    }
                    string evtr2 = "          ";
                    foreach (string v in l)
                    {
                        evtr2 += v.Right(12, " ");
                    }
                    s.Add(s.FONT_2() + evtr2);
                }
                catch (Exception ee)
                {
                    GToast.Show(ee.Message, true, ToastLength.Short);
                }
            }

            s.Add(s.FONT_2() + "================================================");
            s.AddLF(3);

            await GPrinter.Criar("").Imprimir(s, true, false, -1, -1);
        }




        /// <summary>
        /// Shows the result list in place of the filter header. The adapter reads the event list
        /// and the two odd fields that Executar has just set.
        /// </summary>
        private void ExecutarTela(List<EventoWorkForce> ls)
        {
            try
            {
                ShowHeader(false);
                ConsultaCotacoesRalroZaAdp adp = new ConsultaCotacoesRalroZaAdp(this, ls, this.GrupoOdd, this.GrupoOddOdds);
                lv.Adapter = adp;
            }
            catch (Exception ee)
            {
                GDialog.ShowErrorx(ee, "", "", false);
            }
        }

        /// <summary>
        /// While the result list is showing, back restores the filters instead of closing. Only
        /// with the header visible does back leave the activity.
        /// </summary>
        public override void OnBackPressed()
        {
            if (llheader.Visibility == ViewStates.Visible)
            {
                base.OnBackPressed();
                return;
            }
            ShowHeader(true);
        }

        private void ShowHeader(bool show)
        {
            llheader.Visibility = Utils.ViewStateTrueVisibleFalseGone(show);
            // The list's visibility is derived from the header's new state, so the two always
            // change together.
            lv.Visibility = Utils.ViewStateVisibleGoneGoneVisible(llheader.Visibility);
        }
       
    }

    /// <summary>
    /// Feeds the on-screen result list. Each row shows the date with the first name part and the
    /// time with the second, both taken from Utils.GetCasaFora(e.No), followed by the odds in three
    /// columns. The first row of each tournament run also shows the tournament name and the column
    /// titles.
    /// </summary>
    public class ConsultaCotacoesRalroZaAdp : BaseAdapter<EventoWorkForce>
    {
        ConsultaCotacoesRalroZaAct Act;
        List<EventoWorkForce> itens;
        GrupoOdd GrupoOdd;
        List<GrupoOdd> GrupoOddOdds;

        public ConsultaCotacoesRalroZaAdp(ConsultaCotacoesRalroZaAct act, List<EventoWorkForce> itens, GrupoOdd grupoOdd, List<GrupoOdd> grupoOddOdds)
        {
            this.Act = act;
            this.itens = itens;
            this.GrupoOdd = grupoOdd;
            this.GrupoOddOdds = grupoOddOdds;
        }

        public override int Count
        {
            get { return itens.Count(); }
        }

        public override EventoWorkForce this[int position]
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
                bool novo = cview ==null;
                EventoWorkForce e = this[position];
                GViewHolder holder;

                holder = new GViewHolder();
                // Every call inflates a fresh row, so the passed cview is replaced rather than
                // refilled.
                cview = Act.LayoutInflater.Inflate(Resource.Layout.ConsultaCotacoesRalroZaItem, null);


                holder.tvliga = cview.FindViewById<TextView>(Resource.Id.tvliga);
                holder.tvheader1 = cview.FindViewById<TextView>(Resource.Id.tvheader1);
                holder.tvevento = cview.FindViewById<TextView>(Resource.Id.tvevento);
                holder.tvevento2 = cview.FindViewById<TextView>(Resource.Id.tvevento2);
                holder.tvcotacao = cview.FindViewById<TextView>(Resource.Id.tvecotacao);

                holder.tvliga.Visibility = ViewStates.Invisible;
                holder.tvheader1.Visibility = ViewStates.Invisible;

                holder.item = e;

                // At position 0 the first test short-circuits, so itens[-1] is never read. This is
                // the same change-of-tournament rule the slip uses.
                if (position==0 || itens[position-1].TI != e.TI)
                {
                    holder.tvliga.Text = e.TorneioNome.Capitalize();
                    holder.tvliga.Visibility = ViewStates.Visible;
                    holder.tvheader1.Visibility = ViewStates.Visible;
                    List<string> ltit = new List<string>() { "", "", "" };
                    foreach (GrupoOdd g in this.GrupoOddOdds.Where(x => x.ModalidadeId == e.MI && x.Cobertura == Mercado.ENCobertura.PM && x.SequenciaGrupo == 1))
                    {
                        ltit[g.SequenciaColuna - 1] = g.NomeColuna;
                    }


                    string ltitpr = "          ";
                    foreach (string v in ltit)
                    {
                        ltitpr += v.Right(12, " ");
                    }

                    holder.tvheader1.Text = ltitpr;
                }
                else
                {
                    holder.tvliga.Visibility = ViewStates.Gone;
                    holder.tvheader1.Visibility = ViewStates.Gone;
                }

 
                // GetCasaFora's result is indexed at 0 and 1, so a name it splits into fewer than
                // two parts throws and ends in the toast below.
                holder.tvevento.Text = e.Ini.ToString("dd/MM") + " "+Utils.GetCasaFora(e.No)[0].Capitalize();
                holder.tvevento2.Text = e.Ini.ToString("HH:mm") + " "+Utils.GetCasaFora(e.No)[1].Capitalize();

                List<string> l = new List<string>() { "", "", "" };

                foreach (GrupoOdd g in this.GrupoOddOdds.Where(x => x.ModalidadeId == e.MI && x.Cobertura == Mercado.ENCobertura.PM && x.SequenciaGrupo == 1))
                {
                    EventoOddRootWorkForce od = e.OsPM.FirstOrDefault(x => x.MI == g.MercadoId && x.Od == g.Odd && x.Fa == g.Faixa);
                    if (od != null)
                    {
                        l[g.SequenciaColuna - 1] = od.Co.ToString("n2");
                    }
                }
                string evtr = "          ";
                foreach (string v in l)
                {
                    evtr += v.Right(12, " ");
                }
                holder.tvcotacao.Text = evtr;

                cview.Tag = holder;
            }
            catch (Exception ee)
            {
                // After an error the row is returned as far as it had been filled.
                GToast.Show(ee.Message, true, ToastLength.Short);
            }
            return cview;
        }


        private GViewHolder GetViewHolder(View v)
        {
            return v.Tag as GViewHolder;
        }

        class GViewHolder : Java.Lang.Object
        {
            public EventoWorkForce item;
            public TextView tvheader1;
            public TextView tvliga;
            public TextView tvevento;
            public TextView tvevento2;
            
            public TextView tvcotacao;
        }
    }
}
