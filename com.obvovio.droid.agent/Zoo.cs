/*
 * Builds the choice lists for the EmitirZooAct screens: the ModalidadeZoo values the logged
 * agent's TabelaZoo permits, the open extractions that can be selected, and the sub-selection
 * numbers of one detail. The extraction adapter takes EmitirZooAct.Current when it is built and
 * keeps it. It filters extractions against every detail of Act.Aposta and drops already chosen
 * extractions that no longer pass. Both adapters style an item as selected from shared state,
 * Aposta's extractions or the detail's SubSelecao, which their click handlers change.
 */
using System;
using System.Collections.Generic;
using BelroVan.Pcl.Dto;
using Android.Widget;
using Android.Views;
using System.Linq;

namespace com.obvovio.droid.agent
{
    public class ModalidadeZooAux : ModalidadeZoo
    {
        public ModalidadeZooAux(ModalidadeZoo.ENModalidadeZoo m) : base(m) { }
        /// <summary>
        /// Returns an empty list when there is no agent, no PadraoAgenteLogado or no TabelaZoo.
        /// Otherwise it adds one entry for each Faixa marked Permitido, and the order of the checks
        /// below sets the list order.
        /// </summary>
        public static List<ModalidadeZooAux> LoadModalidades()
        {
            var l = new List<ModalidadeZooAux>();
            // Short-circuit evaluation stops before TabelaZoo is read through a null
            // PadraoAgenteLogado.
            if (Contexto.Ctx.HasAgente && Contexto.Ctx.PadraoAgenteLogado != null && Contexto.Ctx.PadraoAgenteLogado.TabelaZoo != null)
            {
                var tab = Contexto.Ctx.PadraoAgenteLogado.TabelaZoo;
                if (tab.FaixaM.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.M));
                if (tab.FaixaMM.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.MM));
                if (tab.FaixaSM.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.SM));
                if (tab.FaixaC.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.C));
                if (tab.FaixaCC.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.CC));
                if (tab.FaixaMC.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.MC));
                if (tab.FaixaMCD.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.MCD));
                if (tab.FaixaMMCC.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.MMCC));
                if (tab.FaixaU.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.U));
                if (tab.FaixaG.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.G));
                if (tab.FaixaGC.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.GC));
                if (tab.FaixaDG.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.DG));
                if (tab.FaixaDGC.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.DGC));
                if (tab.FaixaTG.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.TG));
                if (tab.FaixaTGC.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.TGC));
                if (tab.FaixaQUAG.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.QUAG));
                if (tab.FaixaQUIG.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.QUIG));
                if (tab.FaixaP.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.P));
                if (tab.FaixaDZ.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.DZ));
                if (tab.FaixaDDZ.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.DDZ));
                if (tab.FaixaTDZ.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.TDZ));
                if (tab.FaixaL.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.L));
                if (tab.FaixaMP.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.MP));
                if (tab.FaixaDZDZ.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.DZDZ));
                if (tab.FaixaDDZC.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.DDZC));
                if (tab.FaixaMD.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.MD));
                if (tab.FaixaCD.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.CD));
                if (tab.FaixaTDZC.Permitido) l.Add(new ModalidadeZooAux(ModalidadeZooAux.ENModalidadeZoo.TDZC));
            }
            return l;
        }
    }
    public class ZooSelecionarExtracaoAdp : BaseAdapter<ExtracaoWorkForceAux>
    {
        EmitirZooAct Act;
        List<ExtracaoWorkForceAux> itens = new List<ExtracaoWorkForceAux>();
        public ZooSelecionarExtracaoAdp()
        {
            // EmitirZooAct.Current must already be set, because both its lvdetalhes and its Aposta
            // are read from here on.
            Act = EmitirZooAct.Current;
            RefreshExtracoes();
            // The handler indexes the itens list as it stands at click time, so a refresh changes
            // which extraction a position maps to.
            Act.lvdetalhes.ItemClick += (s, e) =>
            {
                var es = itens[e.Position];
                Act.Aposta.SelecionarExtracao(es);
            };
        }
        public void RefreshExtracoes()
        {
            // An extraction stays while its DL plus the tolerance is still in the future and its
            // status is Aberta. For example, with DL 14:00 and a tolerance of 5, it is listed at
            // 14:03 and dropped at 14:06. Results are sorted by D, then No, then EI.
            var extrs = Contexto.Ctx.ExtracoesZoox.Where(x => x.DL.AddMinutes(Contexto.Ctx.ToleranciaExtracaoMinutosx()) > DateTime.Now && x.St == Extracao.ENStatus.Aberta).OrderBy(x => x.D).ThenBy(x => x.No).ThenBy(x => x.EI).ToList();
            itens.Clear();
            // With no Aposta yet, nothing is checked against details, so every open extraction is
            // offered.
            if (Act.Aposta == null)
            {
                itens.AddRange(extrs);
            }
            else
            {
                foreach (var e in extrs)
                {
                    bool vld = true;
                    foreach (var d in Act.Aposta.Detalhes)
                    {
                        // An empty string means the detail accepts the extraction. Any non-empty
                        // message from any detail excludes it, and the loop runs through all
                        // details without stopping early.
                        if (d.ExtracaoValidaParaAModalidade(e) != "")
                        {
                            vld = false;
                        }
                    }
                    if (vld)
                    {
                        itens.Add(e);
                    }
                }
                // The selected EIs are copied into an array first, so removing from Extracoes does
                // not change the collection being iterated.
                var sel = Act.Aposta.Extracoes.Select(x => x.EI).ToArray();
                foreach (var extrId in sel)
                {
                    if (itens.FirstOrDefault(x => x.EI == extrId) == null)
                    {
                        // A previously chosen extraction that is no longer listed is removed, and
                        // Calcular runs again after each removal.
                        Act.Aposta.Extracoes.Remove(Act.Aposta.Extracoes.FirstOrDefault(x => x.EI == extrId));
                        Act.Aposta.Calcular();
                    }
                }
            }
        }
        /// <summary>
        /// Ids are plain positions, so they are not stable across refreshes.
        /// </summary>
        public override long GetItemId(int position)
        {
            return position;
        }
        public override ExtracaoWorkForceAux this[int position]
        {
            get { return itens[position]; }
        }
        public override int Count
        {
            get { return itens.Count; }
        }
        ViewHolder GetViewHolder(View v)
        {
            return v.Tag as ViewHolder;
        }
        public override View GetView(int position, View cview, ViewGroup parent)
        {
            var disp = this[position];
            // A new view is inflated and wired only when none is recycled. A reused view keeps its
            // holder and its click handler.
            bool cr = cview == null;
            var holder = cr ? new ViewHolder() : GetViewHolder(cview);
            holder.disp = disp;
            if (cr)
            {
                cview = EmitirZooAct.Current.LayoutInflater.Inflate(Resource.Layout.zo_extracao_i, null);
                holder.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
                holder.llroot.Click += (s, e) =>
                {
                    // The holder is read from Tag at click time, so a recycled row selects the
                    // extraction it currently shows, not the one it was inflated for.
                    var h = GetViewHolder(cview);
                    EmitirZooAct.Current.Aposta.SelecionarExtracao(h.disp);
                };
                holder.vborder = cview.FindViewById<View>(Resource.Id.v_border);
                holder.tvnome = cview.FindViewById<TextView>(Resource.Id.tvnome);
                holder.tvdata = cview.FindViewById<TextView>(Resource.Id.tvdata);
            }
            holder.tvnome.Text = disp.No;
            // Labels run Hoje, then Amanhã, then the weekday name without "-feira" for fewer than
            // 4 days ahead, otherwise dd/MM. For example, 3 days ahead shows the weekday and 4
            // days ahead shows the date.
            if (disp.DL.Date == DateTime.Now.Date) { holder.tvdata.Text = "Hoje " + disp.Lh; }
            else if (disp.DL.Date == DateTime.Now.Date.AddDays(1)) { holder.tvdata.Text = "Amanhã " + disp.Lh; }
            else if ((disp.DL.Date - DateTime.Now.Date).TotalDays < 4) { holder.tvdata.Text = disp.DL.ToString("ddddd").Replace("-feira", "").Capitalize() + " " + disp.Lh; }
            else { holder.tvdata.Text = disp.DL.ToString("dd/MM") + " " + disp.Lh; }
            // The selected style is applied only when an Aposta exists and contains this
            // extraction. The else branch resets the colours on recycled views.
            if (EmitirZooAct.Current.Aposta != null && EmitirZooAct.Current.Aposta.ContemExtracao(disp))
            {
                holder.vborder.SetBackgroundResource(Resource.Drawable.bg_buttonselected);
                holder.tvnome.SetTextColor(EmitirZooAct.CorForeSelecionado);
                holder.tvdata.SetTextColor(EmitirZooAct.CorForeSelecionado);

            }
            else
            {
                holder.vborder.SetBackgroundResource(Resource.Drawable.bg_buttonunselected);
                holder.tvnome.SetTextColor(EmitirZooAct.CorForeNaoSelecionado);
                holder.tvdata.SetTextColor(EmitirZooAct.CorForeNaoSelecionado);
            }
            // Tag is set on both new and reused views so that GetViewHolder and the click handler
            // find the current holder.
            cview.Tag = holder;
            return cview;
        }
        /// <summary>
        /// Derives from Java.Lang.Object so it can be stored in View.Tag.
        /// </summary>
        class ViewHolder : Java.Lang.Object
        {
            public ExtracaoWorkForceAux disp;
            public LinearLayout llroot;
            public View vborder;
            public TextView tvnome;
            public TextView tvdata;
        }
    }
    public class ZooSelecionarSubSelecaoAdp : BaseAdapter<int>
    {
        public List<int> itens;
        EmitirZooDetalheAux detalhe;
        View v;
        GridView gv;
        /// <summary>
        /// Looks up the GridView inside the supplied view and attaches itself as its adapter, so
        /// building the object is enough to show the grid.
        /// </summary>
        public ZooSelecionarSubSelecaoAdp(GActivity act, EmitirZooDetalheAux det, View v)
        {
            detalhe = det;
            this.v = v;
            gv = this.v.FindViewById<GridView>(Resource.Id.gv);
            itens = new List<int>();
            // The upper bound is inclusive. SubSelecaoMinimo 2 and SubSelecaoMaximo 5 give 2, 3,
            // 4, 5, and a minimum above the maximum gives an empty grid.
            for (int i = det.FaixaZoo.SubSelecaoMinimo; i < det.FaixaZoo.SubSelecaoMaximo + 1; i++)
            {
                itens.Add(i);
            }
            gv.Adapter = this;
            gv.ItemClick += (s, e) =>
            {
                int sub = itens[e.Position];
                // The choice is written straight to the detail, and the redraw moves the highlight
                // to the tapped number.
                detalhe.SubSelecao = sub;
                NotifyDataSetChanged();
            };
            NotifyDataSetChanged();
        }

        public override long GetItemId(int position)
        {
            return position;
        }
        public override int this[int position]
        {
            get { return itens[position]; }
        }
        public override int Count
        {
            get { return itens.Count; }
        }

        public override View GetView(int position, View cview, ViewGroup parent)
        {
            var it = itens[position];
            if (cview == null)
            {
                // There is no view holder here, so the TextView is looked up on every call.
                cview = EmitirZooAct.Current.LayoutInflater.Inflate(Resource.Layout.zo_detalhe_subselecao_i, null);
            }
            var tv = cview.FindViewById<TextView>(Resource.Id.tv);
            tv.Text = it.ToString();
            // Comparing against the detail's SubSelecao means at most one cell shows as selected,
            // and none if SubSelecao is outside the range.
            if (detalhe.SubSelecao == it)
            {
                cview.SetBackgroundResource(Resource.Drawable.bg_buttonselected);
                tv.SetTextColor(EmitirZooAct.CorForeSelecionado);
            }
            else
            {
                cview.SetBackgroundResource(Resource.Drawable.bg_buttonunselected);
                tv.SetTextColor(EmitirZooAct.CorForeNaoSelecionado);
            }
            return cview;
        }
        public override void NotifyDataSetChanged()
        {
            base.NotifyDataSetChanged();
        }
    }
}
