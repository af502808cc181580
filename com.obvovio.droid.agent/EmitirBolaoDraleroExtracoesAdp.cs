/*
 * Fills the draw grid, reading each item and the count directly from the shared draw list. Each
 * cell shows the draw's DL value as a date and a time, and is highlighted green when Aposta on
 * Currentx contains that draw. Cells are recycled through a ViewHolder kept in the view's Tag. No
 * click handler is attached here.
 */
using System;
using Android.Views;
using Android.Widget;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// Open draws, read directly from Contexto.Ctx.ExtracoesBolaoDralero so the list follows that
	/// collection.
	/// </summary>
	public class EmitirBolaoDraleroExtracoesAdp : BaseAdapter<ExtracaoWorkForceAux>
	{

		public EmitirBolaoDraleroExtracoesAdp()
		{
		}

		public override long GetItemId(int position) { return position; }

		public override ExtracaoWorkForceAux this[int position]
		{
			get
			{
				// The position indexes the shared list directly, so the grid must be refreshed
				// when that list changes size.
				return Contexto.Ctx.ExtracoesBolaoDralero[position];
			}
		}

		public override int Count
		{
			get
			{
				return Contexto.Ctx.ExtracoesBolaoDralero.Count;
			}
		}



		class ViewHolder : Java.Lang.Object
		{
			public ExtracaoWorkForceAux disp;
			public LinearLayout llroot;
			public View vborder;
			public TextView tvdata;
			public TextView tvhora;
		}

		ViewHolder GetViewHolder(View v)
		{
			return v.Tag as ViewHolder;
		}

		public override View GetView(int position, View cview, ViewGroup parent)
		{
			ExtracaoWorkForceAux disp = this[position];
			bool baux = cview == null;
			// A null cview means a new cell is inflated and its views are found; otherwise the
			// holder stored in its Tag is reused.
			var vh = baux ? new ViewHolder() : GetViewHolder(cview);
			vh.disp = disp;

			if (baux)
			{
				cview = EmitirBolaoDraleroAct.Currentx.LayoutInflater.Inflate(Resource.Layout.bn_item_extracao, null);

				vh.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
				vh.vborder = cview.FindViewById<View>(Resource.Id.vborder);
				vh.tvdata = cview.FindViewById<TextView>(Resource.Id.tvdata);
				vh.tvhora = cview.FindViewById<TextView>(Resource.Id.tvhora);
			}

			// Example: a DL of 5 March at 14:30 shows "05/03" and "14:30".
			vh.tvdata.Text = disp.DL.ToString("dd/MM");
			vh.tvhora.Text= disp.DL.ToString("HH:mm");

			// With no bet, every draw is shown unselected.
			if(EmitirBolaoDraleroAct.Currentx.Aposta != null && EmitirBolaoDraleroAct.Currentx.Aposta.ContemExtracao(disp))
			{
				vh.vborder.SetBackgroundResource(Resource.Drawable.bn_retangulo_com_borda_ativa_green);
				vh.tvdata.SetTextColor(EmitirBolaoDraleroAct.CorForeSelecionada);
				vh.tvhora.SetTextColor(EmitirBolaoDraleroAct.CorForeSelecionada);
			}
			else
			{
				vh.vborder.SetBackgroundResource(Resource.Drawable.bn_retangulo_com_borda_ativa);
				vh.tvdata.SetTextColor(EmitirBolaoDraleroAct.CorForeNaoSelecionada);
				vh.tvhora.SetTextColor(EmitirBolaoDraleroAct.CorForeNaoSelecionada);
			}

			cview.Tag = vh;
			return cview;
		}

	}
}
