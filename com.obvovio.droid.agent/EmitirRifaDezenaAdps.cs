/*
 * Three list adapters feed the bet-issuing screen: a grid of two-digit numbers, a list of draw
 * slots and a row of quantity choices from 1 to 10. Each reads the current bet through
 * EmitirRifaDezenaAct.Currentx.Aposta to decide highlighting, and each click or long click calls
 * back into that same bet object. Recycled views keep a ViewHolder in their Tag, and each bind
 * rewrites holder.disp. The click handlers are attached only once, when a view is inflated, so
 * they read holder.disp at click time to act on whatever item the view currently shows.
 */
using System;
using System.Linq;
using BelroVan.Pcl.Dto;
using Android.Widget;
using Android.Views;
using Android.Animation;
using Android.Graphics;
using Uri = Android.Net.Uri;
using System.Collections.Generic;

namespace com.obvovio.droid.agent
{
    public class EmitirRifaDezenaDezenasAdp: BaseAdapter<int>
    {
        /// <summary>
        /// Rebuilt by RefreshNumeros and empty after construction, so the grid shows nothing until
        /// RefreshNumeros has run at least once.
        /// </summary>
        public List<int> Itens = new List<int>();

        public EmitirRifaDezenaDezenasAdp()
        {
        }

        /// <summary>
        /// Puts the bet's distinct chosen numbers first, then every number from 0 to 99 that is
        /// neither chosen nor unavailable. For example, Dezenas [7, 3, 7] and unavailable [5] give
        /// [7, 3, 0, 1, 2, 4, 6, …, 99], which is 99 items. Chosen numbers stay listed even if they
        /// are unavailable. Passing notify false rebuilds the list without redrawing.
        /// </summary>
        public void RefreshNumeros(bool notify = true)
        {
            var indisponiveis = new List<int>();
            // The Count check matters because First() below throws on an empty sequence.
            // Unavailability is asked only for the draw with the lowest D, and the query passes
            // that draw's EI.
            if (EmitirRifaDezenaAct.Currentx.Aposta != null && EmitirRifaDezenaAct.Currentx.Aposta.Extracoes.Count > 0)
                indisponiveis = Contexto.Ctx.GetRifaJBNumerosIndisponiveis(
                    TipoAposta.ENTipo.RD,
                    EmitirRifaDezenaAct.Currentx.Aposta.Extracoes.OrderBy(e => e.D).First().EI
                );

            Itens.Clear();
            var todos = EmitirRifaDezenaAct.Currentx.Aposta != null ? EmitirRifaDezenaAct.Currentx.Aposta.Dezenas.Distinct() : new List<int>();
            Itens.AddRange(todos);
            for (var z = 0; z < 100; z++)
                if (!indisponiveis.Contains(z) && !todos.Contains(z))
                    Itens.Add(z);

            if (notify)
                NotifyDataSetChanged();
        }

        /// <summary>
        /// Ids equal positions, so they change whenever RefreshNumeros reorders Itens.
        /// </summary>
        public override long GetItemId(int position)
        {
            return position;
        }

        public override int this[int position]
        {
            get
            {
                return Itens[position];
            }
        }

        public override int Count
        {
            get
            {
                return Itens.Count;
            }
        }

        private ViewHolder GetViewHolder(View v)
        {
            return v.Tag as ViewHolder;
        }

        public override View GetView(int position, View cview, ViewGroup parent)
        {
            var item = this[position];
            var isnew = cview == null;
            // A recycled view already carries its holder in Tag. Updating disp before the branch
            // keeps the click handlers pointed at the number bound now.
            ViewHolder holder = isnew ? new ViewHolder() : GetViewHolder(cview);
            holder.disp = item;
            int q;

            if (isnew)
            {
                cview = EmitirRifaDezenaAct.Currentx.LayoutInflater.Inflate(Resource.Layout.itemrifadezena, null);
                holder.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
                // cview is captured by the lambda after the inflate above, and its Tag is set
                // below, so the handler finds the current holder. The handler only forwards the
                // number to the bet; the grid is not refreshed here.
                holder.llroot.Click += (s, e) => EmitirRifaDezenaAct.Currentx.Aposta.SelecionarDezena(GetViewHolder(cview).disp);
                holder.vborder = cview.FindViewById<View>(Resource.Id.uiViewBorder);
                holder.tvfator = cview.FindViewById<GTextView>(Resource.Id.tvfator);
                holder.tvdezena = cview.FindViewById<GTextView>(Resource.Id.tvdezena);
                holder.llroot.LongClick += (s, e) => EmitirRifaDezenaAct.Currentx.Aposta.SelecionarDezenaDouble(GetViewHolder(cview).disp);
            }

            // The "00" format pads to two digits, so 5 shows as "05".
            holder.tvdezena.Text = item.ToString("00");
            // q is the bet's count for this number. A q of 0 draws the number as unselected, and a
            // q above 1 also shows the count badge, for example "3x".
            q = EmitirRifaDezenaAct.Currentx.Aposta != null ? EmitirRifaDezenaAct.Currentx.Aposta.QuantidadeDezena(item) : 0;

            holder.tvfator.Visibility = Utils.ViewStateTrueVisibleFalseGone(q > 1);
            if (EmitirRifaDezenaAct.Currentx.Aposta != null && q > 0)
            {
                holder.vborder.SetBackgroundResource(Resource.Drawable.edit_rounded_shape_borderapp);
                holder.tvdezena.SetTextColor(EmitirRifaDezenaAct.CorForeSelecionada);
                holder.tvfator.Text = q.ToString() + "x";
            }
            else
            {
                holder.vborder.SetBackgroundResource(Resource.Drawable.edit_rounded_shape_border_light);
                holder.tvdezena.SetTextColor(EmitirRifaDezenaAct.CorForeNaoSelecionada);
            }

            // Stored on every bind, covering both freshly inflated views and recycled ones.
            cview.Tag = holder;

            return cview;
        }

        /// <summary>
        /// Derives from Java.Lang.Object because View.Tag holds a Java object.
        /// </summary>
        private class ViewHolder : Java.Lang.Object
        {
            public LinearLayout llroot;
            public View vborder;
            public int disp;
            public GTextView tvdezena;
            public GTextView tvfator;
        }

    }

    public class EmitirRifaDezenaExtracoesAdp: BaseAdapter<ExtracaoWorkForceAux>
    {
        public EmitirRifaDezenaExtracoesAdp()
        {
        }

        public override long GetItemId(int position)
        {
            return position;
        }

        /// <summary>
        /// Both the indexer and Count ask Contexto.Ctx.ExtracoesRifaDezena() again on every call,
        /// so the adapter always reflects that list as it is at the moment of the call.
        /// </summary>
        public override ExtracaoWorkForceAux this[int position]
        {
            get
            {
                return Contexto.Ctx.ExtracoesRifaDezena()[position];
            }
        }

        public override int Count
        {
            get
            {
                return Contexto.Ctx.ExtracoesRifaDezena().Count;
            }
        }

        private ViewHolder GetViewHolder(View v)
        {
            return v.Tag as ViewHolder;
        }

        public override View GetView(int position, View cview, ViewGroup parent)
        {
            var item = this[position];
            var isnew = cview == null;
            ViewHolder holder = isnew ? new ViewHolder() : GetViewHolder(cview);
            // The handler attached below reads disp at click time, so a recycled row selects the
            // draw it is showing now rather than the one it was first inflated for.
            holder.disp = item;

            if (isnew)
            {
                cview = EmitirRifaDezenaAct.Currentx.LayoutInflater.Inflate(Resource.Layout.itemrifadezenaextracao, null);
                holder.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
                holder.llroot.Click += (s, e) => EmitirRifaDezenaAct.Currentx.Aposta.SelecionarExtracao(GetViewHolder(cview).disp);
                holder.vborder = cview.FindViewById<View>(Resource.Id.uiViewBorder);
                holder.tvdata = cview.FindViewById<TextView>(Resource.Id.tvdata);
                holder.tvhora  = cview.FindViewById<TextView>(Resource.Id.tvhora);
            }

            // DL provides both texts: the day and month go in one view and the 24-hour time in the
            // other.
            holder.tvdata.Text = item.DL.ToString("dd/MM");
            holder.tvhora.Text = item.DL.ToString("HH:mm");

            // A draw is highlighted only when a bet exists and ContemExtracao reports it as part
            // of that bet.
            if (EmitirRifaDezenaAct.Currentx.Aposta != null && EmitirRifaDezenaAct.Currentx.Aposta.ContemExtracao(item))
            {
                holder.vborder.SetBackgroundResource(Resource.Drawable.edit_rounded_shape_borderapp);
                holder.tvdata.SetTextColor(EmitirRifaDezenaAct.CorForeSelecionada);
                holder.tvhora.SetTextColor(EmitirRifaDezenaAct.CorForeSelecionada);

            }
            else
            {
                holder.vborder.SetBackgroundResource(Resource.Drawable.edit_rounded_shape_border_light);
                holder.tvdata.SetTextColor(EmitirRifaDezenaAct.CorForeNaoSelecionada);
                holder.tvhora.SetTextColor(EmitirRifaDezenaAct.CorForeNaoSelecionada);
            }

            cview.Tag = holder;

            return cview;
        }

        private class ViewHolder : Java.Lang.Object
        {
            public ExtracaoWorkForceAux disp;
            public LinearLayout llroot;
            public View vborder;
            public TextView tvdata;
            public TextView tvhora;
        }
    }

    public class EmitirRifaDezenaSurpresinhasAdp: BaseAdapter<int>
    {
        public List<int> Itens = new List<int>();

        /// <summary>
        /// The fixed choices are 1 through 10, because the loop stops before 11.
        /// </summary>
        public EmitirRifaDezenaSurpresinhasAdp()
        {
            Itens.Clear();
            for (int x = 1; x < 11; x++)
                Itens.Add(x);
        }

        public override long GetItemId(int position)
        {
            return position;
        }

        public override int this[int position]
        {
            get
            {
                return Itens[position];
            }
        }

        public override int Count
        {
            get
            {
                return Itens.Count;
            }
        }

        private ViewHolder GetViewHolder(View v)
        {
            return v.Tag as ViewHolder;
        }

        public override View GetView(int position, View cview, ViewGroup parent)
        {
            var item = this[position];
            var isnew = cview == null;
            ViewHolder holder = isnew ? new ViewHolder() : GetViewHolder(cview);
            holder.disp = item;

            if (isnew)
            {
                cview = EmitirRifaDezenaAct.Currentx.LayoutInflater.Inflate(Resource.Layout.itemrifadezenaqtd, null);
                holder.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
                // SetSurpresinhas receives the quantity shown in the tapped cell, from 1 to 10.
                holder.llroot.Click += (s, e) => EmitirRifaDezenaAct.Currentx.Aposta.SetSurpresinhas(GetViewHolder(cview).disp);
                holder.vborder = cview.FindViewById<View>(Resource.Id.uiViewBorder);
                holder.tvquantidade = cview.FindViewById<TextView>(Resource.Id.tvquantidade);
                holder.tvlabel = cview.FindViewById<TextView>(Resource.Id.tvlabel);
            }

            holder.tvquantidade.Text = item.ToString("00");
            // Chooses the singular label only for a quantity of 1.
            holder.tvlabel.Text = item == 1 ? "Aposta" : "Apostas";

            // The highlighted choice is the one equal to the bet's current number of chosen
            // numbers. After SetSurpresinhas, the highlight moves only if that count changes and
            // the list is redrawn.
            if (EmitirRifaDezenaAct.Currentx.Aposta != null && EmitirRifaDezenaAct.Currentx.Aposta.Dezenas.Count == item)
            {
                holder.vborder.SetBackgroundResource(Resource.Drawable.edit_rounded_shape_borderapp);
                holder.tvquantidade.SetTextColor(EmitirRifaDezenaAct.CorForeSelecionada);
                holder.tvlabel.SetTextColor(EmitirRifaDezenaAct.CorForeSelecionada);
            }
            else
            {
                holder.vborder.SetBackgroundResource(Resource.Drawable.edit_rounded_shape_border_light);
                holder.tvquantidade.SetTextColor(EmitirRifaDezenaAct.CorForeNaoSelecionada);
                holder.tvlabel.SetTextColor(EmitirRifaDezenaAct.CorForeNaoSelecionada);
            }

            cview.Tag = holder;

            return cview;
        }

        private class ViewHolder : Java.Lang.Object
        {
            public LinearLayout llroot;
            public View vborder;
            public int disp;
            public TextView tvquantidade;
            public TextView tvlabel;
        }
    }
}
