/*
 * Feeds a ListView with supervisor rows, each showing the name and a line with login and id.
 * GetView inflates a row only when no recycled view is passed in, and otherwise reuses the holder
 * kept in that view's Tag. RefreshDados swaps the list and triggers a redraw.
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
	public class SelecionarLeituristaAdp : BaseAdapter<SupervisorBaseWorkForce>
	{

		private SelecionarLeituristaAct Act;

		public List<SupervisorBaseWorkForce> itens = new List<SupervisorBaseWorkForce>();


		public SelecionarLeituristaAdp(SelecionarLeituristaAct act, List<SupervisorBaseWorkForce> xitens) : base()
		{
			Act = act;
            itens = xitens;
		}


        /// <summary>
        /// Keeps the given list reference, then NotifyDataSetChanged makes the ListView re-read
        /// Count and rows. SelecionarLeituristaAct calls this on resume for the recents list.
        /// </summary>
        public void RefreshDados(List<SupervisorBaseWorkForce> xitens)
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

		public override SupervisorBaseWorkForce this[int position]
		{
			get
			{
				return itens[position];
			}
		}

		/// <summary>
		/// The position doubles as the id, so ids follow list order and not a given supervisor.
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

				SupervisorBaseWorkForce item = this[position];

				GViewHolder holder;

				if (vh)
				{
					holder = new GViewHolder();
					cview = Act.LayoutInflater.Inflate(Resource.Layout.SEL_SUPERVISOR_ITEM, null);
                    holder.tvsupervisor = cview.FindViewById<TextView>(Resource.Id.selsupitem_tvsupervisor);
					holder.tvdetalhe = cview.FindViewById<TextView>(Resource.Id.selsupitem_tvdetalhe);
				}
				else
				{
					holder = (GViewHolder)cview.Tag;
				}

				// Set on both paths so a new view carries its holder when it is recycled.
				cview.Tag = holder;

				holder.item = item;

				holder.tvsupervisor.Text = item.Nome;
				holder.tvdetalhe.Text = " Login:" + item.LoginId + " Id:" + item.SupervisorId.ToString() ;

			}
			catch (System.Exception e)
			{
				// Any failure while filling a row ends in a short toast, and the view is returned
				// as it stands.
				GToast.Show("Erro Load " + e.Message, true, ToastLength.Short);
			}
			return cview;
		}

		class GViewHolder : Java.Lang.Object
		{
			public SupervisorBaseWorkForce item;
            public TextView tvsupervisor;
            public TextView tvdetalhe;
		}

		private GViewHolder GetViewHolder(View v)
		{
			return v.Tag as GViewHolder;
		}

	}
}
