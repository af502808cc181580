// Stand-in for the Android host (Mono.Android), not the real one: adapters and adapter views (Android.Widget, AndroidX.ViewPager) as the app calls them.
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Content;
using Android.Util;
using Android.Views;

namespace Android.Widget
{
	public partial interface IAdapter
	{
		int Count { get; }
		Java.Lang.Object GetItem(int position);
		long GetItemId(int position);
		View GetView(int position, View convertView, ViewGroup parent);
	}
	public partial interface IListAdapter : IAdapter { }

	/// <summary>An adapter's item that is not a Java object, carried as one (its ToString is the item's).</summary>
	public sealed partial class HostItem : Java.Lang.Object
	{
		HostItem(object value) { Value = value; }
		public object Value { get; private set; }
		public override string ToString() => Value?.ToString();
		internal static Java.Lang.Object Wrap(object o) => o == null ? null : o as Java.Lang.Object ?? new HostItem(o);
	}
	public partial interface ISpinnerAdapter : IAdapter { }

	public abstract partial class BaseAdapter : Java.Lang.Object, IListAdapter, ISpinnerAdapter
	{
		public BaseAdapter() { }
		protected BaseAdapter(IntPtr javaReference, Android.Runtime.JniHandleOwnership transfer) { }
		public abstract int Count { get; }
		public abstract Java.Lang.Object GetItem(int position);
		public abstract long GetItemId(int position);
		public abstract View GetView(int position, View convertView, ViewGroup parent);

		internal readonly List<AdapterView> Observers = new List<AdapterView>();
		/// <summary>Tells every adapter view showing this adapter to rebuild its rows (at its next layout).</summary>
		public virtual void NotifyDataSetChanged() { foreach (var v in Observers.ToArray()) v.RequestRows(); }
	}

	public abstract partial class BaseAdapter<T> : BaseAdapter
	{
		public BaseAdapter() { }
		protected BaseAdapter(IntPtr javaReference, Android.Runtime.JniHandleOwnership transfer) : base(javaReference, transfer) { }
		public abstract T this[int position] { get; }
		public override Java.Lang.Object GetItem(int position) => HostItem.Wrap(this[position]);
	}

	/// <summary>A list of items shown with a layout whose TextView (the root, or the first one) gets each item's text.</summary>
	public partial class ArrayAdapter : BaseAdapter
	{
		readonly Context context;
		readonly int resource;
		readonly List<object> items;

		protected ArrayAdapter(Context context, int resource, List<object> items)
		{
			this.context = context; this.resource = resource; this.items = items;
		}

		public override int Count => items.Count;
		public override Java.Lang.Object GetItem(int position) => HostItem.Wrap(items[position]);
		public override long GetItemId(int position) => position;

		public override View GetView(int position, View convertView, ViewGroup parent)
		{
			var v = convertView ?? LayoutInflater.From(context).Inflate(resource, parent, false);
			TextView tv = v as TextView ?? FirstText(v);
			if (tv == null) throw new InvalidOperationException("ArrayAdapter requires the resource ID to be a TextView");
			tv.Text = items[position]?.ToString();
			return v;
		}
		static TextView FirstText(View v)
		{
			if (v is TextView t) return t;
			if (v is ViewGroup g) for (int i = 0; i < g.ChildCount; i++) { var r = FirstText(g.GetChildAt(i)); if (r != null) return r; }
			return null;
		}
	}

	public partial class ArrayAdapter<T> : ArrayAdapter
	{
		public ArrayAdapter(Context context, int resource, T[] objects) : base(context, resource, objects.Cast<object>().ToList()) { }
		public ArrayAdapter(Context context, int resource, IList<T> objects) : base(context, resource, objects.Cast<object>().ToList()) { }
	}

	/// <summary>
	/// A view that shows an adapter's items: when the adapter is set or its data changes it asks the adapter for the view
	/// of every position (at the next layout, i.e. posted to the UI thread, as Android lays out after the caller returns)
	/// and keeps those views as its children (position i is child i).
	/// </summary>
	public abstract partial class AdapterView : ViewGroup
	{
		public AdapterView(Context context) : base(context) { }
		public AdapterView(Context context, IAttributeSet attrs) : base(context, attrs) { }
		protected AdapterView(IntPtr javaReference, Android.Runtime.JniHandleOwnership transfer) : base(javaReference, transfer) { }

		IAdapter adapter;
		/// <summary>The adapter, of whatever kind this view takes.</summary>
		public IAdapter RawAdapter
		{
			get => adapter;
			set
			{
				(adapter as BaseAdapter)?.Observers.Remove(this);
				adapter = value;
				(adapter as BaseAdapter)?.Observers.Add(this);
				OnAdapterSet();
				RequestRows();
			}
		}
		internal virtual void OnAdapterSet() { }

		bool pending;
		internal void RequestRows()
		{
			if (pending) return;
			pending = true;
			Post(() => { if (pending) HostRefresh(); });
		}

		bool refreshing, again;
		/// <summary>Rebuilds the rows: GetView for every position, the old row at that position passed as convertView.</summary>
		public void HostRefresh()
		{
			pending = false;
			if (refreshing) { again = true; return; }
			refreshing = true;
			try
			{
				do
				{
					again = false;
					var old = new List<View>();
					for (int i = 0; i < ChildCount; i++) old.Add(GetChildAt(i));
					RemoveAllViews();
					int n = adapter?.Count ?? 0;
					for (int i = 0; i < n; i++)
					{
						var row = adapter.GetView(i, i < old.Count ? old[i] : null, this);
						if (row == null) row = new View(Context);
						(row.Parent as ViewGroup)?.RemoveView(row);
						AddView(row);
					}
					OnRowsBuilt();
				} while (again);
			}
			finally { refreshing = false; }
		}
		internal virtual void OnRowsBuilt() { }

		public int Count => adapter?.Count ?? 0;
		public long GetItemIdAtPosition(int position) => adapter == null || position < 0 || position >= adapter.Count ? long.MinValue : adapter.GetItemId(position);

		public event EventHandler<ItemClickEventArgs> ItemClick;
		public event EventHandler<ItemSelectedEventArgs> ItemSelected;
		public bool HasItemClickHandler => ItemClick != null;

		public virtual bool PerformItemClick(View view, int position, long id)
		{
			if (ItemClick == null) return false;
			ItemClick(this, new ItemClickEventArgs(this, view, position, id));
			return true;
		}
		protected void RaiseItemSelected(int position)
		{
			if (position >= 0) ItemSelected?.Invoke(this, new ItemSelectedEventArgs(this, GetChildAt(position), position, GetItemIdAtPosition(position)));
		}

		/// <summary>
		/// The device's tap on item <paramref name="position"/>: a spinner selects it; a list with an item-click handler
		/// gets PerformItemClick; otherwise the row (or its first view with a click handler) is clicked.
		/// </summary>
		public virtual bool HostSelectItem(int position)
		{
			var row = GetChildAt(position);
			if (row == null) return false;
			if (HasItemClickHandler) return PerformItemClick(row, position, GetItemIdAtPosition(position));
			return ClickFirst(row);
		}
		static bool ClickFirst(View v)
		{
			if (v.HasClickHandler && v.Enabled) return v.PerformClick();
			if (v is ViewGroup g) for (int i = 0; i < g.ChildCount; i++) if (g.GetChildAt(i).Visibility == ViewStates.Visible && ClickFirst(g.GetChildAt(i))) return true;
			return false;
		}

		public int SelectedItemPosition { get; protected set; } = -1;
		public virtual void SetSelection(int position) { SelectedItemPosition = position; }

		public partial class ItemClickEventArgs : EventArgs
		{
			public ItemClickEventArgs(AdapterView parent, View view, int position, long id) { Parent = parent; View = view; Position = position; Id = id; }
			public AdapterView Parent { get; private set; }
			public View View { get; private set; }
			public int Position { get; private set; }
			public long Id { get; private set; }
		}
		public partial class ItemSelectedEventArgs : EventArgs
		{
			public ItemSelectedEventArgs(AdapterView parent, View view, int position, long id) { Parent = parent; View = view; Position = position; Id = id; }
			public AdapterView Parent { get; private set; }
			public View View { get; private set; }
			public int Position { get; private set; }
			public long Id { get; private set; }
		}
	}

	public abstract partial class AbsListView : AdapterView
	{
		public AbsListView(Context context) : base(context) { }
		public AbsListView(Context context, IAttributeSet attrs) : base(context, attrs) { }
		public virtual IListAdapter Adapter { get => RawAdapter as IListAdapter; set => RawAdapter = value; }
	}

	public partial class ListView : AbsListView
	{
		public ListView(Context context) : base(context) { }
		public ListView(Context context, IAttributeSet attrs) : base(context, attrs) { }
	}

	public partial class ExpandableListView : ListView
	{
		public ExpandableListView(Context context) : base(context) { }
		public ExpandableListView(Context context, IAttributeSet attrs) : base(context, attrs) { }
	}

	public partial class GridView : AbsListView
	{
		public GridView(Context context) : base(context) { }
		public GridView(Context context, IAttributeSet attrs) : base(context, attrs) { }
	}

	public abstract partial class AbsSpinner : AdapterView
	{
		public AbsSpinner(Context context) : base(context) { }
		public AbsSpinner(Context context, IAttributeSet attrs) : base(context, attrs) { }
		public virtual ISpinnerAdapter Adapter { get => RawAdapter as ISpinnerAdapter; set => RawAdapter = value; }
	}

	/// <summary>Shows one selected item; its rows are the choices. Selecting (also the first item when the adapter is set) raises ItemSelected from the UI queue, as Android does after layout.</summary>
	public partial class Spinner : AbsSpinner
	{
		public Spinner(Context context) : base(context) { }
		public Spinner(Context context, IAttributeSet attrs) : base(context, attrs) { }
		int notified = -1;
		internal override void OnAdapterSet() { SelectedItemPosition = -1; notified = -1; }
		internal override void OnRowsBuilt()
		{
			if (SelectedItemPosition >= Count) SelectedItemPosition = Count - 1;
			if (SelectedItemPosition < 0 && Count > 0) SelectedItemPosition = 0;
			ScheduleNotify();
		}
		public override void SetSelection(int position)
		{
			SelectedItemPosition = position >= 0 && position < Count ? position : SelectedItemPosition;
			ScheduleNotify();
		}
		void ScheduleNotify()
		{
			Post(() =>
			{
				if (notified == SelectedItemPosition) return;
				notified = SelectedItemPosition;
				RaiseItemSelected(SelectedItemPosition);
			});
		}
		public override bool HostSelectItem(int position)
		{
			if (position < 0 || position >= Count) return false;
			SetSelection(position);
			return true;
		}
	}
}

namespace AndroidX.ViewPager.Widget
{
	using Android.Widget;

	public abstract partial class PagerAdapter : Java.Lang.Object
	{
		public abstract int Count { get; }
		public virtual Java.Lang.Object InstantiateItem(ViewGroup container, int position) => InstantiateItem((View)container, position);
		public virtual Java.Lang.Object InstantiateItem(View container, int position) => throw new NotSupportedException("Required method instantiateItem was not overridden");
		public virtual void DestroyItem(ViewGroup container, int position, Java.Lang.Object obj) => DestroyItem((View)container, position, obj);
		public virtual void DestroyItem(View container, int position, Java.Lang.Object obj) => throw new NotSupportedException("Required method destroyItem was not overridden");
		public abstract bool IsViewFromObject(View view, Java.Lang.Object obj);
		public virtual float GetPageWidth(int position) => 1f;
		public const int PositionUnchanged = -1, PositionNone = -2;
		public virtual int GetItemPosition(Java.Lang.Object obj) => PositionUnchanged;

		internal readonly List<ViewPager> Observers = new List<ViewPager>();
		public virtual void NotifyDataSetChanged() { foreach (var p in Observers.ToArray()) p.RequestPages(); }
	}

	/// <summary>Pages: when the adapter is set every page is instantiated at the next layout (the adapter adds its view to the pager); when it changes, the pages it calls <c>PositionNone</c> are made again.</summary>
	public partial class ViewPager : ViewGroup
	{
		public ViewPager(Context context) : base(context) { }
		public ViewPager(Context context, IAttributeSet attrs) : base(context, attrs) { }

		PagerAdapter adapter;
		readonly List<Java.Lang.Object> pages = new List<Java.Lang.Object>();
		public PagerAdapter Adapter
		{
			get => adapter;
			set
			{
				DestroyPages();
				adapter?.Observers.Remove(this);
				adapter = value;
				adapter?.Observers.Add(this);
				CurrentItem = 0;
				RequestPages();
			}
		}
		bool pending;
		internal void RequestPages()
		{
			if (pending) return;
			pending = true;
			Post(() => { if (pending) HostRefresh(); });
		}
		void DestroyPages()
		{
			for (int i = pages.Count - 1; i >= 0; i--) adapter?.DestroyItem(this, i, pages[i]);
			pages.Clear();
		}
		public void HostRefresh()
		{
			pending = false;
			int n = adapter?.Count ?? 0;
			// A page is kept while its position is unchanged, as the adapter answers; the others are made again.
			for (int i = pages.Count - 1; i >= 0; i--)
				if (i >= n || adapter.GetItemPosition(pages[i]) == PagerAdapter.PositionNone)
				{
					adapter.DestroyItem(this, i, pages[i]);
					if (i >= n) pages.RemoveAt(i); else pages[i] = null;
				}
			for (int i = 0; i < n; i++)
				if (i == pages.Count) pages.Add(adapter.InstantiateItem(this, i));
				else if (pages[i] == null) pages[i] = adapter.InstantiateItem(this, i);
			if (CurrentItem >= n) CurrentItem = Math.Max(0, n - 1);
		}
		public int CurrentItem { get; set; }
	}
}
