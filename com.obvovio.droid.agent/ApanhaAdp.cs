/*
 * List adapter that renders each PrestacaoContasDetalheApanhaInfo as a row showing its ApostaId
 * and a formatted Valor. The value cell is green when UsuarioIdApanha is positive and red
 * otherwise. Rows are recycled through a holder kept in the view's Tag. A failure while binding is
 * shown as a toast with the last step marker reached, and the view is returned anyway.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Content;
using Android.Widget;
using Android.Graphics;
using Android.Media;
using Android.Views;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    public class ApanhaAdp : BaseAdapter<PrestacaoContasDetalheApanhaInfo>{
        private GActivity act;
        private List<PrestacaoContasDetalheApanhaInfo> itens;

        public ApanhaAdp(GActivity act, List<PrestacaoContasDetalheApanhaInfo> pend)
        {
            this.act = act;
            itens = pend;
        }
        public override int Count
        {
            get
            {
                return itens.Count();
            }
        }
        public override PrestacaoContasDetalheApanhaInfo this[int position]
        {
            get
            {
                return itens[position];
            }
        }
        public override long GetItemId(int position)
        {
            return position;
        }
        public override View GetView(int position, View cview, ViewGroup parent)
        {
            // passo records the last step reached, so the toast tells where binding stopped. For
            // example, a bad cast of a recycled Tag reports a05.
            string passo = "a01";
            bool vazio = cview == null;
            var dx = this[position];
            try
            {
                passo = "a02";
                ApanhaViewHolder h = null;
                if (vazio)
                {
                    passo = "a03";
                    cview = act.LayoutInflater.Inflate(Resource.Layout.prestacoescontas_gridapostaitem, null);
                    h = new ApanhaViewHolder();
                    // The holder is attached as soon as it is created, so later recycling of this
                    // view finds it in Tag.
                    cview.Tag = h;
                    h.tvhistorico= cview.FindViewById<TextView>(Resource.Id.tvhistorico);
                    h.tvvalor = cview.FindViewById<TextView>(Resource.Id.tvvalor);
                }
                else { passo = "a05";h = (ApanhaViewHolder)cview.Tag; }
                passo = "a06";
                h.d = dx;
                h.tvhistorico.Text = dx.ApostaId.ToString();
                // The "#,##0.00" format gives two decimals with group separators; 1234.5 shows as
                // 1,234.50 in a culture that groups with commas.
                h.tvvalor.Text = dx.Valor.Abs().ToString("#,##0.00");
                // Both colors are set on each bind, so a recycled cell never keeps the previous
                // row's color; a zero or negative UsuarioIdApanha gives red.
                if (dx.UsuarioIdApanha > 0) h.tvvalor.SetBackgroundColor(Color.Green);
                else h.tvvalor.SetBackgroundColor(Color.Red);

                passo = "a99";
            }
            catch (Exception e)
            {
                GToast.Show("Erro Load " + e.Message + " " + passo);
            }
            return cview;
        }
        class ApanhaViewHolder : Java.Lang.Object
        {
            public PrestacaoContasDetalheApanhaInfo d;
            public TextView tvhistorico;
            public TextView tvvalor;
        }
        private ApanhaViewHolder GetViewHolder(View v)
        {
            return v.Tag as ApanhaViewHolder;
        }
    }
}
