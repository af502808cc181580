/*
 * Lists the summary rows act.Cpc.Pc.Resumos, one row per event type, each showing its history,
 * executed and total entry counts, and its value. It reads the activity's current list on every
 * Count, indexer and GetView call, so it holds no copy of its own.
 */
using System;
using System.Linq;
using Android.Content;
using Android.Graphics;
using Android.OS;
using Android.Runtime;
using Android.Util;
using Android.Views;
using Android.Widget;
using Android.Text;
using BelroVan.Pcl.Dto;
using Newtonsoft.Json;

namespace com.obvovio.droid.agent
{
	public class CriarPrestacaoContasResumoAdp : BaseAdapter<BelroVan.Pcl.Dto.PrestacaoContasResumo>
	{
		private CriarPrestacaoContasAct act;

		public CriarPrestacaoContasResumoAdp(CriarPrestacaoContasAct act)
		{
			this.act = act;
		}


		public override int Count { get { return act.Cpc.Pc.Resumos.Count(); } }
		public override BelroVan.Pcl.Dto.PrestacaoContasResumo this[int position]
		{
			get { return act.Cpc.Pc.Resumos[position]; }
		}

		public override long GetItemId(int position)
		{
			return position;
		}

		/// <summary>
		/// Reuses the recycled row through the holder in its Tag. Errors show a toast with the last
		/// step reached.
		/// </summary>
		public override View GetView(int position, View cview, ViewGroup parent)
		{
			bool isnew = cview == null;
			string curstp = "a01";
			var r = this[position];
			try
			{
				curstp = "a02";
				PrestacaoContasResumoViewHolder holder = null;
				if (isnew)
				{
					curstp = "a03";
					cview = act.LayoutInflater.Inflate(Resource.Layout.criar_prestacao_contas_resumo_item, null);
					holder = new PrestacaoContasResumoViewHolder();
					cview.Tag = holder;
					holder.tvhistorico = cview.FindViewById<TextView>(Resource.Id.tvhistorico);
					holder.tvvalor = cview.FindViewById<TextView>(Resource.Id.tvvalor);
				}
				else
				{
					curstp = "a05";
					holder = (PrestacaoContasResumoViewHolder)cview.Tag;
				}
				curstp = "a06";
				holder.r = r;


				// For example, history "X" with 3 of 5 entries executed shows "X(3/5)". The "n0"
				// format groups thousands by the current culture.
				holder.tvhistorico.Text = r.Historico + "(" + r.QuantidadeExecutada.ToString("n0") + "/" + r.QuantidadeDetalhes.ToString("n0") + ")";
				holder.tvvalor.Text = r.Valor.ToString("#,##0.00");

				curstp = "a99";
			}
			catch (Exception ex)
			{
				GToast.Show("Erro Load " + ex.Message + " " + curstp, true);
			}
			return cview;
		}

		private PrestacaoContasResumoViewHolder GetViewHolder(View v)
		{
			return v.Tag as PrestacaoContasResumoViewHolder;
		}


		/// <summary>
		/// Derives from Java.Lang.Object so it can be stored in View.Tag.
		/// </summary>
		private class PrestacaoContasResumoViewHolder : Java.Lang.Object
		{
			public PrestacaoContasResumo r;
			public TextView tvhistorico;
			public TextView tvvalor;
		}

	}
}
