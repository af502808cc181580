/*
 * Adapters for the sports bet screen: the events list, the tournament spinner, the odd group chips
 * and the slip's odds in the value dialog. EmitirRalroZaEventosAdp holds the selection state:
 * sport, coverage, odd group, tournament and filter. The other adapters read it through
 * Act.EventosAdp. SetModalidade resets that state, refreshes the group adapters and then the
 * events. Every refresh rereads Contexto.Ctx (Eventos, ModalidadesEvento, AuthResp.GruposOdd)
 * instead of keeping copies. The slip adapter reads the bet from the static
 * EmitirRalroZaAct.Currentx.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Graphics;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.Mercado;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// Events of the chosen sport and coverage, one row each with the odds of the chosen odd group
    /// in columns and a "+" cell that opens the event's other markets. A tournament header shows
    /// where the tournament changes, so the list is kept sorted by tournament order.
    /// </summary>
    public class EmitirRalroZaEventosAdp : BaseAdapter<EventoWorkForce>
    {
        EmitirRalroZaAct Act;
        public List<EventoWorkForce> Itens = new List<EventoWorkForce>();
        public int ModalidadeId;
        /// <summary>
        /// With AV, events stay listed after their start; any other coverage drops events already
        /// started.
        /// </summary>
        public ENCobertura Cobertura = ENCobertura.PM;
        public GrupoOdd GrupoOdd;
        /// <summary>
        /// The columns of the chosen group, from GrupoOdd.GetOdds; empty while no group is chosen.
        /// </summary>
        public List<GrupoOdd> GrupoOddOdds = new List<GrupoOdd>();
        /// <summary>
        /// Null or TI 0 both mean all tournaments.
        /// </summary>
        public TorneioEvento GrupoEvento;
        /// <summary>
        /// "TO" marks that no filter chip is chosen.
        /// </summary>
        public string TagFiltro = "TO";
        public string FiltroPesquisaEvento = "";
        /// <summary>
        /// Null shows every event that passes the other conditions.
        /// </summary>
        Func<EventoWorkForce, bool> Filtro;

        public EmitirRalroZaEventosAdp(EmitirRalroZaAct act)
        {
            Act = act;
        }

        public override int Count
        {
            get { return Itens.Count; }
        }

        public override EventoWorkForce this[int position]
        {
            get { return Itens[position]; }
        }

        public override long GetItemId(int position)
        {
            return position;
        }

        /// <summary>
        /// Shows a sport in a coverage from the start: all its tournaments, no filter, and its odd
        /// group 1.
        /// </summary>
        public void SetModalidade(int modalidadeid, ENCobertura cobertura)
        {
            ModalidadeId = modalidadeid;
            Cobertura = cobertura;
            GrupoEvento = null;
            Filtro = null;
            TagFiltro = "TO";
            FiltroPesquisaEvento = "";
            // Picks the group with SequenciaGrupo 1 for this sport and coverage. FirstOrDefault
            // gives null when there is none, which leaves GrupoOddOdds empty and the odd cells
            // blank.
            SetGrupoOdd(GruposOdd().FirstOrDefault(x => x.ModalidadeId == modalidadeid && x.Cobertura == cobertura && x.SequenciaGrupo == 1));
            Act.GruposOddAdp.RefreshItens();
            Act.GruposEventoAdp.RefreshItens(true);
            RefreshItensz();
        }

        public static List<GrupoOdd> GruposOdd()
        {
            // A null list from AuthResp becomes an empty one, so callers can filter it without
            // null checks.
            return Contexto.Ctx.AuthResp.GruposOdd ?? new List<GrupoOdd>();
        }

        public void SetGrupoOdd(GrupoOdd grupo)
        {
            GrupoOdd = grupo;
            // Only the odd columns change, so the rows are redrawn without rereading the events.
            GrupoOddOdds = grupo == null ? new List<GrupoOdd>() : grupo.GetOdds(GruposOdd());
            NotifyDataSetChanged();
        }

        /// <summary>
        /// A tournament of the spinner; TI 0 stands for all.
        /// </summary>
        public void SetGrupoEvento(TorneioEvento grupo)
        {
            GrupoEvento = grupo;
            RefreshItensz();
        }

        /// <summary>
        /// Filters the events by filtro (null for none) under tag, the filter chip shown as
        /// chosen. With alternar, choosing the chosen filter again takes it off.
        /// </summary>
        public void SetFiltro(Func<EventoWorkForce, bool> filtro, string tag, string pesquisa, bool alternar)
        {
            // Tapping the chosen chip again with alternar clears the filter. For example, with
            // TagFiltro "X", calling SetFiltro(f, "X", p, true) leaves Filtro null and TagFiltro
            // "TO".
            if (alternar && TagFiltro == tag)
            {
                filtro = null;
                tag = "TO";
            }
            Filtro = filtro;
            TagFiltro = tag;
            FiltroPesquisaEvento = pesquisa;
            RefreshItensz();
            // Skipped while Act has no filters adapter. Otherwise the chips are redrawn so the
            // chosen tag is highlighted.
            if (Act.FiltrosAdp != null)
            {
                Act.FiltrosAdp.NotifyDataSetChanged();
            }
        }

        List<EventoOddRootWorkForce> OddsCobertura(EventoWorkForce e)
        {
            // AV reads OsAV; any other coverage reads OsPM.
            return Cobertura == ENCobertura.AV ? e.OsAV : e.OsPM;
        }

        /// <summary>
        /// Rereads the events from Contexto: the sport's events with odds in the coverage, not yet
        /// started unless live, in the chosen tournament and filter.
        /// </summary>
        public void RefreshItensz()
        {
            // The header in GetView appears at every TI change. A tournament's events therefore
            // sit under one header only when this ordering by Ordem, start time and name keeps
            // them next to each other.
            Itens = Contexto.Ctx.Eventos.Where(x => x.MI == ModalidadeId
                && OddsCobertura(x) != null && OddsCobertura(x).Count > 0
                && (Cobertura == ENCobertura.AV || x.IniL > DateTime.Now)
                && (GrupoEvento == null || GrupoEvento.TI == 0 || x.TI == GrupoEvento.TI)
                && (Filtro == null || Filtro(x)))
                .OrderBy(x => x.Ordem).ThenBy(x => x.IniL).ThenBy(x => x.No).ToList();
            NotifyDataSetChanged();
        }

        class ViewHolder : Java.Lang.Object
        {
            public EventoWorkForce disp;
            public TextView tvliga;
            public TextView tvheader;
            public TextView tvevento;
            public List<GTextViewOdd> odds;
            public GTextViewOdd tvmais;
        }

        public override View GetView(int position, View cview, ViewGroup parent)
        {
            EventoWorkForce e = this[position];
            if (cview == null)
            {
                cview = Act.LayoutInflater.Inflate(Resource.Layout.emitirralrozaeventositem, null);
                ViewHolder n = new ViewHolder();
                n.tvliga = cview.FindViewById<TextView>(Resource.Id.tvliga);
                n.tvheader = cview.FindViewById<TextView>(Resource.Id.tvheader1);
                n.tvevento = cview.FindViewById<TextView>(Resource.Id.tvevento);
                n.odds = new List<GTextViewOdd>();
                n.odds.Add(cview.FindViewById<GTextViewOdd>(Resource.Id.tvodd1));
                n.odds.Add(cview.FindViewById<GTextViewOdd>(Resource.Id.tvodd2));
                n.odds.Add(cview.FindViewById<GTextViewOdd>(Resource.Id.tvodd3));
                // Each cell gets its click handler once, here; it reads the event and odd it was
                // last given.
                for (int i = 0; i < n.odds.Count; i++)
                {
                    n.odds[i].SetarSequenciaOdd(i + 1);
                }
                n.tvmais = cview.FindViewById<GTextViewOdd>(Resource.Id.tvmais);
                View v = cview;
                // Reads the event from the holder at click time, along with the adapter's coverage
                // at that moment, so a recycled row opens its current event.
                n.tvmais.Click += (s, a) => Evento.ShowMais(((ViewHolder)v.Tag).disp.EI, Cobertura);
                cview.Tag = n;
            }
            ViewHolder vh = (ViewHolder)cview.Tag;
            vh.disp = e;

            // A header shows on the first row and wherever TI differs from the previous row. For
            // example, rows with TI 5, 5, 7 show headers at rows 0 and 2.
            bool cabecalho = position == 0 || Itens[position - 1].TI != e.TI;
            vh.tvliga.Visibility = Utils.ViewStateTrueVisibleFalseGone(cabecalho);
            vh.tvheader.Visibility = Utils.ViewStateTrueVisibleFalseGone(cabecalho);
            vh.tvliga.Text = e.TorneioNome;
            // Column names in SequenciaColuna order, matching the order of the odd cells.
            vh.tvheader.Text = string.Join("   ", GrupoOddOdds.OrderBy(x => x.SequenciaColuna).Select(x => x.NomeColuna));
            vh.tvevento.Text = e.IniL.ToString("dd/MM HH:mm") + " " + e.No;

            // One slot per column of the group; the cells past the group's columns stay hidden.
            List<EventoOddRootWorkForce> odds = GrupoOddOdds.Count == 0 ? new List<EventoOddRootWorkForce>() : Evento.GetOdds(e, GrupoOddOdds);
            // Computed once per row and passed to each cell.
            bool validalive = Evento.ValidAlive(e, Cobertura);
            for (int i = 0; i < vh.odds.Count; i++)
            {
                vh.odds[i].AtualizarOdd(e, i < odds.Count ? odds[i] : null, validalive);
            }
            // Set on each bind so the "+" cell refreshes for the event now shown.
            vh.tvmais.evtid = e.EI;
            vh.tvmais.RefreshMais();
            return cview;
        }
    }

    /// <summary>
    /// The tournaments of the events list's sport and coverage, for the group spinner, after a
    /// first "TODOS" entry (TI 0).
    /// </summary>
    public class EmitirRalroZaGruposEventoAdp : BaseAdapter<TorneioEvento>
    {
        EmitirRalroZaAct Act;
        public List<TorneioEvento> Itens = new List<TorneioEvento>();

        public EmitirRalroZaGruposEventoAdp(EmitirRalroZaAct act)
        {
            Act = act;
            RefreshItens(false);
        }

        public override int Count
        {
            get { return Itens.Count; }
        }

        public override TorneioEvento this[int position]
        {
            get { return Itens[position]; }
        }

        public override long GetItemId(int position)
        {
            return position;
        }

        /// <summary>
        /// Rebuilds the list from Contexto's sports; primeiro also puts the spinner back on
        /// "TODOS".
        /// </summary>
        public void RefreshItens(bool primeiro)
        {
            Itens = new List<TorneioEvento>();
            Itens.Add(new TorneioEvento() { TI = 0, No = "TODOS", CNo = "" });
            EmitirRalroZaEventosAdp eadp = Act.EventosAdp;
            ModalidadeEvento moda = eadp == null || Contexto.Ctx.ModalidadesEvento == null ? null : Contexto.Ctx.ModalidadesEvento.FirstOrDefault(x => x.MI == eadp.ModalidadeId);
            if (moda != null)
            {
                // AV reads CobAV; any other coverage reads CobPM.
                CoberturaEvento cob = eadp.Cobertura == ENCobertura.AV ? moda.CobAV : moda.CobPM;
                if (cob != null && cob.Torns != null)
                {
                    Itens.AddRange(cob.Torns);
                }
            }
            NotifyDataSetChanged();
            if (primeiro)
            {
                Act.spgruposevento.SetSelection(0);
            }
        }

        public override View GetView(int position, View cview, ViewGroup parent)
        {
            TorneioEvento t = this[position];
            if (cview == null)
            {
                cview = Act.LayoutInflater.Inflate(Resource.Layout.item_simplespinner, null);
            }
            // No holder is used; the text view is looked up on every bind.
            TextView tvnome = cview.FindViewById<TextView>(Resource.Id.item_simplespinner_tvnome);
            tvnome.Text = t.TI == 0 ? t.No : t.No + " - " + t.CNo;
            return cview;
        }
    }

    /// <summary>
    /// The odd groups of the events list's sport and coverage (column 1 of each); a tap shows
    /// that group's odds in the events' columns.
    /// </summary>
    public class EmitirRalroZaGruposOddAdp : BaseAdapter<GrupoOdd>
    {
        EmitirRalroZaAct Act;
        public List<GrupoOdd> Itens = new List<GrupoOdd>();

        public EmitirRalroZaGruposOddAdp(EmitirRalroZaAct act)
        {
            Act = act;
        }

        public override int Count
        {
            get { return Itens.Count; }
        }

        public override GrupoOdd this[int position]
        {
            get { return Itens[position]; }
        }

        public override long GetItemId(int position)
        {
            return position;
        }

        public void RefreshItens()
        {
            EmitirRalroZaEventosAdp eadp = Act.EventosAdp;
            // Keeping only column 1 yields one entry per group of this sport and coverage, ordered
            // by SequenciaGrupo.
            Itens = EmitirRalroZaEventosAdp.GruposOdd().Where(x => x.ModalidadeId == eadp.ModalidadeId && x.Cobertura == eadp.Cobertura && x.SequenciaColuna == 1)
                .OrderBy(x => x.SequenciaGrupo).ToList();
            NotifyDataSetChanged();
        }

        class ViewHolder : Java.Lang.Object
        {
            public GrupoOdd disp;
            public LinearLayout llroot;
            public TextView tv;
        }

        public override View GetView(int position, View cview, ViewGroup parent)
        {
            GrupoOdd g = this[position];
            if (cview == null)
            {
                cview = Act.LayoutInflater.Inflate(Resource.Layout.emitirralrozafiltrositem, null);
                ViewHolder n = new ViewHolder();
                n.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
                n.tv = cview.FindViewById<TextView>(Resource.Id.tv);
                cview.FindViewById<ImageView>(Resource.Id.iv).Visibility = ViewStates.Gone;
                View v = cview;
                n.llroot.Click += (s, e) =>
                {
                    // After the events take the new group, this adapter is redrawn so the
                    // highlight moves to the tapped chip.
                    Act.EventosAdp.SetGrupoOdd(((ViewHolder)v.Tag).disp);
                    NotifyDataSetChanged();
                };
                cview.Tag = n;
            }
            ViewHolder vh = (ViewHolder)cview.Tag;
            vh.disp = g;
            vh.tv.Text = g.NomeGrupo;
            GrupoOdd sel = Act.EventosAdp.GrupoOdd;
            // Compared by SequenciaGrupo, which identifies a group within the list's single sport
            // and coverage.
            bool bsel = sel != null && sel.SequenciaGrupo == g.SequenciaGrupo;
            vh.llroot.SetBackgroundColor(bsel ? EmitirRalroZaAct.CorHeader : Color.Transparent);
            vh.tv.SetTextColor(bsel ? EmitirRalroZaAct.CorForeSelecionada : EmitirRalroZaAct.CorForeNaoSelecionada);
            return cview;
        }
    }

    /// <summary>
    /// The slip's odds in the value dialog: event, odd and quote, one row each.
    /// </summary>
    public class EmitirRalroZaFinalizarOddAdp : BaseAdapter<EmitirApostaOddAux>
    {
        /// <summary>
        /// Read live from the current screen's bet on every call. A null bet gives an empty list,
        /// so Count is 0.
        /// </summary>
        List<EmitirApostaOddAux> Odds
        {
            get
            {
                EmitirRalroZa ap = EmitirRalroZaAct.Currentx.Aposta;
                return ap == null ? new List<EmitirApostaOddAux>() : ap.Odds;
            }
        }

        public override int Count
        {
            get { return Odds.Count; }
        }

        public override EmitirApostaOddAux this[int position]
        {
            get { return Odds[position]; }
        }

        public override long GetItemId(int position)
        {
            return position;
        }

        public override View GetView(int position, View cview, ViewGroup parent)
        {
            EmitirApostaOddAux o = this[position];
            if (cview == null)
            {
                cview = EmitirRalroZaAct.Currentx.LayoutInflater.Inflate(Resource.Layout.emitirralrozafinalizaroddsitem, null);
            }
            // The name comes from the bet's events. When the id is not found, the id itself is
            // shown.
            EventoWorkForce evt = EmitirRalroZaAct.Currentx.Aposta.Eventos.FirstOrDefault(x => x.EI == o.EventoId);
            cview.FindViewById<TextView>(Resource.Id.tvevento).Text = o.InicioEvento.ToString("dd/MM HH:mm") + " " + (evt == null ? o.EventoId.ToString() : evt.No);
            // With an empty NmG, only the odd name is shown.
            cview.FindViewById<TextView>(Resource.Id.tvodd).Text = (o.NmG == "" ? "" : o.NmG + ": ") + o.Nm;
            // Two decimals with digit grouping; the separators follow the current culture.
            cview.FindViewById<TextView>(Resource.Id.tvcotacao).Text = o.Cotacao.ToString("#,##0.00");
            return cview;
        }
    }
}
