/*
 * Feeds the extractions grid of the RM bet screen. Count and items read
 * Contexto.Ctx.ExtracoesRifaMilhar() on every call, so the grid shows that list's current state
 * whenever it redraws. Each row shows the DL date and time and is highlighted when the current bet
 * contains it; tapping a row passes its extraction to SelecionarExtracao.
 */
using System;
using Android.App;
using Android.Content;
using Android.Views;
using Android.Widget;
using Android.OS;
using Android.Content.PM;
using Android.Text;
using Android.Graphics;
using Android.Runtime;
using BelroVan.Pcl.Dto;
using Java.Lang;
using Android.Webkit;

namespace com.obvovio.droid.agent
{
	public class EmitirRifaMilharExtracoesAdp : BaseAdapter<ExtracaoWorkForceAux>
	{
		public EmitirRifaMilharExtracoesAdp()
		{
		}
		public override long GetItemId(int position)
		{
			return position;
		}
		public override ExtracaoWorkForceAux this[int position]
		{
			// Index and count are read live from the list, so they must agree between calls or a
			// position may be out of range.
			get { return Contexto.Ctx.ExtracoesRifaMilhar()[position]; }
		}
		public override int Count
		{
			get { return Contexto.Ctx.ExtracoesRifaMilhar().Count; }
		}
		/// <summary>
		/// Derives from Java.Lang.Object so it can be stored in a view's Tag.
		/// </summary>
		class ViewHolder : Java.Lang.Object
		{
			public ExtracaoWorkForceAux disp;
			public LinearLayout llroot;
			public View vborder;
			public TextView tvdata;
			public TextView tvhora;
		}

		private ViewHolder GetViewHolder(View v)
		{
			return v.Tag as ViewHolder;
		}

		public override View GetView(int position, View cview, ViewGroup parent)
		{
			var item = this[position];

			bool isnew = (cview == null);
			ViewHolder vh = isnew ? new ViewHolder() : GetViewHolder(cview);

			// Refreshed on each bind, because the click handler is attached once per new view and
			// reads the currently bound item through the tag.
			vh.disp = item;

			if (isnew)
			{
				cview = EmitirRifaMilharAct.Currentx.LayoutInflater.Inflate(Resource.Layout.emitirrifamilhar_extracao_item, null);
				vh.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llrifamilharextracaoitem);

				vh.llroot.Click += delegate
				{
					if (EmitirRifaMilharAct.Currentx.Aposta != null)
						EmitirRifaMilharAct.Currentx.Aposta.SelecionarExtracao(GetViewHolder(cview).disp);
				};

				vh.vborder = cview.FindViewById<View>(Resource.Id.vhline);
				vh.tvdata = cview.FindViewById<TextView>(Resource.Id.tvdata);
				vh.tvhora = cview.FindViewById<TextView>(Resource.Id.tvhora);
			}

			// sets the text view's content

			vh.tvdata.Text = item.DL.ToString("dd/MM");
			vh.tvhora.Text = item.DL.ToString("HH:mm");

			// The highlight needs both a current bet and membership; after back press, when the
			// bet is null, every row draws as unselected.
			if (EmitirRifaMilharAct.Currentx.Aposta != null && EmitirRifaMilharAct.Currentx.Aposta.ContemExtracao(item))
			{
				vh.vborder.SetBackgroundResource(Resource.Drawable.divisoriellaranja);
				vh.tvdata.SetTextColor(EmitirRifaMilharAct.CorForeSelecionada);
				vh.tvhora.SetTextColor(EmitirRifaMilharAct.CorForeSelecionada);
			}
			else
			{
				vh.vborder.SetBackgroundResource(Resource.Drawable.divisoriel);
				vh.tvdata.SetTextColor(EmitirRifaMilharAct.CorForeNaoSelecionada);
				vh.tvhora.SetTextColor(EmitirRifaMilharAct.CorForeNaoSelecionada);				
			}

			cview.Tag = vh;
			return cview;
		}
	}
}
