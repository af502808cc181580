/*
 * Ties a button to a dialog for picking agencies from a list. The two factory methods set single
 * or multiple mode and the minimum and maximum counts, seed the committed Selecionados, and hook
 * Show to the button's Click. Show builds an AgenciaPickerAdp that keeps its own working copy of
 * the selection. OK checks that copy against qtmin and qtmax, copies it into Selecionados and
 * relabels the button; Cancel drops it. GetIn turns the committed selection into an In clause
 * built from AgenciaId values.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Util;
using Android.Graphics;

using System.Timers;
using Android.Views.InputMethods;
using Android.Views;
using Android.Widget;
using Newtonsoft.Json;
using System.Net.Http;
using Java.Util;
using Android.Text;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
	public class AgenciaPicker
	{
		private GActivity act;
		private Button b;
		/// <summary>
		/// qtmin and qtmax bound the selection size, and -1 turns a bound off. Multiple mode
		/// defaults to 0 and -1 (no bounds); single mode uses 0 or 1 and 1.
		/// </summary>
		private bool multip;
		private int qtmin;
		private int qtmax;
		private string lab;
		private AgenciaPickerAdp teadp;

		public List<AgenciaBaseWorkForceII> Itens = new List<AgenciaBaseWorkForceII>();
		public List<AgenciaBaseWorkForceII> Selecionados = new List<AgenciaBaseWorkForceII>();

		/// <summary>
		/// Raised from the dialog's DismissEvent, so it fires after OK and after Cancel alike.
		/// Listeners must read Selecionados to tell the two apart.
		/// </summary>
		public event PickerClosedEventHandler PickerClosed;

		public delegate void PickerClosedEventHandler(object sender, EventArgs v);

		public AgenciaPicker()
		{
		}

		public static AgenciaPicker CreateAgenciaPickerMultiple(GActivity act, Button b, bool todosdef,
				List<AgenciaBaseWorkForceII> itens, int qtmin = 0, int qtmax = -1, string labx = "Selecionar Agências")
		{
			AgenciaPicker r = new AgenciaPicker();
			r.act = act;
			r.b = b;
			r.multip = true;
			r.qtmin = qtmin;
			r.qtmax = qtmax;
			r.lab = labx;
			r.Itens = itens;
			if (todosdef)
				r.Selecionados.AddRange(r.Itens);
			r.SetLabel();
			r.b.Click += (object s, EventArgs e) =>
			{
				r.Show();
			};
			return r;
		}

		public static AgenciaPicker CreateAgenciaPickerSingle(GActivity act, Button b, bool mandatorio,
				List<AgenciaBaseWorkForceII> itens, AgenciaBaseWorkForceII defd = null, string labx = "Selecionar Agência")
		{
			AgenciaPicker r = new AgenciaPicker();
			r.act = act;
			r.b = b;
			r.multip = false;
			// A mandatory single picker needs exactly one agency; otherwise zero or one is
			// accepted.
			r.qtmin = mandatorio ? 1 : 0;
			r.qtmax = 1;
			r.lab = labx;
			r.Itens = itens;
			// defd is added as given. The adapter matches by AgenciaId, so a list item with the
			// same Id shows as ticked.
			if (defd != null)
				r.Selecionados.Add(defd);
			r.SetLabel();
			r.b.Click += (object s, EventArgs e) =>
			{
				r.Show();
			};
			return r;
		}

		public void ValidarSelecao()
		{
			// Validates the committed selection, whether or not a dialog was ever opened.
			ValidarLista(Selecionados);
		}

		private void ValidarLista(List<AgenciaBaseWorkForceII> sel)
		{
			// For example, qtmin 2 with one selected throws "Selecione ao menos 2 Agências.";
			// qtmax 1 with two selected throws the singular "no máximo 1 Agência.".
			if (qtmin != -1 && sel.Count < qtmin)
				throw new Exception("Selecione ao menos " + qtmin + (qtmin == 1 ? " Agência." : " Agências."));
			if (qtmax != -1 && sel.Count > qtmax)
				throw new Exception("Selecione no máximo " + qtmax + (qtmax == 1 ? " Agência." : " Agências."));
		}

		private void Show()
		{
			GDialog gd = new GDialog(act);
			var v = act.LayoutInflater.Inflate(Resource.Layout.SelectorFull, null);

			ListView ltipos = v.FindViewById<ListView>(Resource.Id.lvbets); //lista de opcoes

			var bsel = v.FindViewById<Button>(Resource.Id.ok);
			var bcanc = v.FindViewById<Button>(Resource.Id.cancelar);
			// The adapter copies Selecionados into its own list. Toggling rows changes only that
			// copy until OK commits it, so Cancel leaves the committed selection untouched.
			teadp = new AgenciaPickerAdp(act, Itens, multip, Selecionados,
				v.FindViewById<LinearLayout>(Resource.Id.llauxsel),
				v.FindViewById<ImageView>(Resource.Id.ivtodos),
				v.FindViewById<ImageView>(Resource.Id.ivnenhum),
				bsel);
			ltipos.Adapter = teadp;

			bsel.Click += (object s, EventArgs e) =>
			{
				try
				{
					// A failed check shows the message as a toast and returns early, keeping the
					// dialog open with the working selection intact.
					ValidarLista(teadp.Selecionados);
				}
				catch (Exception e2)
				{
					GToast.Show(e2.Message, true, ToastLength.Short);
					return;
				}
				// Clear plus AddRange keeps the same list object, so any caller holding a
				// reference to Selecionados sees the change.
				Selecionados.Clear();
				Selecionados.AddRange(teadp.Selecionados);
				SetLabel();
				gd.Dismiss();
			};

			bcanc.Click += (object s2, EventArgs e3) =>
			{
				gd.Dismiss();
			};

			gd.SetContentView(v);
			gd.Show(GravityFlags.Center, -1, 20, -1, -1);
			// Hooked after Show, yet it still covers every later dismissal: OK, Cancel, or any
			// other close.
			gd.DismissEvent += (s, e) =>
			{
				if (this.PickerClosed != null)
					this.PickerClosed(this, new EventArgs());
			};
		}

		private void SetLabel()
		{
			// For example, with 5 items: none selected shows lab, 1 shows its Nome, 5 show
			// "Todas", and 3 show "3 Agências".
			if (Selecionados.Count == 0)
				b.Text = lab;
			else if (Selecionados.Count == 1)
				b.Text = Selecionados[0].Nome;
			else if (TodosSelecionados())
				b.Text = "Todas";
			else
				b.Text = Selecionados.Count + " Agências";
		}

		#region acesso

		public bool TodosSelecionados()
		{
			// Compares counts only and returns false for an empty list, so an empty picker never
			// counts as "all".
			return Selecionados.Count() == Itens.Count() && Itens.Count() > 0;
		}

		public string GetIn(bool todosvazio, string campo, bool and = true)
		{
			if (todosvazio && TodosSelecionados())
				return "";

			string sql = "";
			foreach (var s in Selecionados)
			{
				sql += (sql == "" ? "" : ",") + s.AgenciaId;
			}
			if (sql == "")
				sql = "-1";

			return (and ? " And " : "") + campo + " In ( " + sql + " ) ";
		}
		#endregion
	}

	public class AgenciaPickerAdp : BaseAdapter<AgenciaBaseWorkForceII>
	{
		private GActivity Act;
		public List<AgenciaBaseWorkForceII> Itens = new List<AgenciaBaseWorkForceII>();
		public List<AgenciaBaseWorkForceII> Selecionados = new List<AgenciaBaseWorkForceII>();
		private bool mult;
		private LinearLayout llaux;
		private ImageView ivtodos;
		private ImageView ivnenhum;
		private Button btok;

		public AgenciaPickerAdp(GActivity actm, List<AgenciaBaseWorkForceII> itens, bool multiple,
				List<AgenciaBaseWorkForceII> sels = null, LinearLayout llauxx = null,
				ImageView ivtodos = null, ImageView ivnenhum = null, Button btok = null)
		{
			this.Act = actm;
			this.Itens = itens;
			mult = multiple;
			llaux = llauxx;
			this.ivtodos = ivtodos;
			this.ivnenhum = ivnenhum;
			this.btok = btok;

			// The helper panel with the all and none icons is shown only in multiple mode.
			if (llaux != null)
				llaux.Visibility = Utils.ViewStateTrueVisibleFalseGone(multiple);
			if (this.ivtodos != null)
			{
				ivtodos.Click += (s, e) =>
				{
					Selecionados.Clear();
					Selecionados.AddRange(this.Itens);
					Mudou();
				};
			}
			if (this.ivnenhum != null)
			{
				ivnenhum.Click += (s, e) =>
				{
					Selecionados.Clear();
					Mudou();
				};
			}
			if (sels != null)
				Selecionados.AddRange(sels);
			// Running Mudou here sets the all and none icons to match the starting selection
			// before the list first draws.
			Mudou();
		}

		public override long GetItemId(int position)
		{
			return position;
		}

		public override AgenciaBaseWorkForceII this[int position]
		{
			get { return Itens[position]; }
		}

		public override int Count
		{
			get { return Itens.Count; }
		}

		private ViewHolder GetViewHolder(View v)
		{
			return v.Tag as ViewHolder;
		}

		public override Android.Views.View GetView(int position, Android.Views.View view, Android.Views.ViewGroup parent)
		{
			var d = Itens[position];
			bool isnew = view == null;
			// Recycled views reuse the ViewHolder stored in Tag; only new views inflate the layout
			// and attach the click handler.
			var f = isnew ? new ViewHolder() : GetViewHolder(view);
			f.disp = d;
			if (isnew)
			{
				view = Act.LayoutInflater.Inflate(Resource.Layout.AgenciaPickerItem, null);
				f.llroot = view.FindViewById<LinearLayout>(Resource.Id.llroot);
				f.llroot.Click += (s, e) =>
				{
					// The handler reads disp from the view's current Tag, not from d. A recycled
					// view later shows other items, and d would still point at the first one.
					var ff = GetViewHolder(view).disp;
					if (Selecionado(ff))
						Selecionados.Remove(ff);
					else
					{
						// In single mode a tap replaces the selection and then clicks OK, so one
						// tap validates and commits. Tapping the already selected row clears it,
						// and a mandatory picker then rejects the empty selection.
						if (!mult)
							Selecionados.Clear();
						Selecionados.Add(ff);
					}
					Mudou();
					if (!mult && btok != null)
						btok.PerformClick();
				};
				f.ivsel = view.FindViewById<ImageView>(Resource.Id.ivsel);
				f.tvnome = view.FindViewById<TextView>(Resource.Id.tvnome);
				f.tvid = view.FindViewById<TextView>(Resource.Id.tvid);
			}
			if (Selecionado(d))
				f.ivsel.SetImageResource(Resource.Drawable.cselsim);
			else
				f.ivsel.SetImageResource(Resource.Drawable.cselnao);

			f.tvnome.Text = d.Nome;
			f.tvid.Text = d.AgenciaId.ToString();
			view.Tag = f;
			return view;
		}

		private bool Selecionado(AgenciaBaseWorkForceII s)
		{
			// Membership is by AgenciaId, not by reference, so equal-Id objects from different
			// lists count as the same agency.
			return Selecionados.FirstOrDefault(x => x.AgenciaId == s.AgenciaId) != null;
		}

		public event SelecionadosChangedEventHandler SelecionadosChanged;

		public delegate void SelecionadosChangedEventHandler(object sender, EventArgs v);

		private void Mudou()
		{
			NotifyDataSetChanged();
			if (this.SelecionadosChanged != null)
				SelecionadosChanged(this, new EventArgs());
			if (ivtodos != null)
				ivtodos.Visibility = Utils.ViewStateTrueVisibleFalseGone(Itens.Count != Selecionados.Count);
			if (ivnenhum != null)
				ivnenhum.Visibility = Utils.ViewStateTrueVisibleFalseGone(Selecionados.Count != 0);
		}

		/// <summary>
		/// Derives from Java.Lang.Object because View.Tag only holds Java objects.
		/// </summary>
		private class ViewHolder : Java.Lang.Object
		{
			public AgenciaBaseWorkForceII disp = null;
			public LinearLayout llroot = null;
			public ImageView ivsel = null;
			public TextView tvnome = null;
			public TextView tvid = null;
		}
	}
}
