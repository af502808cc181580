/*
 * A button-backed picker lets the user choose one or several `ExtracaoInfo` items. A factory wires
 * the button's click to `Show`, which opens a dialog backed by `ExtracaoPickerAdp`. The adapter
 * edits its own copy of the selection. OK checks that copy against `qtmin`/`qtmax`, copies it back
 * into `Selecionadas` and relabels the button, while the close button drops the edits. `GetIn`
 * turns the confirmed selection into an `In ( ... )` filter fragment, and `PickerClosed` fires
 * whenever the dialog goes away.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.App;
using Android.Content;
using Android.Content.Res;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;
using Newtonsoft.Json;
using BelroVan.Pcl;
using Android.Text;
using Android.Views.InputMethods;
using Android.Telephony;


namespace com.obvovio.droid.agent
{
    public class ExtracaoPicker
	{
		GActivity actx;
		/// <summary>
		/// The adapter receives this same list reference on each `Show`, and `SetItens` swaps in a
		/// new list rather than filling this one.
		/// </summary>
		public List<ExtracaoInfo> Itensx = new List<ExtracaoInfo>();
		/// <summary>
		/// Holds the confirmed selection, which the button label and `GetIn` read. The dialog's
		/// edits reach it only through OK.
		/// </summary>
		public List<ExtracaoInfo> Selecionadas = new List<ExtracaoInfo>();
		Button b;
		bool multip;
		bool todasdef;
		/// <summary>
		/// Each bound is skipped in `ValidarLista` when it is -1, so a multiple picker created with
		/// the defaults accepts any count.
		/// </summary>
		int qtmin, qtmax;
		int resid;
		/// <summary>
		/// Rebuilt on every `Show`, so each opening starts from the current confirmed selection.
		/// </summary>
		ExtracaoPickerAdp eadp;

		/// <summary>
		/// A qtmax of -1 means no upper limit. Itensx is still empty here, so todasdef selects the
		/// items when SetItens brings them.
		/// </summary>
		public static ExtracaoPicker CreateExtracaoPickerMultiple(GActivity actx, Button b, bool todasdef, int qtmin = 0, int qtmax = -1, int resid = Resource.Drawable.drawer_calendario)
		{
			ExtracaoPicker r = new ExtracaoPicker();
			r.resid = resid;
			r.actx = actx;
			r.b = b;
			r.multip = true;
			r.todasdef = todasdef;
			r.qtmin = qtmin;
			r.qtmax = qtmax;
			r.Itensx = new List<ExtracaoInfo>();

			if (todasdef)
			{
				r.Selecionadas.AddRange(r.Itensx);
			}

			r.SetLabel();
			r.b.Click += (s3, e4) => { r.Show(); };
			return r;
		}

		/// <summary>
		/// Replaces the item list. Selecionadas is left alone unless todasdef was set, in which case
		/// every item is selected. The label reads "Todas" only when the counts match.
		/// </summary>
		public void SetItens(List<ExtracaoInfo> itens)
		{
			this.Itensx = itens;
			if (todasdef) { Selecionadas.Clear(); Selecionadas.AddRange(itens); }
			SetLabel();
		}

		

		/// <summary>
		/// When `mandatorio` is set, `qtmin` becomes 1, so confirming with nothing selected is
		/// refused. `qtmax` of 1 combined with the adapter's single mode keeps the selection to at
		/// most one item.
		/// </summary>
		public static ExtracaoPicker CreateExtracaoPickerSingle(GActivity act, Button b, bool mandatorio)
		{
			ExtracaoPicker r = new ExtracaoPicker();
			r.actx = act;
			r.b = b;
			r.multip = false;
			r.qtmin = mandatorio ? 1 : 0;
			r.qtmax = 1;
			r.Itensx = new List<ExtracaoInfo>();
			r.SetLabel();

			r.b.Click += (s3, e4) => { r.Show(); };

			return r;
		}

		/// <summary>
		/// Checks the confirmed list, whether or not the dialog was ever opened.
		/// </summary>
		public void ValidarSelecao()
		{
			ValidarLista(Selecionadas);
		}

		private void ValidarLista(List<ExtracaoInfo> sel)
		{
			// For example, with `qtmin` 2 and one item selected, this throws "Selecione ao menos 2
			// extrações". The message is what `Show` displays as a toast.
			if (qtmin != -1 && sel.Count < qtmin) throw new Exception("Selecione ao menos " + qtmin.ToString() + (qtmin == 1 ? " extração." : " extrações"));
			if (qtmax != -1 && sel.Count > qtmax) throw new Exception("Selecione no máximo " + qtmax.ToString() + (qtmax == 1 ? " extração." : " extrações"));
		}

		public event PickerClosedEventHandler PickerClosed;
		public delegate void PickerClosedEventHandler(object sender, EventArgs v);

		private void Show()
		{
			GDialog gd = new GDialog(actx);
			var contentView = actx.LayoutInflater.Inflate(Resource.Layout.extracoespicker, null);

			var lv = contentView.FindViewById<ListView>(Resource.Id.lvpicker);
			var bok = contentView.FindViewById<Button>(Resource.Id.btok);
			var bvoltar = contentView.FindViewById<Button>(Resource.Id.btfechar);

			// The adapter copies `Selecionadas` into its own list, so selections made in the
			// dialog do not touch the picker until OK.
			eadp = new ExtracaoPickerAdp(actx, Itensx, multip, Selecionadas, contentView.FindViewById<LinearLayout>(Resource.Id.lltodasnenhuma), contentView.FindViewById<ImageView>(Resource.Id.ivtodas), contentView.FindViewById<ImageView>(Resource.Id.ivnenhum), bok, resid);

			lv.Adapter = eadp;

			contentView.FindViewById<Button>(Resource.Id.btok).Click += (s, e) =>
			{
				try
				{
					// Validation runs on the dialog's working copy. On failure, a toast shows the
					// message and the dialog stays open with the edits intact.
					ValidarLista(eadp.Selecionadas);
				}
				catch (Exception ex)
				{
					GToast.Show(ex.Message, true);
					return;
				}

				// The list is cleared and refilled rather than replaced, so any outside reference
				// to `Selecionadas` sees the new selection.
				Selecionadas.Clear();
				Selecionadas.AddRange(eadp.Selecionadas);
				SetLabel();
				gd.Dismiss();
			};

			contentView.FindViewById<Button>(Resource.Id.btfechar).Click += (s, e) =>
			{
				gd.Dismiss();
			};

			gd.SetContentView(contentView);
			gd.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(90), -1);
			// Attached after `Show`, this fires `PickerClosed` for every dismissal, whether by OK,
			// by close or otherwise.
			gd.DismissEvent += (s2, e2) => { PickerClosed?.Invoke(this, new EventArgs()); };
		}

		void SetLabel()
		{
			// The empty check comes first, so an empty selection reads "Nenhuma" even when there
			// are no items at all.
			if (Selecionadas.Count == 0)
			{
				b.Text = "Nenhuma";
				return;
			}
			if (TodasSelecionadas())
			{
				b.Text = "Todas";
				return;
			}
			string s = "";
			foreach (ExtracaoInfo dis in Selecionadas)
			{
				// Names are joined with commas and no spaces, each passed through `Capitalize`.
				s += (s == "" ? "" : ",") + dis.Nome.Capitalize();
			}
			b.Text = s;
		}
		public bool TodasSelecionadas()
		{
			// Compares only counts. For example, 3 items with 3 selected gives true. An empty item
			// list never counts as all selected.
			return Selecionadas.Count == Itensx.Count && Itensx.Count > 0;
		}

		/// <summary>
		/// For ids 4 and 7, `campo` "ExtracaoId" and `and` true, this returns " And ExtracaoId In (
		/// 4,7 ) ". With `todasvazio` set and every item selected, it returns "" so no filter
		/// applies.
		/// </summary>
		public string GetIn(bool todasvazio, string campo, bool and = true)
		{
			if (todasvazio && TodasSelecionadas())
			{
				return "";
			}

			string disps = "";
			foreach (ExtracaoInfo dis in Selecionadas)
			{
				disps += (disps == "" ? "" : ",") + dis.ExtracaoId.ToString();
			}

			// An empty selection becomes "-1", so the clause is still well formed.
			if (disps == "") { disps = "-1"; }
			return (and ? " And " : "") + campo + " In ( " + disps + " ) ";
		}

	}

	/// <summary>
	/// Supplies the picker dialog's rows. `Itens` is the caller's list reference, and
	/// `Selecionadas` is a private working copy that the rows toggle and the todas/nenhuma icons
	/// fill or clear.
	/// </summary>
	public class ExtracaoPickerAdp : BaseAdapter<ExtracaoInfo>
	{

		/// <summary>
		/// Derives from `Java.Lang.Object` so it can be stored in `View.Tag`, which is how recycled
		/// cells carry it.
		/// </summary>
		class ViewHolder : Java.Lang.Object
		{
			public ExtracaoInfo disp;
			public LinearLayout llroot;
			public ImageView ivsel;
			public ImageView iv;
			public TextView tvnome;
		}

		GActivity Act;
		public List<ExtracaoInfo> Itens = new List<ExtracaoInfo>();
		public List<ExtracaoInfo> Selecionadas = new List<ExtracaoInfo>();
		bool mult;
		LinearLayout llaux;
		ImageView ivtodas;
		ImageView ivnenhuma;
		Button btok;
		int residz;

		public event SelecionadosChangedEventHandler SelecionadosChanged;
		public delegate void SelecionadosChangedEventHandler(object sender, EventArgs v);

		public ExtracaoPickerAdp(GActivity actm, List<ExtracaoInfo> itens, bool multiple, List<ExtracaoInfo> sels = null, LinearLayout llauxx = null, ImageView ivtodos = null, ImageView ivnenhum = null, Button btok = null, int resid = Resource.Drawable.drawer_camera_angular)
		{
			Act = actm;
			this.Itens = itens;
			mult = multiple;
			this.llaux = llauxx;
			this.ivtodas = ivtodos;
			this.ivnenhuma = ivnenhum;
			this.btok = btok;
			this.residz = resid;

			// The select-all/none row is shown only in multiple mode.
			if (llaux != null) llaux.Visibility = Utils.ViewStateTrueVisibleFalseGone(multiple);
			if (ivtodas != null)
			{
				ivtodos.Click += (s, e) =>
				{
					Selecionadas.Clear();
					Selecionadas.AddRange(this.Itens);
					Mudou();
				};

			}
			if (ivnenhuma != null)
			{
				ivnenhum.Click += (s, e) =>
				{
					Selecionadas.Clear();
					Mudou();
				};
			}

			if (sels != null)
			{
				Selecionadas.AddRange(sels);
			}

			// Runs once at the end so the todas/nenhuma icons start out matching the initial
			// selection.
			Mudou();
		}

		public override long GetItemId(int position)
		{
			return position;
		}

		public override ExtracaoInfo this[int position]
		{
			get { return Itens[position]; }
		}

		public override int Count
		{
			get { return Itens.Count; }
		}

		ViewHolder GetViewHolder(View v)
		{
			return v.Tag as ViewHolder;
		}

		public override View GetView(int position, View cview, ViewGroup parent)
		{
			var e = Itens[position];

			bool novacel = cview == null;


			// A recycled cell keeps its holder, and `disp` is updated on every bind so the click
			// handler, attached only when the cell is created, acts on the item the cell now
			// shows.
			var viewholder = (novacel ? new ViewHolder() : GetViewHolder(cview));
			viewholder.disp = e;

			if (novacel)
			{
				cview = Act.LayoutInflater.Inflate(Resource.Layout.extracoespickeritem, null);
				viewholder.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
				viewholder.llroot.Click += (s, e1) =>
				{
					// The holder is read from the cell at click time instead of capturing `e`,
					// because the cell may have been rebound to another item since it was created.
					ViewHolder viewh = GetViewHolder(cview);
					var perpct = viewh.disp;
					if (Selecionada(perpct))
					{
						Selecionadas.Remove(perpct);
					}
					else
					{
						// Single mode clears first, so at most one item is ever selected.
						if (!this.mult) { Selecionadas.Clear(); }
						Selecionadas.Add(perpct);
					}
					Mudou();
					// In single mode a tap confirms at once through OK, which validates and, if
					// valid, closes the dialog. Tapping the selected item removes it before
					// confirming.
					if (!mult && btok != null)
					{
						btok.PerformClick();
					}
				};


				viewholder.ivsel = cview.FindViewById<ImageView>(Resource.Id.ivsel);
				viewholder.iv = cview.FindViewById<ImageView>(Resource.Id.ivicone);
				viewholder.tvnome = cview.FindViewById<TextView>(Resource.Id.tvitempicker);
			}


			if (Selecionada(e))
			{
				viewholder.ivsel.SetImageResource(Resource.Drawable.checkbox);
			}
			else
			{
				viewholder.ivsel.SetImageResource(Resource.Drawable.checkbox_branco);
			}
			viewholder.tvnome.Text = e.Nome + " " + e.DataL.ToString("dd/MM/yy HH:mm");

			viewholder.iv.SetImageResource(residz);

			// Stored on each bind so that `GetViewHolder` and the click handler can find the
			// holder.
			cview.Tag = viewholder;
			return cview;
		}

		bool Selecionada(ExtracaoInfo s)
		{
			// Membership uses `ExtracaoInfo`'s `Equals` through `List.Contains`.
			return Selecionadas.Contains(s);
		}

		void Mudou()
		{

			NotifyDataSetChanged();

			if (SelecionadosChanged != null) { SelecionadosChanged(this, new EventArgs()); }

			// The "todas" icon hides once counts match, and the "nenhuma" icon hides when nothing
			// is selected.
			if (ivtodas != null) ivtodas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Itens.Count != Selecionadas.Count);
			if (ivnenhuma != null) ivnenhuma.Visibility = Utils.ViewStateTrueVisibleFalseGone(Selecionadas.Count != 0);

		}

	}
}
