/*
 * Offers fixed choices from 1 to 10 for how many surpresinhas to set on the current bet. A tap
 * passes the cell's value to SetSurpresinhas. The highlighted cell is the one equal to the bet's
 * Centenas.Count, not the last one tapped. Views are recycled as in the other adapters: handlers
 * are attached once and read disp from the Tag.
 */
using System;
using System.Collections.Generic;
using Android.Content;
using Android.Views;
using Android.Widget;

namespace com.obvovio.droid.agent
{
	public class EmitirRifaCentenaSurpresinhasAdp: BaseAdapter<int>
	{
		public List<int> Itens = new List<int>();

		public EmitirRifaCentenaSurpresinhasAdp ()
		{
			this.Itens.Clear ();
			// The bound of 11 is exclusive, so the list is 1 through 10.
			for (var cxg = 1; cxg < 11; cxg++) {
				this.Itens.Add (cxg);
			}
		}

		public override long GetItemId (int position)
		{
			return position;
		}

		public override int this [int position] {
			get {
				return this.Itens [position];
			}
		}

		public override int Count {
			get {
				return this.Itens.Count;
			}
		}

		private ViewHolder GetViewHolder (Android.Views.View v)
		{
			return (v.Tag as ViewHolder);
		}

		private class ViewHolder : Java.Lang.Object
		{
			public LinearLayout llroot;
			public Android.Views.View vborder;
			public int disp;
			public TextView tvquantidade, tvlabel;
		}

		public override Android.Views.View GetView (int position, Android.Views.View cview, ViewGroup parent)
		{
			var item = this [position];
			var forcerAll = (cview == null);
			var h = forcerAll ? new ViewHolder () : GetViewHolder (cview);
			h.disp = item;
			if (forcerAll) {
				cview = EmitirRifaCentenaAct.Currentx.LayoutInflater.Inflate (Resource.Layout.emitirrifacentena_itemsurpresinha, null);
				h.llroot = cview.FindViewById<LinearLayout> (Resource.Id.llroot);
				// The value is read from the Tag at click time, so a recycled cell sends the
				// number it now shows.
				h.llroot.Click += (s, e) => {
					EmitirRifaCentenaAct.Currentx.Aposta.SetSurpresinhas (GetViewHolder(cview).disp);
				};
				h.vborder = cview.FindViewById<Android.Views.View> (Resource.Id.vborder);
				h.tvquantidade = cview.FindViewById<TextView> (Resource.Id.tvquantidade);
				h.tvlabel = cview.FindViewById<TextView> (Resource.Id.tvlabel);
			}
			// Format "00" pads single digits, so 1 shows as "01" and 10 as "10".
			h.tvquantidade.Text = item.ToString ("00");
			// Only the value 1 takes the singular label.
			h.tvlabel.Text = item == 1 ? "Aposta" : "Apostas";
			// The highlight follows the actual count. With 4 centenas picked by hand in the number
			// grid, cell 4 lights up, and with 11 or more, no cell does.
			if (EmitirRifaCentenaAct.Currentx.Aposta != null && EmitirRifaCentenaAct.Currentx.Aposta.Centenas.Count == item) {
				h.vborder.SetBackgroundResource (Resource.Drawable.background_e);
				h.tvquantidade.SetTextColor (EmitirRifaCentenaAct.CorForeSelecionada);
				h.tvlabel.SetTextColor (EmitirRifaCentenaAct.CorForeSelecionada);
			} else {
				h.vborder.SetBackgroundResource (Resource.Drawable.background_ne);
				h.tvquantidade.SetTextColor (EmitirRifaCentenaAct.CorForeNaoSelecionada);
				h.tvlabel.SetTextColor (EmitirRifaCentenaAct.CorForeNaoSelecionada);
			}
			cview.Tag = h;
			return cview;
		}
	}
}
