/*
 * Lists the extractions from Contexto.Ctx.ExtracoesRifaGrupo() as tappable rows on the
 * EmitirRifaGrupoAct screen. Each row shows the extraction's DL as day/month and hour:minute. Rows
 * are recycled through a ViewHolder kept in the view's Tag. Tapping a row passes its current
 * extraction to the bet's SelecionarExtracao, and a row gets the red oval border and selected text
 * colour while the bet contains that extraction.
 */
using System;

using Android.Content;
using Android.Graphics;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;
using Android.Content.Res;

namespace com.obvovio.droid.agent
{
    public class EmitirRifaGrupoExtracoesAdp : BaseAdapter<ExtracaoWorkForceAux>
	{

		public EmitirRifaGrupoExtracoesAdp ()
		{

		}

		public override long GetItemId(int position)
		{
			return position;
		}

		public override ExtracaoWorkForceAux this[int position]
		{
			get
			{
				// ExtracoesRifaGrupo() is called on every access, so Count and the indexer follow
				// whatever the context holds when the list view asks.
				return Contexto.Ctx.ExtracoesRifaGrupo()[position];
			}
		}

		public override int Count
		{
			get
			{
				return Contexto.Ctx.ExtracoesRifaGrupo().Count;
			}
		}

		private ViewHolder GetViewHolder(View v)
		{
			return v.Tag as ViewHolder;
		}

        public override View GetView(int position, View cview, ViewGroup parent)
		{
			ExtracaoWorkForceAux disp = this[position];

			bool newView;

			ViewHolder h;

			if ((object)cview == null) {
				newView = true;
				h = new ViewHolder();
			} else {
				newView = false;
				h = GetViewHolder (cview);
			}

			// The holder is updated on every bind, recycled rows included. The click handler is
			// attached only when the row is first inflated and reads the extraction back from the
			// holder, so a reused row acts on its new item.
			h.disp = disp;

			if (newView) 
			{
				cview = EmitirRifaGrupoAct.Currentx.LayoutInflater.Inflate (Resource.Layout.catRifaGrupoExtracao, null);
				h.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
				h.llroot.Click += delegate
				{
					EmitirRifaGrupoAct.Currentx.Aposta.SelecionarExtracao(GetViewHolder(cview).disp);
				};
				h.vborder = cview.FindViewById<View>(Resource.Id.vborder);
				h.tvdata = cview.FindViewById<TextView> (Resource.Id.tvdata);
				h.tvhora = cview.FindViewById<TextView>(Resource.Id.tvhora);
			}
            h.tvdata.Text = disp.DL.ToString("dd/MM");
            h.tvhora.Text = disp.DL.ToString("HH:mm");

			if (EmitirRifaGrupoAct.Currentx.Aposta != null && EmitirRifaGrupoAct.Currentx.Aposta.ContemExtracao(disp))
			{
				h.vborder.SetBackgroundResource(Resource.Drawable.border_oval_red);
				h.tvdata.SetTextColor(EmitirRifaGrupoAct.CorForeSelecionada);
				h.tvhora.SetTextColor(EmitirRifaGrupoAct.CorForeSelecionada);
			}
			else
			{
				h.vborder.SetBackgroundResource(Resource.Drawable.border_oval_gray);
				h.tvdata.SetTextColor(EmitirRifaGrupoAct.CorForeNaoSelecionada);
				h.tvhora.SetTextColor(EmitirRifaGrupoAct.CorForeNaoSelecionada);
			}

			cview.Tag = h;

			return cview;
		}

        class ViewHolder : Java.Lang.Object
        {
            public ExtracaoWorkForceAux disp; 
			public LinearLayout llroot;
			public View vborder;
			public TextView tvdata;
			public TextView tvhora;
        }

	}
}
