/*
 * Builds the number grid for the current bet of EmitirRifaCentenaAct.Currentx. Position 0 is a "+"
 * cell that opens a typed-number prompt, and each later position maps to Itens shifted by one.
 * RefreshNumeros fills Itens with the bet's own centenas first, then every number from 0 to 999
 * that is neither already chosen nor in the unavailable list for the earliest extraction. GetView
 * wires the click handlers only when it inflates a new view. Those handlers read the holder's disp
 * at click time, so a recycled cell acts on the number it currently shows.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Content;
using Android.Views;
using Android.Widget;

namespace com.obvovio.droid.agent
{
	public class EmitirRifaCentenaCentenasAdp : BaseAdapter<int>
	{
		public List<int> Itens = new List<int>();

		public EmitirRifaCentenaCentenasAdp ()
		{
		}

		/// <summary>
		/// Rebuilds Itens and, unless notify is false, redraws the grid. Example: chosen {5, 12}
		/// and unavailable {7} give Itens = 5, 12, 0, 1, 2, 3, 4, 6, 8, 9, 10, 11, 13 and so on up
		/// to 999.
		/// </summary>
		public void RefreshNumeros(bool notify = true)
		{
			var indisponiveis = new List<int>();
			if (EmitirRifaCentenaAct.Currentx.Aposta != null && EmitirRifaCentenaAct.Currentx.Aposta.Extracoes.Count > 0)
			{
				// Only the extraction with the smallest D is checked, so numbers blocked only in
				// later extractions still appear.
				var e = EmitirRifaCentenaAct.Currentx.Aposta.Extracoes.OrderBy (x => x.D).First ().EI;
				indisponiveis = Contexto.Ctx.GetRifaJBNumerosIndisponiveis(BelroVan.Pcl.Dto.TipoAposta.ENTipo.RC, e);
			}
			this.Itens.Clear ();
			// Chosen numbers come first and appear once each, whatever their repeat count; the
			// loop below skips them so they are not listed twice.
			var catxs = EmitirRifaCentenaAct.Currentx.Aposta != null ? EmitirRifaCentenaAct.Currentx.Aposta.Centenas.Distinct () : new List<int>();
			this.Itens.AddRange(catxs);
			for (var cxg = 0; cxg < 1000; cxg++) {
				if (!indisponiveis.Contains(cxg) && !catxs.Contains(cxg)) {
					this.Itens.Add (cxg);
				}
			}
			if (notify) {
				this.NotifyDataSetChanged ();
			}
		}

		public override long GetItemId (int position)
		{
			// The "+" cell gets id -1, and every other cell uses its position as its id.
			if (position == 0)
				return -1;
			return position;
		}

		public override int this [int position] {
			get {
				if (position == 0)
					return -1;
				// Shifted by one because position 0 is the "+" cell, so position 1 shows Itens[0].
				return this.Itens [position - 1];
			}
		}

		public override int Count {
			get {
				// With no bet the grid is empty, even if Itens still holds numbers; otherwise the
				// extra slot for "+" is counted.
				if (EmitirRifaCentenaAct.Currentx.Aposta != null)
					return this.Itens.Count + 1;
				return 0;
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
			public GTextView tvcentena, tvfator;
		}

		public override Android.Views.View GetView (int position, Android.Views.View cview, ViewGroup parent)
		{
			var disp = this [position];
			var forcerAll = (cview == null);
			var holder = forcerAll ? new ViewHolder () : GetViewHolder (cview);
			holder.disp = disp;
			if (forcerAll) {
				cview = EmitirRifaCentenaAct.Currentx.LayoutInflater.Inflate (Resource.Layout.emitirrifacentena_itemcentena, null);
				holder.llroot = cview.FindViewById<LinearLayout> (Resource.Id.llroot);
				// A tap on the "+" cell prompts for a number. A number the bet already holds goes
				// to SelecionarCentenaDouble, and a new one goes to SelecionarCentena. A result of
				// -1 is ignored. The last lambda checks the typed number against all of the bet's
				// extractions. A tap on any other cell selects its number directly.
				holder.llroot.Click += (s, e) => {
					var h = GetViewHolder(cview);
					if (h.disp == -1) {
						Utils.InformarNumero((num) => {
							if (num == -1) return;
							if(EmitirRifaCentenaAct.Currentx.Aposta.ContemCentena((int)num))
							{
								EmitirRifaCentenaAct.Currentx.Aposta.SelecionarCentenaDouble((int)num);
							}
							else
							{
								EmitirRifaCentenaAct.Currentx.Aposta.SelecionarCentena((int)num);
							}
						}, EmitirRifaCentenaAct.Currentx, "Informe a Centena Desejada", 0, 0, 999, (num) => {
							var bonus = Contexto.Ctx;
							var tipo = BelroVan.Pcl.Dto.TipoAposta.ENTipo.RC;
							var ei = EmitirRifaCentenaAct.Currentx.Aposta.Extracoes;
							var nums = new List<int>() { (int)num };
							return bonus.ValidarNumerosDisponiveisEmTodasAsExtracoes(tipo, ei, nums);
						});
						return;
					}
					EmitirRifaCentenaAct.Currentx.Aposta.SelecionarCentena (h.disp);
				};
				holder.vborder = cview.FindViewById<Android.Views.View> (Resource.Id.vborder);
				holder.tvfator = cview.FindViewById<GTextView> (Resource.Id.tvfator);
				holder.tvcentena = cview.FindViewById<GTextView> (Resource.Id.tvcentena);
				// A long press on a number cell calls SelecionarCentenaDouble; it does nothing on
				// the "+" cell.
				holder.llroot.LongClick += (object sender, Android.Views.View.LongClickEventArgs e) => {
					var h = GetViewHolder(cview);
					if (h.disp != -1)
						EmitirRifaCentenaAct.Currentx.Aposta.SelecionarCentenaDouble (h.disp);
				};
			}

			if (disp == -1) {
				holder.tvcentena.Text = "+";
				holder.tvcentena.TextSize = 22;
				holder.tvfator.Visibility = ViewStates.Gone;
				holder.vborder.SetBackgroundResource (Resource.Drawable.background_ne);
				holder.tvcentena.SetTextColor (EmitirRifaMilharAct.CorForeNaoSelecionada);
			} else {
				// Format "000" pads to three digits, so 7 shows as "007".
				holder.tvcentena.Text = disp.ToString ("000");
				var repsx = EmitirRifaCentenaAct.Currentx.Aposta.QuantidadeCentena(disp);
				// The badge shows only for repeats, so a count of 3 shows "3x" and a count of 1
				// shows just the highlight.
				holder.tvfator.Visibility = Utils.ViewStateTrueVisibleFalseGone (repsx > 1);
				holder.tvcentena.TextSize = 16;
				if (EmitirRifaCentenaAct.Currentx.Aposta != null && repsx > 0) {
					holder.vborder.SetBackgroundResource (Resource.Drawable.background_e);
					holder.tvcentena.SetTextColor (EmitirRifaCentenaAct.CorForeSelecionada);
					holder.tvfator.Text = repsx.ToString () + "x";
				} else {
					holder.vborder.SetBackgroundResource (Resource.Drawable.background_ne);
					holder.tvcentena.SetTextColor (EmitirRifaCentenaAct.CorForeNaoSelecionada);
				}
			}
			// Storing the holder lets recycled views and their click handlers find the current
			// disp.
			cview.Tag = holder;
			return cview;
		}
	}
}
