// Stand-in for the Android host (Mono.Android), not the real one: Android.Widget views (text, buttons, images, layouts) as the app calls them.
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Content;
using Android.Graphics;
using Android.Graphics.Drawables;
using Android.Text;
using Android.Util;
using Android.Views;
using Android.Views.InputMethods;
using Java.Lang;

namespace Android.Widget
{
	public enum Orientation { Horizontal = 0, Vertical = 1 }

	public partial class TextView : View
	{
		public TextView(Context context) : base(context) { }
		public TextView(Context context, IAttributeSet attrs) : base(context, attrs) { }
		public TextView(Context context, IAttributeSet attrs, int defStyleAttr) : base(context, attrs, defStyleAttr) { }
		protected TextView(IntPtr javaReference, Android.Runtime.JniHandleOwnership transfer) : base(javaReference, transfer) { }

		string text = "";
		ICharSequence formatted;
		IInputFilter[] filters = new IInputFilter[0];

		/// <summary>The shown text; setting it runs the input filters and raises TextChanged/AfterTextChanged, as setText does.</summary>
		public virtual string Text
		{
			get => text;
			// Only TextChanged is raised here; Android's setText also raises BeforeTextChanged and
			// AfterTextChanged.
			set => SetTextCore(value == null ? null : new Java.Lang.String(value), true, 0);
		}

		public ICharSequence TextFormatted
		{
			get => formatted ?? new Java.Lang.String(text);
			set => SetTextCore(value, true, 0);
		}

		/// <summary>Replaces the text; the cursor goes to <paramref name="cursor"/> before the watchers run, as Android's editor does.</summary>
		void SetTextCore(ICharSequence value, bool filter, int cursor)
		{
			var s = value?.ToString() ?? "";
			if (filter)
				foreach (var f in filters)
				{
					var r = f.FilterFormatted(value ?? new Java.Lang.String(""), 0, s.Length, new SpannableString(""), 0, 0);
					if (r != null) { value = r; s = r.ToString(); }
				}
			var old = text;
			text = s;
			formatted = value is ISpanned ? value : null;
			SelectionStart = SelectionEnd = System.Math.Min(cursor, s.Length);
			TextChanged?.Invoke(this, new TextChangedEventArgs(s, 0, old.Length, s.Length));
		}


		/// <summary>The user clears the field (select all, delete) and types <paramref name="chars"/>.</summary>
		public void HostReplace(string chars)
		{
			RequestFocus();
			if (text.Length > 0) SetTextCore(new Java.Lang.String(""), false, 0);
			HostType(chars);
		}

		/// <summary>The keyboard's delete key: removes the character before the cursor.</summary>
		public void HostDelete()
		{
			int at = System.Math.Min(SelectionStart, text.Length);
			if (at > 0) SetTextCore(new Java.Lang.String(text.Remove(at - 1, 1)), false, at - 1);
		}

		/// <summary>Types the characters one by one as the keyboard would: each passes the input filters against the text so far.</summary>
		public void HostType(string chars)
		{
			RequestFocus();
			SelectionStart = SelectionEnd = text.Length;
			foreach (var c in chars ?? "")
			{
				ICharSequence src = new Java.Lang.String(c.ToString());
				int at = System.Math.Min(SelectionStart < 0 ? text.Length : SelectionStart, text.Length);
				bool rejected = false;
				foreach (var f in filters)
				{
					var r = f.FilterFormatted(src, 0, src.ToString().Length, new SpannableString(text), at, at);
					if (r != null) { src = r; if (r.ToString().Length == 0) { rejected = true; break; } }
				}
				if (rejected) continue;
				var ins = src.ToString();
				SetTextCore(new Java.Lang.String(text.Substring(0, at) + ins + text.Substring(at)), false, at + ins.Length);
			}
		}

		public string Hint { get; set; }
		public Color? TextColor { get; private set; }
		public virtual void SetTextColor(Color color) { TextColor = color; }
		public float TextSize { get; set; } = 14f;
		/// <summary>
		/// The unit is ignored, so the size is kept as given; Android converts it to pixels
		/// according to the unit.
		/// </summary>
		public virtual void SetTextSize(ComplexUnitType unit, float size) { TextSize = size; }
		public GravityFlags Gravity { get; set; }
		public void SetGravity(GravityFlags g) => Gravity = g;
		public ImeAction ImeOptions { get; set; }
		public Android.Text.Method.IMovementMethod MovementMethod { get; set; }
		public int SelectionStart { get; private set; }
		public int SelectionEnd { get; private set; }

		/// <summary>
		/// The size is a rough estimate from character counts, not from font metrics as Android
		/// measures it.
		/// </summary>
		internal override int HostContentHeight() => (text.Split('\n').Length) * (int)System.Math.Ceiling(TextSize * 2.4) + PaddingTop + PaddingBottom;
		internal override int HostContentWidth() => text.Split('\n').Max(l => l.Length) * (int)System.Math.Ceiling(TextSize * 1.2) + PaddingLeft + PaddingRight;

		public void SetFilters(IInputFilter[] f) { filters = f ?? new IInputFilter[0]; }

		public event EventHandler<TextChangedEventArgs> TextChanged;
		public event EventHandler<EditorActionEventArgs> EditorAction;

		/// <summary>The keyboard's action key as the view's ImeOptions name it (Done when unspecified).</summary>
		public bool HostEditorAction()
		{
			var a = (ImeAction)((int)ImeOptions & 0xff);
			return OnEditorAction(a == ImeAction.Unspecified ? ImeAction.Done : a);
		}

		/// <summary>The keyboard's action key (Send/Done/Go/…): raises EditorAction; true when handled.</summary>
		public bool OnEditorAction(ImeAction action)
		{
			if (EditorAction == null) return false;
			// The event always carries an Enter key-down; Android passes no key event when the
			// action comes from the keyboard's action button.
			var e = new EditorActionEventArgs(true, action, new KeyEvent(KeyEventActions.Down, Keycode.Enter));
			EditorAction(this, e);
			return e.Handled;
		}

		public partial class EditorActionEventArgs : EventArgs
		{
			public EditorActionEventArgs(bool handled, ImeAction actionId, KeyEvent e) { Handled = handled; ActionId = actionId; Event = e; }
			public bool Handled { get; set; }
			public ImeAction ActionId { get; private set; }
			public KeyEvent Event { get; private set; }
		}

		internal void Select(int start, int end) { SelectionStart = start; SelectionEnd = end; }
	}

	public partial class EditText : TextView
	{
		public EditText(Context context) : base(context) { }
		public EditText(Context context, IAttributeSet attrs) : base(context, attrs) { }
		public EditText(Context context, IAttributeSet attrs, int defStyleAttr) : base(context, attrs, defStyleAttr) { }
		protected EditText(IntPtr javaReference, Android.Runtime.JniHandleOwnership transfer) : base(javaReference, transfer) { }
		/// <summary>
		/// Android throws Java's IndexOutOfBoundsException here, not .NET's
		/// IndexOutOfRangeException.
		/// </summary>
		public void SetSelection(int index) { if (index < 0 || index > Text.Length) throw new IndexOutOfRangeException(); Select(index, index); }
	}

	public partial class Button : TextView
	{
		public Button(Context context) : base(context) { }
		public Button(Context context, IAttributeSet attrs) : base(context, attrs) { }
		public Button(Context context, IAttributeSet attrs, int defStyleAttr) : base(context, attrs, defStyleAttr) { }
		protected Button(IntPtr javaReference, Android.Runtime.JniHandleOwnership transfer) : base(javaReference, transfer) { }
	}

	public partial class CompoundButton : Button
	{
		public CompoundButton(Context context) : base(context) { }
		public CompoundButton(Context context, IAttributeSet attrs) : base(context, attrs) { }
		bool isChecked;
		public virtual bool Checked
		{
			get => isChecked;
			set
			{
				if (isChecked == value) return;
				isChecked = value;
				CheckedChange?.Invoke(this, new CheckedChangeEventArgs(value));
			}
		}
		public virtual void Toggle() => Checked = !Checked;
		/// <summary>A tap toggles the box (a radio button only checks), then the click handlers run.</summary>
		public override bool PerformClick()
		{
			// This always returns true; Android returns whether a click listener ran.
			if (this is RadioButton) Checked = true; else Toggle();
			base.PerformClick();
			return true;
		}
		public event EventHandler<CheckedChangeEventArgs> CheckedChange;

		public partial class CheckedChangeEventArgs : EventArgs
		{
			public CheckedChangeEventArgs(bool isChecked) { IsChecked = isChecked; }
			public bool IsChecked { get; private set; }
		}
	}

	public partial class CheckBox : CompoundButton
	{
		public CheckBox(Context context) : base(context) { }
		public CheckBox(Context context, IAttributeSet attrs) : base(context, attrs) { }
	}

	public partial class RadioButton : CompoundButton
	{
		public RadioButton(Context context) : base(context) { }
		public RadioButton(Context context, IAttributeSet attrs) : base(context, attrs) { }
		public override bool Checked
		{
			get => base.Checked;
			set
			{
				base.Checked = value;
				if (value && Parent is RadioGroup g) g.OnChildChecked(this);
			}
		}
	}

	public partial class ImageView : View
	{
		public ImageView(Context context) : base(context) { }
		public ImageView(Context context, IAttributeSet attrs) : base(context, attrs) { }
		public ImageView(Context context, IAttributeSet attrs, int defStyleAttr) : base(context, attrs, defStyleAttr) { }
		protected ImageView(IntPtr javaReference, Android.Runtime.JniHandleOwnership transfer) : base(javaReference, transfer) { }
		/// <summary>What the view shows: a drawable resource id, a Bitmap or a Drawable (the last one set).</summary>
		public int ImageResource { get; private set; }
		public Bitmap ImageBitmap { get; private set; }
		public Drawable Drawable { get; private set; }
		public virtual void SetImageResource(int resId) { ImageResource = resId; ImageBitmap = null; Drawable = new Drawable { ResourceId = resId }; }
		public virtual void SetImageBitmap(Bitmap bm) { ImageBitmap = bm; ImageResource = 0; Drawable = bm == null ? null : new BitmapDrawable(bm); }
		/// <summary>
		/// The picture behind the URI is not loaded, so Drawable stays null; Android loads it into
		/// the view.
		/// </summary>
		public virtual void SetImageURI(Android.Net.Uri uri) { ImageUri = uri; ImageResource = 0; ImageBitmap = null; Drawable = null; }
		public Android.Net.Uri ImageUri { get; private set; }
		public virtual void SetImageDrawable(Drawable d) { Drawable = d; ImageResource = d?.ResourceId ?? 0; ImageBitmap = (d as BitmapDrawable)?.Bitmap; }
	}

	public partial class ImageButton : ImageView
	{
		public ImageButton(Context context) : base(context) { }
		public ImageButton(Context context, IAttributeSet attrs) : base(context, attrs) { }
	}

	public partial class LinearLayout : ViewGroup
	{
		public LinearLayout(Context context) : base(context) { }
		public LinearLayout(Context context, IAttributeSet attrs) : base(context, attrs) { }
		public LinearLayout(Context context, IAttributeSet attrs, int defStyleAttr) : base(context, attrs, defStyleAttr) { }
		protected LinearLayout(IntPtr javaReference, Android.Runtime.JniHandleOwnership transfer) : base(javaReference, transfer) { }
		public Orientation Orientation { get; set; }
		public GravityFlags Gravity { get; set; }
		public void SetGravity(GravityFlags g) => Gravity = g;

		public new partial class LayoutParams : MarginLayoutParams
		{
			public LayoutParams(int width, int height) : base(width, height) { }
			public LayoutParams(int width, int height, float weight) : base(width, height) { Weight = weight; }
			public LayoutParams(ViewGroup.LayoutParams source) : base(source) { }
			public float Weight { get; set; }
			public GravityFlags Gravity { get; set; }
		}
	}

	public partial class FrameLayout : ViewGroup
	{
		public FrameLayout(Context context) : base(context) { }
		public FrameLayout(Context context, IAttributeSet attrs) : base(context, attrs) { }
		public FrameLayout(Context context, IAttributeSet attrs, int defStyleAttr) : base(context, attrs, defStyleAttr) { }
		protected FrameLayout(IntPtr javaReference, Android.Runtime.JniHandleOwnership transfer) : base(javaReference, transfer) { }

		public new partial class LayoutParams : MarginLayoutParams
		{
			public LayoutParams(int width, int height) : base(width, height) { }
			public LayoutParams(int width, int height, GravityFlags gravity) : base(width, height) { Gravity = gravity; }
			public GravityFlags Gravity { get; set; }
		}
	}

	public partial class RelativeLayout : ViewGroup
	{
		public RelativeLayout(Context context) : base(context) { }
		public RelativeLayout(Context context, IAttributeSet attrs) : base(context, attrs) { }
	}

	public partial class ScrollView : FrameLayout
	{
		public ScrollView(Context context) : base(context) { }
		public ScrollView(Context context, IAttributeSet attrs) : base(context, attrs) { }
	}

	public partial class RadioGroup : LinearLayout
	{
		public RadioGroup(Context context) : base(context) { }
		public RadioGroup(Context context, IAttributeSet attrs) : base(context, attrs) { }
		public int CheckedRadioButtonId { get; private set; } = -1;
		public void ClearCheck()
		{
			for (int i = 0; i < ChildCount; i++) if (GetChildAt(i) is RadioButton rb) rb.Checked = false;
			SetChecked(-1);
		}
		internal void OnChildChecked(RadioButton rb)
		{
			for (int i = 0; i < ChildCount; i++) if (GetChildAt(i) is RadioButton o && o != rb) o.Checked = false;
			SetChecked(rb.Id);
		}
		void SetChecked(int id)
		{
			if (CheckedRadioButtonId == id) return;
			CheckedRadioButtonId = id;
			CheckedChange?.Invoke(this, new CheckedChangeEventArgs(id));
		}
		public event EventHandler<CheckedChangeEventArgs> CheckedChange;

		public partial class CheckedChangeEventArgs : EventArgs
		{
			public CheckedChangeEventArgs(int checkedId) { CheckedId = checkedId; }
			public int CheckedId { get; private set; }
		}
	}

	public partial class ProgressBar : View
	{
		public ProgressBar(Context context) : base(context) { }
		public ProgressBar(Context context, IAttributeSet attrs) : base(context, attrs) { }
		int progress;
		/// <summary>
		/// Lowering Max does not pull Progress down here; Android's setMax clamps the progress to
		/// the new maximum.
		/// </summary>
		public int Max { get; set; } = 100;
		public virtual int Progress { get => progress; set => SetProgressCore(value, false); }
		internal void SetProgressCore(int value, bool fromUser)
		{
			value = System.Math.Max(0, System.Math.Min(Max, value));
			if (value == progress) return;
			progress = value;
			OnProgress(fromUser);
		}
		internal virtual void OnProgress(bool fromUser) { }
		public bool Indeterminate { get; set; }
	}

	public partial class SeekBar : ProgressBar
	{
		public SeekBar(Context context) : base(context) { }
		public SeekBar(Context context, IAttributeSet attrs) : base(context, attrs) { }
		/// <summary>The user drags the thumb to <paramref name="value"/>.</summary>
		public void HostSlide(int value) => SetProgressCore(value, true);
		internal override void OnProgress(bool fromUser) => ProgressChanged?.Invoke(this, new ProgressChangedEventArgs(this, Progress, fromUser));
		public event EventHandler<ProgressChangedEventArgs> ProgressChanged;

		public partial class ProgressChangedEventArgs : EventArgs
		{
			public ProgressChangedEventArgs(SeekBar seekBar, int progress, bool fromUser) { SeekBar = seekBar; Progress = progress; FromUser = fromUser; }
			public SeekBar SeekBar { get; private set; }
			public int Progress { get; private set; }
			public bool FromUser { get; private set; }
		}
	}

	public partial class DatePicker : FrameLayout
	{
		public DatePicker(Context context) : base(context) { }
		public DatePicker(Context context, IAttributeSet attrs) : base(context, attrs) { }
		DateTime date = DateTime.Today;
		/// <summary>Bounds in milliseconds since 1970-01-01, as Android keeps them.</summary>
		long minDate = long.MinValue, maxDate = long.MaxValue;
		public long MinDate { get => minDate; set { minDate = value; UpdateDate(Year, Month, DayOfMonth); } }
		public long MaxDate { get => maxDate; set { maxDate = value; UpdateDate(Year, Month, DayOfMonth); } }
		static readonly DateTime epoch = new DateTime(1970, 1, 1);
		static long Ms(DateTime d) => (long)(d - epoch).TotalMilliseconds;
		public int Year => date.Year;
		/// <summary>Zero-based month, as Android.</summary>
		public int Month => date.Month - 1;
		public int DayOfMonth => date.Day;
		public DateTime DateTime { get => date; set => UpdateDate(value.Year, value.Month - 1, value.Day); }
		/// <summary>Sets the date, kept within MinDate..MaxDate as Android's picker does.</summary>
		public void UpdateDate(int year, int month, int dayOfMonth)
		{
			// An impossible date, such as day 31 of a 30-day month, throws here; Android's picker
			// does not throw, because its lenient calendar rolls the excess over.
			var d = new DateTime(year, month + 1, dayOfMonth);
			if (Ms(d) < minDate) d = epoch.AddMilliseconds(minDate).Date;
			else if (Ms(d) > maxDate) d = epoch.AddMilliseconds(maxDate).Date;
			date = d;
		}
		/// <summary>
		/// The listener is dropped and no date change is ever reported; Android calls it when the
		/// user changes the date.
		/// </summary>
		public void Init(int year, int monthOfYear, int dayOfMonth, IOnDateChangedListener listener) { UpdateDate(year, monthOfYear, dayOfMonth); }
		public partial interface IOnDateChangedListener { void OnDateChanged(DatePicker view, int year, int monthOfYear, int dayOfMonth); }
	}
}
