// Stand-in for the Android host (Mono.Android), not the real one: Android.Views (views, events, enums) as the app calls them.
using System;
using System.Collections.Generic;
using Android.Content;
using Android.Graphics;
using Android.Graphics.Drawables;
using Android.Util;

namespace Android.Views
{
	public enum ViewStates { Visible = 0, Invisible = 4, Gone = 8 }

	[Flags]
	public enum GravityFlags
	{
		NoGravity = 0, Left = 3, Right = 5, Top = 48, Bottom = 80, CenterVertical = 16, CenterHorizontal = 1,
		Center = 17, Start = 8388611, End = 8388613, FillHorizontal = 7, FillVertical = 112, Fill = 119,
	}

	public enum TextAlignment { Inherit = 0, Gravity = 1, TextStart = 2, TextEnd = 3, Center = 4, ViewStart = 5, ViewEnd = 6 }

	public enum SurfaceOrientation { Rotation0 = 0, Rotation90 = 1, Rotation180 = 2, Rotation270 = 3 }

	public partial interface IViewParent { }
	public partial interface IViewManager { }

	public partial class View : Java.Lang.Object
	{
		public View(Context context) { Context = context; }
		/// <summary>
		/// The attribute set and style are ignored here; Android reads layout attributes from them.
		/// </summary>
		public View(Context context, IAttributeSet attrs) : this(context) { }
		public View(Context context, IAttributeSet attrs, int defStyleAttr) : this(context) { }
		protected View(IntPtr javaReference, Android.Runtime.JniHandleOwnership transfer) { }

		public Context Context { get; private set; }
		public Android.Content.Res.Resources Resources => Context?.Resources;
		public virtual int Id { get; set; } = -1;
		public virtual ViewStates Visibility { get; set; }
		public virtual bool Enabled { get; set; } = true;
		public virtual bool Selected { get; set; }
		/// <summary>
		/// Clicks are on by default in this stub; a plain Android view starts out not clickable.
		/// </summary>
		public virtual bool Clickable { get; set; } = true;
		public virtual Java.Lang.Object Tag { get; set; }
		public virtual ViewGroup.LayoutParams LayoutParameters { get; set; }
		public IViewParent Parent { get; internal set; }
		/// <summary>
		/// Width and Height are the measured sizes here; on Android they come from the last layout
		/// pass, which can differ from the measure.
		/// </summary>
		public int Width => MeasuredWidth;
		public int Height => MeasuredHeight;
		public int PaddingLeft { get; private set; }
		public int PaddingTop { get; private set; }
		public int PaddingRight { get; private set; }
		public int PaddingBottom { get; private set; }
		public bool IsFocused { get; private set; }
		public bool HasFocus => IsFocused;
		public Android.OS.IBinder WindowToken => null;

		/// <summary>The background as set: a Color, a drawable resource id or a Drawable.</summary>
		public Drawable Background { get; set; }
		public Color? BackgroundColor { get; private set; }
		public int BackgroundResource { get; private set; }

		public virtual void SetBackgroundColor(Color color) { BackgroundColor = color; Background = new ColorDrawable(color); }
		public virtual void SetBackgroundResource(int resid) { BackgroundResource = resid; Background = new Drawable { ResourceId = resid }; }
		public virtual void SetBackgroundDrawable(Drawable d) { Background = d; }
		public virtual void SetPadding(int left, int top, int right, int bottom) { PaddingLeft = left; PaddingTop = top; PaddingRight = right; PaddingBottom = bottom; }

		public event EventHandler Click;
		public event EventHandler<LongClickEventArgs> LongClick;
		public event EventHandler<FocusChangeEventArgs> FocusChange;

		IOnClickListener clickListener;
		IOnLongClickListener longClickListener;
		public void SetOnClickListener(IOnClickListener l) { clickListener = l; }
		public void SetOnLongClickListener(IOnLongClickListener l) { longClickListener = l; }
		/// <summary>True when a tap would run app code (a Click handler or click listener).</summary>
		public bool HasClickHandler => Click != null || clickListener != null;
		public bool HasLongClickHandler => LongClick != null || longClickListener != null;

		public virtual bool PerformClick()
		{
			// Both the listener and the Click handlers run here; in Mono.Android the Click event
			// is carried by the view's single click listener, so setting a listener replaces those
			// handlers.
			if (clickListener == null && Click == null) return false;
			clickListener?.OnClick(this);
			Click?.Invoke(this, EventArgs.Empty);
			return true;
		}

		public virtual bool PerformLongClick()
		{
			if (longClickListener != null) return longClickListener.OnLongClick(this);
			if (LongClick == null) return false;
			var e = new LongClickEventArgs(true);
			LongClick(this, e);
			return e.Handled;
		}

		/// <summary>
		/// Focus is taken whatever the view's state; Android returns false for a view that is not
		/// focusable, visible and enabled.
		/// </summary>
		public virtual bool RequestFocus()
		{
			if (IsFocused) return true;
			var old = (RootView as View)?.FindFocus();
			if (old != null && old != this) old.SetFocused(false);
			SetFocused(true);
			return true;
		}
		public virtual void ClearFocus() => SetFocused(false);
		void SetFocused(bool f)
		{
			if (IsFocused == f) return;
			IsFocused = f;
			FocusChange?.Invoke(this, new FocusChangeEventArgs(f));
		}
		public virtual View FindFocus() => IsFocused ? this : null;

		public View RootView { get { View v = this; while (v.Parent is View p) v = p; return v; } }

		public T FindViewById<T>(int id) where T : View => FindViewTraversal(id) as T;
		public View FindViewById(int id) => FindViewTraversal(id);
		protected internal virtual View FindViewTraversal(int id) => id == Id ? this : null;

		public bool Post(Action action) => new Android.OS.Handler(Android.OS.Looper.MainLooper).Post(action);

		public int MeasuredWidth { get; private set; }
		public int MeasuredHeight { get; private set; }
		/// <summary>Sizes from the layout params when fixed, else from the content (text lines, children), with no rendering.</summary>
		public void Measure(int widthMeasureSpec, int heightMeasureSpec)
		{
			MeasuredWidth = LayoutParameters?.Width > 0 ? LayoutParameters.Width : HostContentWidth();
			MeasuredHeight = LayoutParameters?.Height > 0 ? LayoutParameters.Height : HostContentHeight();
		}
		internal virtual int HostContentWidth() => PaddingLeft + PaddingRight;
		internal virtual int HostContentHeight() => PaddingTop + PaddingBottom;

		/// <summary>
		/// Does nothing here, because no layout pass runs.
		/// </summary>
		public virtual void RequestLayout() { }
		public virtual void StartAnimation(Animations.Animation animation) => animation?.RunOn(this);

		public partial interface IOnClickListener { void OnClick(View v); }
		public partial interface IOnLongClickListener { bool OnLongClick(View v); }

		public partial class LongClickEventArgs : EventArgs
		{
			public LongClickEventArgs(bool handled) { Handled = handled; }
			public bool Handled { get; set; }
		}
		public partial class FocusChangeEventArgs : EventArgs
		{
			public FocusChangeEventArgs(bool hasFocus) { HasFocus = hasFocus; }
			public bool HasFocus { get; private set; }
		}
	}

	public partial class ViewGroup : View, IViewParent, IViewManager
	{
		public ViewGroup(Context context) : base(context) { }
		public ViewGroup(Context context, IAttributeSet attrs) : base(context, attrs) { }
		public ViewGroup(Context context, IAttributeSet attrs, int defStyleAttr) : base(context, attrs, defStyleAttr) { }
		protected ViewGroup(IntPtr javaReference, Android.Runtime.JniHandleOwnership transfer) : base(javaReference, transfer) { }

		readonly List<View> children = new List<View>();
		public int ChildCount => children.Count;
		public View GetChildAt(int index) => index >= 0 && index < children.Count ? children[index] : null;

		public virtual void AddView(View child) => AddView(child, -1, child?.LayoutParameters);
		public virtual void AddView(View child, int index) => AddView(child, index, child?.LayoutParameters);
		public virtual void AddView(View child, LayoutParams lp) => AddView(child, -1, lp);
		public virtual void AddView(View child, int width, int height) => AddView(child, -1, new LayoutParams(width, height));
		public virtual void AddView(View child, int index, LayoutParams lp)
		{
			if (child.Parent != null) throw new InvalidOperationException("The specified child already has a parent. You must call removeView() on the child's parent first.");
			if (lp != null) child.LayoutParameters = lp;
			else if (child.LayoutParameters == null) child.LayoutParameters = new LayoutParams(LayoutParams.WrapContent, LayoutParams.WrapContent);
			child.Parent = this;
			// An index past the end appends here; Android throws for an index above the child
			// count.
			if (index < 0 || index > children.Count) children.Add(child); else children.Insert(index, child);
		}
		public virtual void RemoveView(View child)
		{
			if (child != null && children.Remove(child)) child.Parent = null;
		}
		public virtual void RemoveAllViews()
		{
			foreach (var c in children) c.Parent = null;
			children.Clear();
		}

		internal override int HostContentWidth() => Sum(false);
		internal override int HostContentHeight() => Sum(true);
		int Sum(bool height)
		{
			// Margins and weights are left out of the sum, while Android's layouts count them.
			bool along = (this as Android.Widget.LinearLayout)?.Orientation == (height ? Android.Widget.Orientation.Vertical : Android.Widget.Orientation.Horizontal);
			int r = 0;
			foreach (var c in children)
			{
				if (c.Visibility == ViewStates.Gone) continue;
				c.Measure(0, 0);
				int m = height ? c.MeasuredHeight : c.MeasuredWidth;
				r = along ? r + m : Math.Max(r, m);
			}
			return r + (height ? PaddingTop + PaddingBottom : PaddingLeft + PaddingRight);
		}

		protected internal override View FindViewTraversal(int id)
		{
			if (id == Id) return this;
			foreach (var c in children.ToArray())
			{
				var v = c.FindViewTraversal(id);
				if (v != null) return v;
			}
			return null;
		}
		public override View FindFocus()
		{
			if (IsFocused) return this;
			foreach (var c in children.ToArray())
			{
				var v = c.FindFocus();
				if (v != null) return v;
			}
			return null;
		}

		public partial class LayoutParams : Java.Lang.Object
		{
			public const int MatchParent = -1;
			public const int FillParent = -1;
			public const int WrapContent = -2;
			public LayoutParams(int width, int height) { Width = width; Height = height; }
			public LayoutParams(LayoutParams source) : this(source.Width, source.Height) { }
			public int Width { get; set; }
			public int Height { get; set; }
		}

		public partial class MarginLayoutParams : LayoutParams
		{
			public MarginLayoutParams(int width, int height) : base(width, height) { }
			public MarginLayoutParams(LayoutParams source) : base(source) { }
			public int LeftMargin { get; set; }
			public int TopMargin { get; set; }
			public int RightMargin { get; set; }
			public int BottomMargin { get; set; }
			public void SetMargins(int left, int top, int right, int bottom) { LeftMargin = left; TopMargin = top; RightMargin = right; BottomMargin = bottom; }
		}
	}

	public enum Keycode { Unknown = 0, Enter = 66 }
	public enum KeyEventActions { Down = 0, Up = 1 }

	public partial class KeyEvent : Java.Lang.Object
	{
		public KeyEvent(KeyEventActions action, Keycode code) { Action = action; KeyCode = code; }
		public KeyEventActions Action { get; private set; }
		public Keycode KeyCode { get; private set; }
	}
}
