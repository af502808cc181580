/*
 * Lists the extractions returned by Contexto.Ctx.ExtracoesRifaCentena() so the user can pick them
 * for the current bet. The adapter keeps no copy, so Count and the indexer query that list again
 * on each call. A tap passes the row's extraction to SelecionarExtracao. A row is highlighted when
 * the bet reports that it contains that extraction.
 */
using System;
using Android.Content;
using Android.Views;
using Android.Widget;

namespace com.obvovio.droid.agent
{
	public class EmitirRifaCentenaExtracoesAdp : BaseAdapter<ExtracaoWorkForceAux>
	{
		public EmitirRifaCentenaExtracoesAdp ()
		{
		}

		public override long GetItemId (int position)
		{
			return position;
		}

		/// <summary>
		/// Position maps straight into the returned list, so that list's order decides the row
		/// order.
		/// </summary>
		public override ExtracaoWorkForceAux this [int position] {
			get {
				return Contexto.Ctx.ExtracoesRifaCentena() [position];
			}
		}

		public override int Count {
			get {
				return Contexto.Ctx.ExtracoesRifaCentena().Count;
			}
		}

		private ViewHolder GetViewHolder (Android.Views.View v)
		{
			return (v.Tag as ViewHolder);
		}

		private class ViewHolder : Java.Lang.Object
		{
			public ExtracaoWorkForceAux disp;
			public LinearLayout llroot;
			public Android.Views.View vborder;
			public TextView tvdata, tvhora;
		}

		public override Android.Views.View GetView (int position, Android.Views.View cview, ViewGroup parent)
		{
			var disp = this [position];
			var forcerAll = (cview == null);
			var holder = forcerAll ? new ViewHolder () : GetViewHolder (cview);
			holder.disp = disp;
			if (forcerAll) {
				cview = EmitirRifaCentenaAct.Currentx.LayoutInflater.Inflate (Resource.Layout.emitirrifacentena_itemextracao, null);
				holder.llroot = cview.FindViewById<LinearLayout> (Resource.Id.llroot);
				// The handler reads disp through the view's Tag at click time, so a recycled row
				// selects the extraction it now shows.
				holder.llroot.Click += (s, e) => {
					EmitirRifaCentenaAct.Currentx.Aposta.SelecionarExtracao (GetViewHolder(cview).disp);
				};
				holder.vborder = cview.FindViewById<Android.Views.View> (Resource.Id.vborder);
				holder.tvdata = cview.FindViewById<TextView> (Resource.Id.tvdata);
				holder.tvhora = cview.FindViewById<TextView> (Resource.Id.tvhora);
			}
			// DL is split across two labels: "dd/MM" gives a zero-padded day and month, and
			// "HH:mm" gives a 24-hour time.
			holder.tvdata.Text = disp.DL.ToString ("dd/MM");
			holder.tvhora.Text = disp.DL.ToString ("HH:mm");
			// Rows stay unhighlighted while there is no bet.
			if (EmitirRifaCentenaAct.Currentx.Aposta != null && EmitirRifaCentenaAct.Currentx.Aposta.ContemExtracao (disp)) {
				holder.vborder.SetBackgroundResource (Resource.Drawable.background_e);
				holder.tvdata.SetTextColor (EmitirRifaCentenaAct.CorForeSelecionada);
				holder.tvhora.SetTextColor (EmitirRifaCentenaAct.CorForeSelecionada);
			} else {
				holder.vborder.SetBackgroundResource (Resource.Drawable.background_ne);
				holder.tvdata.SetTextColor (EmitirRifaCentenaAct.CorForeNaoSelecionada);
				holder.tvhora.SetTextColor (EmitirRifaCentenaAct.CorForeNaoSelecionada);
			}
			cview.Tag = holder;
			return cview;
		}
	}
}
