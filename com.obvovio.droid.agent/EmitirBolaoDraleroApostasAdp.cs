/*
 * Shows every bet in the current pool as one grid cell, each bet being a list of numbers taken
 * from Aposta.Dezenasx on Currentx. Each cell shows its numbers in ascending order and marks
 * preferred numbers with brackets. Cells are recycled through a ViewHolder kept in the view's Tag.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Views;
using Android.Widget;

namespace com.obvovio.droid.agent
{
	public class EmitirBolaoDraleroApostasAdp : BaseAdapter<List<int>>
	{
		public override long GetItemId(int position) { return position; }

		/// <summary>
		/// With no bet, Count is zero, so the empty list returned here is only a fallback.
		/// </summary>
		public override List<int> this[int position]
		{
			get
			{
				if(EmitirBolaoDraleroAct.Currentx.Aposta != null)
					return EmitirBolaoDraleroAct.Currentx.Aposta.Dezenasx[position];
				return new List<int>();
			}
		}

		public override int Count
		{
			get
			{
				if (EmitirBolaoDraleroAct.Currentx.Aposta != null)
					return EmitirBolaoDraleroAct.Currentx.Aposta.Dezenasx.Count;
				return 0;
			}
		}


		class ViewHolder : Java.Lang.Object
		{
			public LinearLayout llroot;
			public View vborder;
			public List<int> disp;
			public TextView tvaposta;
		}

		ViewHolder GetViewHolder(View v)
		{
			return v.Tag as ViewHolder;
		}

		public override View GetView(int position, View cview, ViewGroup parent)
		{
			// A null cview means a new cell is inflated; otherwise the holder stored in its Tag is
			// reused.
			var disp = this[position];
			bool baux = cview == null;
			var vh = baux ? new ViewHolder() : GetViewHolder(cview);
			vh.disp = disp;
			if (baux)
			{
				cview = EmitirBolaoDraleroAct.Currentx.LayoutInflater.Inflate(Resource.Layout.bn_item_aposta, null);

				vh.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
				vh.vborder = cview.FindViewById<View>(Resource.Id.vborder);
				vh.tvaposta = cview.FindViewById<TextView>(Resource.Id.tvaposta);
			}

			var auxx = "";
			// Example: the bet {42, 7, 3} with 42 preferred renders as "03  07  [42]", joined by
			// two spaces.
			foreach (var nn in disp.OrderBy(x=>x))
			{
				var selecionada = EmitirBolaoDraleroAct.Currentx.Aposta.Preferidas.Contains(nn);
				var auxx2 = (selecionada ? "[" : "") + nn.ToString("00") + (selecionada ? "]" : "");
				auxx = auxx == "" ? auxx2 : auxx + "  " + auxx2;
			}
			vh.tvaposta.Text = auxx;
			vh.tvaposta.SetTextColor(EmitirBolaoDraleroAct.CorForeNaoSelecionada);
			vh.llroot.SetBackgroundResource(Resource.Drawable.bn_retangulo_com_borda_ativa);


			cview.Tag = vh;
			return cview;
		}

	}
}
