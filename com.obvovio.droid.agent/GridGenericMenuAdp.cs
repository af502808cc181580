/*
 * Menu adapter that shows only the GDispatcher entries whose Visibility() returns Visible, each as
 * a row with a title and an optional icon. Tapping a row runs that entry's Executar. The filter is
 * recomputed on every Count, indexer and GetView call, so visibility changes show after
 * NotifyDataSetChanged, which the constructor triggers on each login or logout event. Errors in
 * filtering or binding are shown as toasts instead of being thrown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Content;
using Android.Widget;
using Android.Graphics;
using Android.Media;
using Android.Views;

namespace com.obvovio.droid.agent
{
    public class GridGenericMenuAdp : BaseAdapter<GDispatcher>
    {
        private GActivity Act;
        public List<GDispatcher> Itens = new List<GDispatcher>();

        public GridGenericMenuAdp(GActivity act, List<GDispatcher> itens)
        {
            Act = act;
            Itens = itens;
            // The login/logout event holds the adapter only weakly; the subscription removes itself
            // once the adapter is gone or its activity is destroyed.
            var wr = new WeakReference<GridGenericMenuAdp>(this);
            Contexto.LogOnOutFinishedxEventHandler h = null;
            // h is declared as null first so the lambda can refer to itself and unsubscribe. This
            // happens once the adapter has been collected or its activity is destroyed.
            h = (s, e) => { GridGenericMenuAdp adp; if (wr.TryGetTarget(out adp) && !adp.Act.IsDestroyed) adp.NotifyDataSetChanged(); else Contexto.Ctx.LogOnOutFinishedx -= h; };
            Contexto.Ctx.LogOnOutFinishedx += h;
        }
        private List<GDispatcher> GetItensFilt()
        {
            try
            {
                // With 6 items of which 2 return Gone, Count is 4, and positions 0 to 3 map to the
                // remaining items in their original order.
                return Itens.Where(x => (x.Visibility() == ViewStates.Visible)).ToList();
            }catch(Exception ex){ GToast.Show("03-" + ex.Message+" "+ex.StackTrace); }
            return new List<GDispatcher>();
        }

        public override long GetItemId(int position)
        {
            // The position is the id, so an entry's id shifts when entries before it become hidden
            // or visible.
            return position;
        }
        public override GDispatcher this[int position]
        {
            get { return GetItensFilt()[position]; }
        }
        public override int Count
        {
            get
            {
                return GetItensFilt().Count;
            }
        }
        class ViewHolder : Java.Lang.Object
        {
            public GDispatcher disp;
            public LinearLayout llroot;
            public ImageView iv;
            public TextView tvtitulo;
        }
        private ViewHolder GetViewHolder(View v)
        {
            return v.Tag as ViewHolder;
        }
        public override View GetView(int position, View cview, ViewGroup parent)
        {
            try
            {
                var desc = GetItensFilt()[position];
                var cria = cview == null;
                // Rebinding disp keeps the single click handler on a recycled row pointing at the
                // entry it shows now.
                var h = cria ? new ViewHolder() : GetViewHolder(cview);
                h.disp = desc;
                if (cria)
                {
                    cview = Act.LayoutInflater.Inflate(Resource.Layout.menupadrao_item, null);
                    h.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
                    h.llroot.Click += (s, e) =>
                    {
                        var vh = GetViewHolder(cview);
                        vh.disp.Executar();
                    };
                    h.iv = cview.FindViewById<ImageView>(Resource.Id.iv);
                    h.tvtitulo = cview.FindViewById<TextView>(Resource.Id.tvtitulo);
                }
                h.tvtitulo.Text = desc.Titulo;
                // The icon is hidden first so a recycled row does not keep the previous entry's
                // image when Icone is 0.
                h.iv.Visibility = ViewStates.Gone;
                if (desc.Icone != 0) {
                    h.iv.SetImageResource(desc.Icone);
                    h.iv.Visibility = ViewStates.Visible;
                }
                cview.Tag = h;
            }catch(Exception ex){ GToast.Show("01-" + ex.Message+" "+ex.StackTrace);}
            return cview;
        }

    }
}
