using System;
using System.Collections.Generic;
using System.Linq;
using Android.Views;
using Android.Widget;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// Rows of the floating side menu: the visible entries only, each with icon and title. A tap
	/// runs the entry, which closes the menu dialog it was shown in.
	/// </summary>
	public class FloatLeftMenuAdp : BaseAdapter<GDispatcher>
	{
		private GActivity Act;
		public List<GDispatcher> Itens = new List<GDispatcher>();

		public FloatLeftMenuAdp(GActivity act, List<GDispatcher> itens)
		{
			Act = act;
			Itens = itens;
		}
		private List<GDispatcher> GetItensFilt()
		{
			try
			{
				return Itens.Where(x => (x.Visibility() == ViewStates.Visible)).ToList();
			}
			catch (Exception ex) { GToast.Show("03-" + ex.Message + " " + ex.StackTrace); }
			return new List<GDispatcher>();
		}
		public override long GetItemId(int position)
		{
			return position;
		}
		public override GDispatcher this[int position]
		{
			get { return GetItensFilt()[position]; }
		}
		public override int Count
		{
			get
			{
				return GetItensFilt().Count;
			}
		}
		class ViewHolder : Java.Lang.Object
		{
			public GDispatcher disp;
			public LinearLayout llroot;
			public ImageView iv;
			public TextView tvtitulo;
		}
		private ViewHolder GetViewHolder(View v)
		{
			return v.Tag as ViewHolder;
		}
		public override View GetView(int position, View cview, ViewGroup parent)
		{
			try
			{
				var desc = GetItensFilt()[position];
				var cria = cview == null;
				var h = cria ? new ViewHolder() : GetViewHolder(cview);
				h.disp = desc;
				if (cria)
				{
					cview = Act.LayoutInflater.Inflate(Resource.Layout.menupadrao_item, null);
					h.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
					h.llroot.Click += (s, e) =>
					{
						GetViewHolder(cview).disp.Executar();
					};
					h.iv = cview.FindViewById<ImageView>(Resource.Id.iv);
					h.tvtitulo = cview.FindViewById<TextView>(Resource.Id.tvtitulo);
				}
				h.tvtitulo.Text = desc.Titulo;
				h.iv.Visibility = ViewStates.Gone;
				if (desc.Icone != 0)
				{
					h.iv.SetImageResource(desc.Icone);
					h.iv.Visibility = ViewStates.Visible;
				}
				cview.Tag = h;
			}
			catch (Exception ex) { GToast.Show("01-" + ex.Message + " " + ex.StackTrace); }
			return cview;
		}
	}

	/// <summary>
	/// The right-hand floating menu shows its entries the same way as the left one.
	/// </summary>
	public class FloatRightMenuAdp : FloatLeftMenuAdp
	{
		public FloatRightMenuAdp(GActivity act, List<GDispatcher> itens) : base(act, itens)
		{
		}
	}
}
