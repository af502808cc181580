/*
 * Offers the fixed choices 1 to 10 as the number of surprise bets for a group raffle, one row per
 * quantity. Each row shows its quantity as two digits with a singular or plural label. Tapping a
 * row passes that quantity to the bet's SetSurpresinhas, and a row is highlighted while the bet's
 * Grupos count equals it.
 */
using System;
using System.Collections.Generic;

using Android.Content;
using Android.Graphics;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    public class EmitirRifaGrupoSurpresinhasAdp : BaseAdapter<int>
	{

		public List<int> Itens = new List<int>();



		/// <summary>
		/// Fills Itens once with 1 through 10, since the loop stops before 11. Nothing else in this
		/// class changes Itens afterwards.
		/// </summary>
		public EmitirRifaGrupoSurpresinhasAdp ()
		{
            Itens.Clear();
            for (int i = 1; i < 11; i++)
            {
                Itens.Add(i);
            }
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
            int item = this[position];

            bool newView;

            ViewHolder h;

            if ((object)cview == null)
            {
                newView = true;
                h = new ViewHolder();
            }
            else
            {
                newView = false;
                h = GetViewHolder(cview);
            }

            // Storing the item on the holder at every bind matters because the tap handler is
            // attached only when the row is first inflated. The handler reads the value back from
            // the holder, so a recycled row acts on its new quantity.
            h.disp = item;

            if (newView)
            {
                cview = EmitirRifaGrupoAct.Currentx.LayoutInflater.Inflate(Resource.Layout.catQuantidadeItem, null);
                h.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
                h.llroot.Click += delegate
                {
                    EmitirRifaGrupoAct.Currentx.Aposta.SetSurpresinhas(GetViewHolder(cview).disp);
                };
                h.vborder = cview.FindViewById<View>(Resource.Id.vborder);
                h.tvquantidade = cview.FindViewById<TextView>(Resource.Id.tvquantidade);
                h.tvlabel = cview.FindViewById<TextView>(Resource.Id.tvlabel);
            }
            h.tvquantidade.Text = item.ToString("00");
            // Only the quantity 1 takes the singular label.
            h.tvlabel.Text = item == 1 ? "Aposta" : "Apostas";

            // The highlighted row is whichever equals the number of entries in Grupos, not a
            // stored choice. For example, with 4 groups in the bet, row 04 is red and the rest are
            // gray.
            if (EmitirRifaGrupoAct.Currentx.Aposta != null && EmitirRifaGrupoAct.Currentx.Aposta.Grupos.Count == item)
            {
                h.vborder.SetBackgroundResource(Resource.Drawable.border_oval_red);
                h.tvquantidade.SetTextColor(EmitirRifaGrupoAct.CorForeSelecionada);
                h.tvlabel.SetTextColor(EmitirRifaGrupoAct.CorForeSelecionada);
            }
            else
            {
                h.vborder.SetBackgroundResource(Resource.Drawable.border_oval_gray);
                h.tvquantidade.SetTextColor(EmitirRifaGrupoAct.CorForeNaoSelecionada);
                h.tvlabel.SetTextColor(EmitirRifaGrupoAct.CorForeNaoSelecionada);
            }

            cview.Tag = h;

            return cview;
        }

        class ViewHolder : Java.Lang.Object
        {
            public LinearLayout llroot;
            public View vborder;
            public int disp;
            public TextView tvquantidade;
            public TextView tvlabel;
        }

	}
}
