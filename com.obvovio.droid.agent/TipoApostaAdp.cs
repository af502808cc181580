/*
 * Feeds a ListView with TipoAposta.ENTipo values, drawing each row with a name, a logo and a check
 * mark that shows whether the value is in Selecionados. Tapping a row toggles it; in single mode a
 * tap replaces the selection and then clicks the supplied OK button, so one tap confirms. The
 * optional all and none icons fill or empty the selection. Every change goes through Mudou, which
 * redraws the rows, raises SelecionadosChanged and shows or hides those icons to match the new
 * count.
 */
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;
using System;
using System.Collections.Generic;

namespace com.obvovio.droid.agent
{
    public class TipoApostaAdp : Android.Widget.BaseAdapter<TipoAposta.ENTipo>
    {
        GActivity Act;
        public List<TipoAposta.ENTipo> Itens = new List<TipoAposta.ENTipo>();
        public List<TipoAposta.ENTipo> Selecionados = new List<TipoAposta.ENTipo>();
        /// <summary>
        /// When false, a row tap replaces the selection instead of adding to it, and btok is
        /// clicked right after.
        /// </summary>
        bool mult;
        LinearLayout llaux;
        ImageView ivtodos;
        ImageView ivnenhum;
        Button btok;

        /// <summary>
        /// The click handlers are attached before the initial selection is copied in, and the Mudou
        /// call at the end sets the icons' first visibility. AddRange copies the elements of sels
        /// into the adapter's own list, so later toggles leave sels unchanged.
        /// </summary>
        public TipoApostaAdp(GActivity actm, List<TipoAposta.ENTipo> itens, bool multiple, List<TipoAposta.ENTipo> sels = null, LinearLayout llauxx = null, ImageView ivtodos = null, ImageView ivnenhum = null, Button btok = null)
        {
            Act = actm;
            Itens = itens;
            this.mult = multiple;
            llaux = llauxx;
            this.ivtodos = ivtodos;
            this.ivnenhum = ivnenhum;
            this.btok = btok;
            // The auxiliary layout appears only in multiple mode.
            if (llaux != null)
            {
                llaux.Visibility = multiple ? ViewStates.Visible : ViewStates.Gone;
            }

            if (this.ivtodos != null)
            {
                ivtodos.Click += (s, e) =>
                {
                    Selecionados.Clear();
                    Selecionados.AddRange(Itens);
                    Mudou();
                };
            }

            if (this.ivnenhum != null)
            {
                ivnenhum.Click += (s, e) =>
                {
                    Selecionados.Clear();
                    Mudou();
                };
            }

            if (sels != null)
            {
                Selecionados.AddRange(sels);
            }
            Mudou();
        }

        /// <summary>
        /// The row id is simply the position in Itens.
        /// </summary>
        public override long GetItemId(int position)
        {
            return position;
        }
        public override TipoAposta.ENTipo this[int position] { get { return Itens[position]; } }

        public override int Count
        {
            get
            {
                return Itens.Count;
            }
        }


        /// <summary>
        /// Derives from Java.Lang.Object so it can be stored in a view's Tag, which is how a
        /// recycled row finds its widgets and its current item.
        /// </summary>
        class ViewHolder : Java.Lang.Object
        {
            public TipoAposta.ENTipo disp;
            public LinearLayout llroot;
            public ImageView ivsel;
            public ImageView iv;
            public TextView tvnome;
        }

        private ViewHolder GetViewHolder(View v)
        {
            return v.Tag as ViewHolder;
        }

        /// <summary>
        /// Rows are recycled: widgets are looked up and the click handler is attached only when a
        /// view is first inflated, while disp is refreshed on every call. That is why the handler
        /// reads the item from the Tag at click time rather than capturing item.
        /// </summary>
        public override View GetView(int position, View cview, ViewGroup parent)
        {
            TipoAposta.ENTipo item = Itens[position];
            bool newv = cview == null;
            ViewHolder holder = newv ? new ViewHolder() : GetViewHolder(cview);
            holder.disp = item;
            if (newv)
            {
                cview = Act.LayoutInflater.Inflate(Resource.Layout.item_simplespinner, null);
                holder.llroot = cview.FindViewById<LinearLayout>(Resource.Id.item_simplespinner_llroot);
                // Example in single mode: with AE selected, tapping JB clears the list and adds
                // JB, giving [JB]. Tapping the row already selected removes it, leaving an empty
                // list before btok is clicked.
                holder.llroot.Click += (s, e) =>
                {
                    var vh = GetViewHolder(cview);
                    TipoAposta.ENTipo c = vh.disp;
                    if (Selecionado(c))
                    {
                        Selecionados.Remove(c);
                    }
                    else
                    {
                        if (!mult)
                        {
                            Selecionados.Clear();
                        }
                        Selecionados.Add(c);
                    }
                    Mudou();
                    // Clicking OK here makes a single tap confirm the choice at once.
                    if (!mult && btok != null)
                    {
                        btok.PerformClick();
                    }
                };
                holder.ivsel = cview.FindViewById<ImageView>(Resource.Id.item_simplespinner_ivsel);
                holder.iv = cview.FindViewById<ImageView>(Resource.Id.item_simplespinner_iv);
                holder.tvnome = cview.FindViewById<TextView>(Resource.Id.item_simplespinner_tvnome);
            }

            if (Selecionado(item))
            {
                holder.ivsel.SetImageResource(Resource.Drawable.checkon);
            }
            else
            {
                holder.ivsel.SetImageResource(Resource.Drawable.checkoff);
            }

            // Hidden first so that a value with no case below shows no icon; each case makes the
            // icon visible again.
            holder.iv.Visibility = ViewStates.Invisible;

            switch (item)
            {
                case TipoAposta.ENTipo.AE:
                    holder.tvnome.Text = "AE";
                    holder.iv.SetImageResource(Resource.Drawable.rty);
                    holder.iv.Visibility = ViewStates.Visible;
                    break;
                case TipoAposta.ENTipo.AV:
                    holder.tvnome.Text = "AV";
                    holder.iv.SetImageResource(Resource.Drawable.rty);
                    holder.iv.Visibility = ViewStates.Visible;
                    break;
                case TipoAposta.ENTipo.JB:
                    holder.tvnome.Text = Contexto.Ctx.TituloProdutoJB();
                    holder.iv.SetImageResource(Resource.Drawable.jblogo);
                    holder.iv.Visibility = ViewStates.Visible;
                    break;
                case TipoAposta.ENTipo.S5:
                    holder.tvnome.Text = "Super 5";
                    holder.iv.SetImageResource(Resource.Drawable.super5logo);
                    holder.iv.Visibility = ViewStates.Visible;
                    break;
                case TipoAposta.ENTipo.S6:
                    holder.tvnome.Text = "Super 6";
                    holder.iv.SetImageResource(Resource.Drawable.super6logo);
                    holder.iv.Visibility = ViewStates.Visible;
                    break;

                case TipoAposta.ENTipo.RF:
                    holder.tvnome.Text = "Rifa";
                    holder.iv.SetImageResource(Resource.Drawable.agtii2);
                    holder.iv.Visibility = ViewStates.Visible;
                    break;
                case TipoAposta.ENTipo.BN:
                    holder.tvnome.Text = "Bolão AE";
                    holder.iv.SetImageResource(Resource.Drawable.bolaologo);
                    holder.iv.Visibility = ViewStates.Visible;
                    break;
                case TipoAposta.ENTipo.BO:
                    holder.tvnome.Text = "Bolão";
                    holder.iv.SetImageResource(Resource.Drawable.bolaologo2);
                    holder.iv.Visibility = ViewStates.Visible;
                    break;
                case TipoAposta.ENTipo.BD:
                    holder.tvnome.Text = "Bolão Dezena";
                    holder.iv.SetImageResource(Resource.Drawable.bolaologo3);
                    holder.iv.Visibility = ViewStates.Visible;
                    break;
                case TipoAposta.ENTipo.KE:
                    holder.tvnome.Text = "Keno do Zenvivik";
                    holder.iv.SetImageResource(Resource.Drawable.kenologo);
                    holder.iv.Visibility = ViewStates.Visible;
                    break;
                case TipoAposta.ENTipo.QS:
                    holder.tvnome.Text = "Quina do Zenvivik";
                    holder.iv.SetImageResource(Resource.Drawable.loteriamanialogo);
                    holder.iv.Visibility = ViewStates.Visible;
                    break;
                case TipoAposta.ENTipo.SS:
                    holder.tvnome.Text = "Sena do Zenvivik";
                    holder.iv.SetImageResource(Resource.Drawable.mlogo);
                    holder.iv.Visibility = ViewStates.Visible;
                    break;
                case TipoAposta.ENTipo.TC:
                    holder.tvnome.Text = "Time Certo do Zenvivik";
                    holder.iv.SetImageResource(Resource.Drawable.timemanialogo);
                    holder.iv.Visibility = ViewStates.Visible;
                    break;
                // For these values the text and icon come from the GetLabel and GetIcon extensions
                // instead of literals.
                case TipoAposta.ENTipo.RD:
                    holder.tvnome.Text = TipoAposta.ENTipo.RD.GetLabel();
                    holder.iv.SetImageResource(TipoAposta.ENTipo.RD.GetIcon());
                    holder.iv.Visibility = ViewStates.Visible;
                    break;
                case TipoAposta.ENTipo.LT:
                    holder.tvnome.Text = "Lotinha";
                    holder.iv.SetImageResource(Resource.Drawable.lotinhadeouro);
                    holder.iv.Visibility = ViewStates.Visible;
                    break;
                case TipoAposta.ENTipo.RG:
                    holder.tvnome.Text = TipoAposta.ENTipo.RG.GetLabel();
                    holder.iv.SetImageResource(TipoAposta.ENTipo.RG.GetIcon());
                    holder.iv.Visibility = ViewStates.Visible;
                    break;
                case TipoAposta.ENTipo.RC:
                    holder.tvnome.Text = TipoAposta.ENTipo.RC.GetLabel();
                    holder.iv.SetImageResource(TipoAposta.ENTipo.RC.GetIcon());
                    holder.iv.Visibility = ViewStates.Visible;
                    break;
                case TipoAposta.ENTipo.RM:
                    holder.tvnome.Text = TipoAposta.ENTipo.RM.GetLabel();
                    holder.iv.SetImageResource(TipoAposta.ENTipo.RM.GetIcon());
                    holder.iv.Visibility = ViewStates.Visible;
                    break;
                case TipoAposta.ENTipo.SR:
                    holder.tvnome.Text = "Super Show";
                    holder.iv.SetImageResource(Resource.Drawable.supershowlogo);
                    holder.iv.Visibility = ViewStates.Visible;
                    break;
                case TipoAposta.ENTipo.LD:
                    holder.tvnome.Text = "Lotinha Zenvivik";
                    holder.iv.SetImageResource(Resource.Drawable.lotinhaespecial);
                    holder.iv.Visibility = ViewStates.Visible;
                    break;
                case TipoAposta.ENTipo.BI:
                    holder.tvnome.Text = "Bingo";
                    holder.iv.SetImageResource(Resource.Drawable.bingologo);
                    holder.iv.Visibility = ViewStates.Visible;
                    break;
                case TipoAposta.ENTipo.SM:
                    holder.tvnome.Text = "Super Mania";
                    holder.iv.SetImageResource(Resource.Drawable.supershowlogo_peninha);
                    holder.iv.Visibility = ViewStates.Visible;
                    break;
            }

            // Attaches the holder to a newly inflated view; for a recycled view it is the same
            // holder again.
            cview.Tag = holder;
            return cview;
        }

        /// <summary>
        /// ENTipo is an enum, so Contains compares by value.
        /// </summary>
        bool Selecionado(TipoAposta.ENTipo s)
        {
            return Selecionados.Contains(s);
        }

        public delegate void SelecionadosChangedEventHandler(object sender, EventArgs v);
        public event SelecionadosChangedEventHandler SelecionadosChanged;

        /// <summary>
        /// Called after every change to the selection. NotifyDataSetChanged makes the ListView call
        /// GetView again, which redraws every check mark from Selecionados.
        /// </summary>
        void Mudou()
        {
            NotifyDataSetChanged();
            if (SelecionadosChanged != null)
            {
                SelecionadosChanged(this, new EventArgs());
            }
            // Example: with 4 items, selecting all 4 hides the all icon and shows the none icon;
            // clearing the selection shows the all icon and hides the none icon.
            if (ivtodos != null)
            {
                ivtodos.Visibility = (Itens.Count == Selecionados.Count) ? ViewStates.Gone : ViewStates.Visible;
            }
            if (ivnenhum != null)
            {
                ivnenhum.Visibility = Selecionados.Count > 0 ? ViewStates.Visible : ViewStates.Gone;
            }
        }

    }
}
