/*
 * Feeds a ListView with agency rows, each showing the agency name and its id, with an optional
 * header naming the route the agency belongs to. GetView builds each row and reuses recycled views
 * through a holder kept in the view's Tag. The route name is looked up by RoteiroId in
 * Contexto.Ctx.AuthResp.Roteiros. In the recent list no headers are drawn; otherwise a header
 * appears wherever the route changes, so the list should arrive grouped by route. xRefreshDados
 * swaps the list and asks the ListView to redraw.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.App;
using Android.Content;
using Android.Runtime;
using Android.Util;
using Android.Views;
using Android.Widget;
using Java.Lang;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    public class SelecionarAgenciaAdp : BaseAdapter<AgenciaBaseWorkForceII> 
    {
        SelecionarAgenciaAct Act;
        public List<AgenciaBaseWorkForceII> itens = new List<AgenciaBaseWorkForceII>();
        /// <summary>
        /// When true, no route headers are drawn, whatever order the items come in.
        /// </summary>
        bool recentes;

        public SelecionarAgenciaAdp(SelecionarAgenciaAct act, List<AgenciaBaseWorkForceII> xitens, bool xrecentes) : base()
        {
            Act = act;
            itens = xitens;
            this.recentes = xrecentes;
        }


        /// <summary>
        /// Keeps the given list itself rather than a copy. NotifyDataSetChanged then makes the
        /// ListView read Count and call GetView again.
        /// </summary>
        public void xRefreshDados(List<AgenciaBaseWorkForceII> xitens)
        {
            itens = xitens;
            NotifyDataSetChanged();
        }

        public override int Count
        {
            get
            {
                return itens.Count();
            }
        }
        public override AgenciaBaseWorkForceII this[int position]
        {
            get
            {
                return itens[position];
            }
        }

        /// <summary>
        /// The position doubles as the id, so ids follow the current list order and are not tied to
        /// a given agency.
        /// </summary>
        public override long GetItemId(int position)
        {
            return position;
        }

		public override View GetView(int position, View cview, ViewGroup parent)
        {
            try
            {
                var vh = cview == null;

				AgenciaBaseWorkForceII item = this[position];

                GViewHolder holder;

                if (vh)
                {
					holder = new GViewHolder();
					cview = Act.LayoutInflater.Inflate(Resource.Layout.SEL_AGENCIA_ITEM, null);
					holder.tvroteiro = cview.FindViewById<TextView>(Resource.Id.selagenciaitem_tvroteiro);
					holder.tvagencia = cview.FindViewById<TextView>(Resource.Id.selagenciaitem_tvagencia);
					holder.tvdetalhe = cview.FindViewById<TextView>(Resource.Id.selagenciaitem_tvdetalhe);
                }
                else
                {
                    holder = (GViewHolder)cview.Tag;
                }

                // Set on both paths so a freshly inflated view carries its holder when it comes
                // back for reuse.
                cview.Tag = holder;

                holder.item = item;

                // The header shows only outside the recent list, on the first row or where the
                // route differs from the row above. For RoteiroIds 5, 5, 7, headers appear at
                // positions 0 and 2.
                holder.tvroteiro.Visibility = Utils.ViewStateTrueVisibleFalseGone(!recentes && (position == 0 || item.RoteiroId != itens[position - 1].RoteiroId));
                try
                {
					var roteiro = Contexto.Ctx.AuthResp.Roteiros.FirstOrDefault(x => x.RoteiroId == item.RoteiroId);
                    if (roteiro == null)
                    {
                        // A missing route raises an exception that the catch below swallows, so
                        // the agency name and id lines are still filled.
                        throw new System.Exception("Roteiro Não Localizado:" + item.RoteiroId);
                    }
					holder.tvroteiro.Text = roteiro.Nome + " (" + roteiro.RoteiroId.ToString() + ")";
                }
                catch (System.Exception ex)
                {
                    Utils.Nada(ex);
                }
				holder.tvagencia.Text = item.Nome;
                holder.tvdetalhe.Text = "Id:" + item.AgenciaId.ToString();
            }
            catch (System.Exception e)
            {
                GToast.Show("Erro Load " + e.Message, true, ToastLength.Short);
            }
            return cview;
        }

        class GViewHolder : Java.Lang.Object
        {
			public AgenciaBaseWorkForceII item;
            public TextView tvroteiro;
            public TextView tvagencia;
			public TextView tvdetalhe;
        }

        private GViewHolder GetViewHolder(View v)
        {
            return v.Tag as GViewHolder;
        }

    }
}
