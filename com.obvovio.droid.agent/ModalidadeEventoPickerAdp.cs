/*
 * Adapter for a list of ModalidadeEvento items that can be picked either singly or in multiple
 * mode. The current choice lives in Selecionados and is matched by MI. Every change goes through
 * Mudou, which redraws the rows, raises SelecionadosChanged and shows or hides the optional
 * select-all and select-none icons. In single mode a tap replaces the choice and clicks the
 * supplied OK button.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Util;
using Android.Views;
using Android.Widget;

using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
	public class ModalidadeEventoPickerAdp : BaseAdapter<ModalidadeEvento>
	{
		GActivity Act;
		public List<ModalidadeEvento> Itens = new List<ModalidadeEvento> ();
		/// <summary>
		/// Can be seeded from sels. Membership is decided by MI rather than by object identity.
		/// </summary>
		public List<ModalidadeEvento> Selecionados = new List<ModalidadeEvento> ();

		bool mult = false;

		public ModalidadeEventoPickerAdp (GActivity actm, List<ModalidadeEvento> itens, bool multiple, List<ModalidadeEvento> sels = null, LinearLayout llauxx = null, ImageView ivtodos = null, ImageView ivnenhum = null, Button btok = null)
		{
			Act = actm;
			Itens = itens;
			mult = multiple;

			llaux = llauxx;
			this.ivtodos = ivtodos;
			this.ivnenhum = ivnenhum;
			this.btok = btok;

			// The auxiliary layout holding the select-all and select-none controls is shown only
			// in multiple mode.
			if(llaux != null)
			{
				llaux.Visibility = Utils.ViewStateTrueVisibleFalseGone(multiple);
			}

			if(this.ivtodos != null)
			{
				ivtodos.Click += (s, e) => 
				{
					Selecionados.Clear();
					Selecionados.AddRange(Itens);
					Mudou();
				};
			}

			if(this.ivnenhum != null)
			{
				ivnenhum.Click += (s, e) =>
				{						
					Selecionados.Clear();
					Mudou();
				};
			}

			if(sels != null)
			{
				Selecionados.AddRange(sels);
			}

			// Runs once at the end so that the icons and rows match the starting selection.
			Mudou();
		}

		public override long GetItemId (int position)
		{
			return position;
		}

		public override ModalidadeEvento this [int position] {
			get {
				return Itens [position];
			}
		}

		public override int Count {
			get {
				return Itens.Count;
			}
		}

		ViewHolder GetViewHolder(View v)
		{
			return v.Tag as ViewHolder;
		}

		public override View GetView (int position, View cview, ViewGroup parent)
		{
			ModalidadeEvento disp = Itens[position];
			bool novo = cview == null;

			// Recycled rows reuse the holder stored in their Tag. Setting disp on every call lets
			// the row's click handler see the item currently shown.
			ViewHolder holder = novo ? new ViewHolder() : GetViewHolder (cview);
			holder.disp = disp;

			if (novo) {
				cview = Act.LayoutInflater.Inflate(Resource.Layout.lt_modalevento_picker_item,
						null);

				holder.llroot = (LinearLayout) cview.FindViewById(Resource.Id.llroot);
				holder.llroot.Click += (s, e) => 
				{
					// The item is read from the row's holder when the tap happens, because a
					// recycled row may now show a different item than the one it was created for.
					ModalidadeEvento ms = GetViewHolder (cview).disp;

					if(Selecionado(ms))
					{
						Selecionados.Remove(ms);			
					}
					else
					{
						// In single mode the selection is cleared first, so it never holds more
						// than one item.
						if(!mult) Selecionados.Clear();

						Selecionados.Add(ms);		
					}		
					Mudou();

					if(!mult)
					{
						// In single mode a tap confirms the choice straight away through the OK
						// button.
						if(btok != null) btok.PerformClick();		
					}					
				};


				holder.ivsel = (ImageView) cview.FindViewById(Resource.Id.ivsel);

				holder.tvnome = (TextView) cview.FindViewById(Resource.Id.tvnome);
			}

			if(Selecionado(disp))
			{
				holder.ivsel.SetImageResource(Resource.Drawable.select_chk);
			}
			else
			{
				holder.ivsel.SetImageResource(Resource.Drawable.select_chkn);
			}

			holder.tvnome.Text = disp.No;

			cview.Tag = holder;

			return cview;
		}

		bool Selecionado(ModalidadeEvento s)
		{
			// Matches by MI, so a different object with the same MI counts as selected.
			return Selecionados.FirstOrDefault(x => x.MI == s.MI) != null;
		}

		public delegate void SelecionadosChangedEventHandler (object sender, EventArgs v);

		public event SelecionadosChangedEventHandler SelecionadosChanged;

		private void Mudou()
		{
			NotifyDataSetChanged();

			if(SelecionadosChanged != null)
			{
				SelecionadosChanged(this, new EventArgs());
			}

			// With 5 items all selected, the select-all icon hides. With none selected, the
			// select-none icon hides.
			if(ivtodos != null) ivtodos.Visibility = Utils.ViewStateTrueVisibleFalseGone(Itens.Count != Selecionados.Count);
			if(ivnenhum != null) ivnenhum.Visibility = Utils.ViewStateTrueVisibleFalseGone(Selecionados.Count != 0);
		}

		LinearLayout llaux;
		ImageView ivtodos;
		ImageView ivnenhum;
		Button btok;

		class ViewHolder : Java.Lang.Object
		{
			public ModalidadeEvento disp;
			public LinearLayout llroot;
			public ImageView ivsel;
			public TextView tvnome;
		}
	}
}
