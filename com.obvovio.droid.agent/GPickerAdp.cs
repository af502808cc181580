/*
 * Drives the tick-list rows of picker dialogs for bet statuses, draw types and sales routes. The
 * base adapter copies the caller's selection into Selecionados and toggles entries by the key each
 * subclass returns. After every change it calls Mudou, which redraws the rows and shows or hides
 * the select-all and select-none icons. In single mode a row tap also clicks the OK button passed
 * in.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// List adapter of the picker dialogs: it keeps its own copy of the selection while the dialog
	/// is open and updates the tick icons and the select-all and select-none buttons. Items match
	/// by the key the subclass gives, and the row shows the subclass's label.
	/// </summary>
	public abstract class GPickerAdp<T> : BaseAdapter<T>
	{
		private GActivity Act;
		public List<T> Itens = new List<T>();
		/// <summary>
		/// A list of the adapter's own, filled from sels in the constructor, so ticking rows never
		/// alters the caller's list.
		/// </summary>
		public List<T> Selecionados = new List<T>();
		private bool mult;
		private ImageView ivtodos;
		private ImageView ivnenhum;
		private Button btok;

		/// <summary>
		/// llaux, ivtodos, ivnenhum and btok may each be null, and the step that uses them is then
		/// skipped. llaux shows only in multiple mode. The closing Mudou call sets the first icon
		/// state from sels.
		/// </summary>
		protected GPickerAdp(GActivity act, List<T> itens, bool multiple, List<T> sels, LinearLayout llaux, ImageView ivtodos, ImageView ivnenhum, Button btok)
		{
			Act = act;
			Itens = itens;
			mult = multiple;
			this.ivtodos = ivtodos;
			this.ivnenhum = ivnenhum;
			this.btok = btok;
			if (llaux != null) llaux.Visibility = Utils.ViewStateTrueVisibleFalseGone(multiple);
			// Select-all copies every item, so the two counts match and Mudou hides this icon and
			// shows select-none.
			if (this.ivtodos != null) ivtodos.Click += (s, e) =>
			{
				Selecionados.Clear();
				Selecionados.AddRange(Itens);
				Mudou();
			};
			if (this.ivnenhum != null) ivnenhum.Click += (s, e) =>
			{
				Selecionados.Clear();
				Mudou();
			};
			if (sels != null) Selecionados.AddRange(sels);
			Mudou();
		}

		/// <summary>
		/// Chave decides equality: two objects with the same key count as one choice, and a removal
		/// drops every entry with that key.
		/// </summary>
		protected abstract string Chave(T item);
		protected abstract string Label(T item);

		public override long GetItemId(int position)
		{
			return position;
		}
		public override T this[int position]
		{
			get { return Itens[position]; }
		}
		public override int Count
		{
			get { return Itens.Count; }
		}
		class ViewHolder : Java.Lang.Object
		{
			public T disp;
			public LinearLayout llroot;
			public ImageView ivsel;
			public TextView tvnome;
		}
		private ViewHolder GetViewHolder(View v)
		{
			return v.Tag as ViewHolder;
		}
		public override View GetView(int position, View cview, ViewGroup parent)
		{
			var desc = Itens[position];
			var cria = cview == null;
			var h = cria ? new ViewHolder() : GetViewHolder(cview);
			h.disp = desc;
			if (cria)
			{
				cview = Act.LayoutInflater.Inflate(Resource.Layout.modaldgtorneioeventoitem, null);
				h.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
				// The handler is attached once per inflated view and reads the item from the
				// view's tag at tap time, so a recycled row toggles the item it now shows.
				h.llroot.Click += (s, e) =>
				{
					var ss = GetViewHolder(cview).disp;
					if (Selecionado(ss))
					{
						Selecionados.RemoveAll(x => Chave(x) == Chave(ss));
					}
					else
					{
						// In single mode a tap replaces the previous choice and confirms at once.
						if (!mult) Selecionados.Clear();
						Selecionados.Add(ss);
					}
					Mudou();
					// This runs after either branch, so in single mode tapping the row already
					// ticked removes it and still clicks OK with an empty selection.
					if (!mult && btok != null) btok.PerformClick();
				};
				h.ivsel = cview.FindViewById<ImageView>(Resource.Id.ivsel);
				h.tvnome = cview.FindViewById<TextView>(Resource.Id.tvnome);
			}
			h.ivsel.SetImageResource(Selecionado(desc) ? Resource.Drawable.button_checked : Resource.Drawable.button_unchecked);
			h.tvnome.Text = Label(desc);
			cview.Tag = h;
			return cview;
		}
		private bool Selecionado(T s)
		{
			return Selecionados.Any(x => Chave(x) == Chave(s));
		}
		private void Mudou()
		{
			NotifyDataSetChanged();
			// Select-all shows while the counts differ and select-none while anything is chosen:
			// with 4 items and 4 chosen only select-none shows, with none chosen only select-all.
			if (ivtodos != null) ivtodos.Visibility = Utils.ViewStateTrueVisibleFalseGone(Itens.Count != Selecionados.Count);
			if (ivnenhum != null) ivnenhum.Visibility = Utils.ViewStateTrueVisibleFalseGone(Selecionados.Count != 0);
		}
	}

	/// <summary>
	/// Rows of the bet-status picker; the items are the descriptive status names.
	/// </summary>
	public class StatusApostaAdp : GPickerAdp<string>
	{
		public StatusApostaAdp(GActivity act, List<string> itens, bool multiple, List<string> sels, LinearLayout llaux, ImageView ivtodos, ImageView ivnenhum, Button btok) : base(act, itens, multiple, sels, llaux, ivtodos, ivnenhum, btok)
		{
		}
		protected override string Chave(string item) { return item; }
		protected override string Label(string item) { return item; }
	}

	/// <summary>
	/// Rows of the draw-type picker.
	/// </summary>
	public class TipoExtracaoAdp : GPickerAdp<Extracao.ENTipo>
	{
		public TipoExtracaoAdp(GActivity act, List<Extracao.ENTipo> itens, bool multiple, List<Extracao.ENTipo> sels, LinearLayout llaux, ImageView ivtodos, ImageView ivnenhum, Button btok) : base(act, itens, multiple, sels, llaux, ivtodos, ivnenhum, btok)
		{
		}
		/// <summary>
		/// Draw types match by their enum name, and the label is that name passed through
		/// Capitalize.
		/// </summary>
		protected override string Chave(Extracao.ENTipo item) { return item.ToString(); }
		protected override string Label(Extracao.ENTipo item) { return item.ToString().Capitalize(); }
	}

	/// <summary>
	/// Rows of the sales-route picker, matched by RoteiroId.
	/// </summary>
	public class RoteiroPickerAdp : GPickerAdp<RoteiroWorkForce>
	{
		public RoteiroPickerAdp(GActivity act, List<RoteiroWorkForce> itens, bool multiple, List<RoteiroWorkForce> sels, LinearLayout llaux, ImageView ivtodos, ImageView ivnenhum, Button btok) : base(act, itens, multiple, sels, llaux, ivtodos, ivnenhum, btok)
		{
		}
		/// <summary>
		/// Routes match by RoteiroId, so a preselected object with the same id ticks the listed
		/// route even when it is a different instance.
		/// </summary>
		protected override string Chave(RoteiroWorkForce item) { return item.RoteiroId.ToString(); }
		protected override string Label(RoteiroWorkForce item) { return item.Nome; }
	}
}
