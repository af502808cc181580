/*
 * Menu adapter for the main activity that shows only the GDispatcher entries whose Visibility()
 * returns Visible, as rows with an icon and no title. Tapping a row runs that entry's Executar.
 * Filtering happens again on every Count, indexer and GetView call, and each login or logout event
 * calls NotifyDataSetChanged, so the grid follows visibility changes. Errors are shown as toasts
 * with a numeric prefix instead of being thrown.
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
    public class GridMainActMainMenuAdp : BaseAdapter<GDispatcher>
    {
        private GActivity Act;
        public List<GDispatcher> Itens = new List<GDispatcher>();

        public GridMainActMainMenuAdp(GActivity act, List<GDispatcher> itens)
        {
            Act = act;
            Itens = itens;
            // The login/logout event holds the adapter only weakly; the subscription removes itself
            // once the adapter is gone or its activity is destroyed.
            var wr = new WeakReference<GridMainActMainMenuAdp>(this);
            Contexto.LogOnOutFinishedxEventHandler h = null;
            // The subscription holds the adapter only weakly. Once the adapter has been collected
            // or its activity is destroyed, the handler removes itself through h, which is why h
            // is declared before the lambda.
            h = (s, e) => { GridMainActMainMenuAdp adp; if (wr.TryGetTarget(out adp) && !adp.Act.IsDestroyed) adp.NotifyDataSetChanged(); else Contexto.Ctx.LogOnOutFinishedx -= h; };
            Contexto.Ctx.LogOnOutFinishedx += h;
        }
        private List<GDispatcher> GetItensFilt()
        {
            try
            {
                // Only entries reporting Visible remain, in their original order. If any
                // Visibility() call throws, the toast uses prefix 03 and an empty list results.
                return Itens.Where(x => (x.Visibility() == ViewStates.Visible)).ToList();
            }catch(Exception ex){ GToast.Show("03-" + ex.Message+" "+ex.StackTrace); }
            return new List<GDispatcher>();
        }
        public override long GetItemId(int position)
        {
            // Ids are positions in the filtered list, so they change whenever the set of visible
            // entries changes.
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
                // A recycled view supplies its holder through Tag, and disp is updated so the
                // click handler, attached only at creation, runs the entry shown now.
                var h = cria ? new ViewHolder() : GetViewHolder(cview);
                h.disp = desc;
                if (cria)
                {
                    cview = Act.LayoutInflater.Inflate(Resource.Layout.mainactmainmenu_item, null);
                    h.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
                    h.llroot.Click += (s, e) =>
                    {
                        var vh = GetViewHolder(cview);
                        vh.disp.Executar();
                    };
                    h.iv = cview.FindViewById<ImageView>(Resource.Id.iv);
                }
                // The icon is reset to hidden before each bind, so a row whose Icone is 0 shows no
                // leftover image from recycling.
                h.iv.Visibility = ViewStates.Gone;
                if (desc.Icone != 0)
                {
                    h.iv.SetImageResource(desc.Icone);
                    h.iv.Visibility = ViewStates.Visible;
                }
                cview.Tag = h;
            }catch(Exception ex){ GToast.Show("01-" + ex.Message+" "+ex.StackTrace);}
            return cview;
        }
    }
}
