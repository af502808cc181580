/*
 * Offers bet counts from 1 to 10 as a grid. A tap passes the chosen count to SetSurpresinhas on
 * the current bet. The cell whose number equals the bet's current number of bets is highlighted.
 * Cells are recycled through a ViewHolder kept in the view's Tag.
 */
using System;
using System.Collections.Generic;
using Android.Views;
using Android.Widget;

namespace com.obvovio.droid.agent
{
	public class EmitirBolaoDraleroSurpresinhasAdp : BaseAdapter<int>
	{
		public List<int> Itens = new List<int>();


		public EmitirBolaoDraleroSurpresinhasAdp()
		{
			Itens.Clear();
			// The loop bounds 1 to 10 give ten items, each item one above its position, so
			// position 0 holds 1.
			for(int i = 1 ; i<11 ; i++){
				Itens.Add(i);
			}
		}

		public override long GetItemId(int position) { return position; }

		public override int this[int position]{
			get{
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


		class ViewHolder : Java.Lang.Object
		{
			public LinearLayout llroot;
			public View vborder;
			public int disp;
			public TextView tvquantidade;
			public TextView tvlabel;
		}



		ViewHolder GetViewHolder(View v)
		{
			return v.Tag as ViewHolder;
		}

		public override View GetView(int position, View cview, ViewGroup parent)
		{
			int item = this[position];
			bool baux = cview == null;
			var vh = baux ? new ViewHolder() : GetViewHolder(cview);
			vh.disp = item;
			if (baux)
			{
				cview = EmitirBolaoDraleroAct.Currentx.LayoutInflater.Inflate(Resource.Layout.bn_item_surpresinha, null);

				vh.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);

				// The handler reads the count from the view holder, so a recycled
				// view applies the count its tag now holds.
				vh.llroot.Click += (s, e) =>
				{
					EmitirBolaoDraleroAct.Currentx.Aposta.SetSurpresinhas(vh.disp);
				};

				vh.vborder = cview.FindViewById<View>(Resource.Id.vborder);
				vh.tvquantidade = cview.FindViewById<TextView>(Resource.Id.tvquantidade);
				vh.tvlabel = cview.FindViewById<TextView>(Resource.Id.tvlabel);
			}


			vh.tvquantidade.Text = item.ToString("00");
			// Only a count of 1 takes the singular label.
			vh.tvlabel.Text = item == 1 ? "Aposta" : "Apostas";

			// Example: with three bets in Dezenasx, the cell showing "03" is the only one drawn
			// green.
			if (EmitirBolaoDraleroAct.Currentx.Aposta != null && EmitirBolaoDraleroAct.Currentx.Aposta.Dezenasx.Count == item)
			{
				vh.vborder.SetBackgroundResource(Resource.Drawable.bn_retangulo_com_borda_ativa_green);
				vh.tvquantidade.SetTextColor(EmitirBolaoDraleroAct.CorForeSelecionada);
				vh.tvlabel.SetTextColor(EmitirBolaoDraleroAct.CorForeSelecionada);
			}
			else
			{
				vh.vborder.SetBackgroundResource(Resource.Drawable.bn_retangulo_com_borda_ativa);
				vh.tvquantidade.SetTextColor(EmitirBolaoDraleroAct.CorForeNaoSelecionada);
				vh.tvlabel.SetTextColor(EmitirBolaoDraleroAct.CorForeNaoSelecionada);
			}

			cview.Tag = vh;
			return cview;
		}

	}
}
