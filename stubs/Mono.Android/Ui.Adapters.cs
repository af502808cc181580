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
		public virtual View GetDropDownView(int position, View convertView, ViewGroup parent) => GetView(position, convertView, parent);
		public virtual bool HasStableIds => false;
		public virtual bool IsEnabled(int position) => true;
		public virtual bool AreAllItemsEnabled() => true;
		public virtual int ViewTypeCount => 1;
		public virtual int GetItemViewType(int position) => 0;
		public virtual bool IsEmpty => Count == 0;

		internal readonly List<AdapterView> Observers = new List<AdapterView>();
		/// <summary>Tells every adapter view showing this adapter to rebuild its rows.</summary>
		public virtual void NotifyDataSetChanged() { foreach (var v in Observers.ToArray()) v.HostRefresh(); }
		public virtual void NotifyDataSetInvalidated() => NotifyDataSetChanged();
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
		protected readonly Context context;
		protected readonly int resource;
		protected readonly int textViewResourceId;
		protected readonly List<object> items;

		public ArrayAdapter(Context context, int resource) : this(context, resource, 0, new List<object>()) { }
		protected ArrayAdapter(Context context, int resource, int textViewResourceId, List<object> items)
		{
			this.context = context; this.resource = resource; this.textViewResourceId = textViewResourceId; this.items = items;
		}

		int dropDownResource;
		public void SetDropDownViewResource(int resource) { dropDownResource = resource; }
		public override int Count => items.Count;
		public override Java.Lang.Object GetItem(int position) => HostItem.Wrap(items[position]);
		public override long GetItemId(int position) => position;
		public virtual void Clear() { items.Clear(); NotifyDataSetChanged(); }

		public override View GetView(int position, View convertView, ViewGroup parent)
		{
			var v = convertView ?? LayoutInflater.From(context).Inflate(resource, parent, false);
			TextView tv = textViewResourceId != 0 ? v.FindViewById<TextView>(textViewResourceId) : v as TextView ?? FirstText(v);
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
		public ArrayAdapter(Context context, int resource) : base(context, resource) { }
		public ArrayAdapter(Context context, int resource, T[] objects) : base(context, resource, 0, objects.Cast<object>().ToList()) { }
		public ArrayAdapter(Context context, int resource, IList<T> objects) : base(context, resource, 0, objects.Cast<object>().ToList()) { }
		public ArrayAdapter(Context context, int resource, int textViewResourceId, T[] objects) : base(context, resource, textViewResourceId, objects.Cast<object>().ToList()) { }
		public ArrayAdapter(Context context, int resource, int textViewResourceId, IList<T> objects) : base(context, resource, textViewResourceId, objects.Cast<object>().ToList()) { }
		public virtual void Add(T item) { items.Add(item); NotifyDataSetChanged(); }
		public virtual void AddAll(ICollection<T> collection) { items.AddRange(collection.Cast<object>()); NotifyDataSetChanged(); }
		public virtual void Remove(T item) { items.Remove(item); NotifyDataSetChanged(); }
		public virtual void Insert(T item, int index) { items.Insert(index, item); NotifyDataSetChanged(); }
		public T this[int position] => (T)items[position];
		public int GetPosition(T item) => items.IndexOf(item);
	}

	/// <summary>
	/// A view that shows an adapter's items: it asks the adapter for the view of every position when the adapter is
	/// set or its data changes, and keeps those views as its children (position i is child i).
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
				HostRefresh();
			}
		}
		internal virtual void OnAdapterSet() { }

		bool refreshing, again;
		/// <summary>Rebuilds the rows: GetView for every position, the old row at that position passed as convertView.</summary>
		public void HostRefresh()
		{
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

		/// <summary>The row shown for a position (null outside the list).</summary>
		public View GetRowView(int position) => GetChildAt(position);
		public int Count => adapter?.Count ?? 0;
		public Java.Lang.Object GetItemAtPosition(int position) => adapter == null || position < 0 || position >= adapter.Count ? null : adapter.GetItem(position);
		public long GetItemIdAtPosition(int position) => adapter == null || position < 0 || position >= adapter.Count ? long.MinValue : adapter.GetItemId(position);
		public int GetPositionForView(View view)
		{
			while (view != null && view.Parent != this) view = view.Parent as View;
			return view == null ? -1 : IndexOfChild(view);
		}

		public event EventHandler<ItemClickEventArgs> ItemClick;
		public event EventHandler<ItemLongClickEventArgs> ItemLongClick;
		public event EventHandler<ItemSelectedEventArgs> ItemSelected;
		public event EventHandler<NothingSelectedEventArgs> NothingSelected;
		IOnItemClickListener itemClickListener;
		public IOnItemClickListener OnItemClickListener { get => itemClickListener; set => itemClickListener = value; }
		public bool HasItemClickHandler => ItemClick != null || itemClickListener != null;

		public virtual bool PerformItemClick(View view, int position, long id)
		{
			if (ItemClick == null && itemClickListener == null) return false;
			itemClickListener?.OnItemClick(this, view, position, id);
			ItemClick?.Invoke(this, new ItemClickEventArgs(this, view, position, id));
			return true;
		}
		public bool PerformItemLongClick(View view, int position, long id)
		{
			if (ItemLongClick == null) return false;
			var e = new ItemLongClickEventArgs(true, this, view, position, id);
			ItemLongClick(this, e);
			return e.Handled;
		}
		protected void RaiseItemSelected(int position)
		{
			if (position < 0) NothingSelected?.Invoke(this, new NothingSelectedEventArgs(this));
			else ItemSelected?.Invoke(this, new ItemSelectedEventArgs(this, GetChildAt(position), position, GetItemIdAtPosition(position)));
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
		public Java.Lang.Object SelectedItem => GetItemAtPosition(SelectedItemPosition);
		public long SelectedItemId => GetItemIdAtPosition(SelectedItemPosition);
		public View SelectedView => GetChildAt(SelectedItemPosition);
		public virtual void SetSelection(int position) { SelectedItemPosition = position; }

		public partial interface IOnItemClickListener { void OnItemClick(AdapterView parent, View view, int position, long id); }

		public partial class ItemClickEventArgs : EventArgs
		{
			public ItemClickEventArgs(AdapterView parent, View view, int position, long id) { Parent = parent; View = view; Position = position; Id = id; }
			public AdapterView Parent { get; private set; }
			public View View { get; private set; }
			public int Position { get; private set; }
			public long Id { get; private set; }
		}
		public partial class ItemLongClickEventArgs : EventArgs
		{
			public ItemLongClickEventArgs(bool handled, AdapterView parent, View view, int position, long id) { Handled = handled; Parent = parent; View = view; Position = position; Id = id; }
			public bool Handled { get; set; }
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
		public partial class NothingSelectedEventArgs : EventArgs
		{
			public NothingSelectedEventArgs(AdapterView parent) { Parent = parent; }
			public AdapterView Parent { get; private set; }
		}
	}

	public abstract partial class AbsListView : AdapterView
	{
		public AbsListView(Context context) : base(context) { }
		public AbsListView(Context context, IAttributeSet attrs) : base(context, attrs) { }
		public virtual IListAdapter Adapter { get => RawAdapter as IListAdapter; set => RawAdapter = value; }
		public ChoiceMode ChoiceMode { get; set; }
		public bool FastScrollEnabled { get; set; }
		public int FirstVisiblePosition => ChildCount > 0 ? 0 : -1;
		public int LastVisiblePosition => ChildCount - 1;
		public void SmoothScrollToPosition(int position) { }
	}

	public enum ChoiceMode { None = 0, Single = 1, Multiple = 2, MultipleModal = 3 }

	public partial class ListView : AbsListView
	{
		public ListView(Context context) : base(context) { }
		public ListView(Context context, IAttributeSet attrs) : base(context, attrs) { }
		public int DividerHeight { get; set; }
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
		public int NumColumns { get; set; } = 1;
		public void SetNumColumns(int n) { NumColumns = n; }
		public int HorizontalSpacing { get; set; }
		public int VerticalSpacing { get; set; }
		public void SetHorizontalSpacing(int n) { HorizontalSpacing = n; }
		public void SetVerticalSpacing(int n) { VerticalSpacing = n; }
		public void SetColumnWidth(int w) { }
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
		public void SetSelection(int position, bool animate) => SetSelection(position);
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
		public string Prompt { get; set; }
	}
}

namespace AndroidX.ViewPager.Widget
{
	using Android.Widget;

	public abstract partial class PagerAdapter : Java.Lang.Object
	{
		public const int PositionUnchanged = -1;
		public const int PositionNone = -2;
		public abstract int Count { get; }
		public virtual Java.Lang.Object InstantiateItem(ViewGroup container, int position) => InstantiateItem((View)container, position);
		public virtual Java.Lang.Object InstantiateItem(View container, int position) => throw new NotSupportedException("Required method instantiateItem was not overridden");
		public virtual void DestroyItem(ViewGroup container, int position, Java.Lang.Object obj) => DestroyItem((View)container, position, obj);
		public virtual void DestroyItem(View container, int position, Java.Lang.Object obj) => throw new NotSupportedException("Required method destroyItem was not overridden");
		public abstract bool IsViewFromObject(View view, Java.Lang.Object obj);
		public virtual float GetPageWidth(int position) => 1f;
		public virtual int GetItemPosition(Java.Lang.Object obj) => PositionUnchanged;
		public virtual Java.Lang.ICharSequence GetPageTitleFormatted(int position) => null;

		internal readonly List<ViewPager> Observers = new List<ViewPager>();
		public virtual void NotifyDataSetChanged() { foreach (var p in Observers.ToArray()) p.HostRefresh(); }
	}

	/// <summary>Pages: when the adapter is set or changes, every page is instantiated (the adapter adds its view to the pager).</summary>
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
				HostRefresh();
			}
		}
		void DestroyPages()
		{
			for (int i = pages.Count - 1; i >= 0; i--) adapter?.DestroyItem(this, i, pages[i]);
			pages.Clear();
		}
		public void HostRefresh()
		{
			DestroyPages();
			int n = adapter?.Count ?? 0;
			for (int i = 0; i < n; i++) pages.Add(adapter.InstantiateItem(this, i));
			if (CurrentItem >= n) CurrentItem = Math.Max(0, n - 1);
		}
		int current;
		public int CurrentItem
		{
			get => current;
			set { if (current == value) return; current = value; PageSelected?.Invoke(this, new PageSelectedEventArgs(value)); }
		}
		public void SetCurrentItem(int item, bool smoothScroll) => CurrentItem = item;
		public int OffscreenPageLimit { get; set; } = 1;
		public int PageMargin { get; set; }
		public event EventHandler<PageSelectedEventArgs> PageSelected;

		public partial class PageSelectedEventArgs : EventArgs
		{
			public PageSelectedEventArgs(int position) { Position = position; }
			public int Position { get; private set; }
		}
	}
}
