// Stand-in for the Android host (Mono.Android), not the real one: windows, input methods, animations, Toast, PopupWindow, WebView and bitmaps as the app calls them.
using System;
using System.Collections.Generic;
using Android.Content;
using Android.Graphics;
using Android.Graphics.Drawables;
using Android.Util;
using Android.Views;

namespace Android.Views
{
	[Flags]
	public enum WindowManagerFlags { Fullscreen = 1024, KeepScreenOn = 128, Secure = 8192 }
	public enum WindowFeatures { NoTitle = 1 }
	[Flags]
	public enum SoftInput { StateUnspecified = 0, StateHidden = 2, StateAlwaysHidden = 3, StateVisible = 4, StateAlwaysVisible = 5, AdjustResize = 16, AdjustPan = 32, AdjustNothing = 48 }

	public partial class WindowManagerLayoutParams : ViewGroup.LayoutParams
	{
		public WindowManagerLayoutParams() : base(MatchParent, MatchParent) { }
		public WindowManagerFlags Flags { get; set; }
		public SoftInput SoftInputMode { get; set; }
	}

	/// <summary>An activity's or dialog's window: keeps its flags, size and soft-input mode.</summary>
	public partial class Window : Java.Lang.Object
	{
		public WindowManagerLayoutParams Attributes { get; } = new WindowManagerLayoutParams();
		public void AddFlags(WindowManagerFlags flags) => Attributes.Flags |= flags;
		public void ClearFlags(WindowManagerFlags flags) => Attributes.Flags &= ~flags;
		public void SetFlags(WindowManagerFlags flags, WindowManagerFlags mask) => Attributes.Flags = (Attributes.Flags & ~mask) | (flags & mask);
		public void SetLayout(int width, int height) { Attributes.Width = width; Attributes.Height = height; }
		public void SetSoftInputMode(SoftInput mode) => Attributes.SoftInputMode = mode;
		public void SetBackgroundDrawable(Drawable d) { BackgroundDrawable = d; }
		public Drawable BackgroundDrawable { get; private set; }
	}

	/// <summary>The stand-in screen (see DisplayMetrics), upright.</summary>
	public partial class Display : Java.Lang.Object
	{
		public SurfaceOrientation Rotation { get; set; } = SurfaceOrientation.Rotation0;
		public void GetMetrics(DisplayMetrics outMetrics) { var d = new DisplayMetrics(); outMetrics.WidthPixels = d.WidthPixels; outMetrics.HeightPixels = d.HeightPixels; }
	}

	public partial interface IWindowManager : IViewManager
	{
		Display DefaultDisplay { get; }
	}

	public sealed partial class HostWindowManager : Java.Lang.Object, IWindowManager
	{
		public Display DefaultDisplay { get; } = new Display();
	}
}

namespace Android.Views.InputMethods
{
	public enum ImeAction { Unspecified = 0, None = 1, Go = 2, Search = 3, Send = 4, Next = 5, Done = 6, Previous = 7, NextEllipsized = 0x0C000005 }
	[Flags]
	public enum ShowFlags { Implicit = 1, Forced = 2 }
	[Flags]
	public enum HideSoftInputFlags { None = 0, ImplicitOnly = 1, NotAlways = 2 }

	/// <summary>The soft keyboard: remembers whether it is shown.</summary>
	public partial class InputMethodManager : Java.Lang.Object
	{
		public bool HostKeyboardShown { get; private set; }
		public bool ShowSoftInput(View view, ShowFlags flags) { HostKeyboardShown = true; return true; }
		public bool HideSoftInputFromWindow(Android.OS.IBinder windowToken, HideSoftInputFlags flags) { HostKeyboardShown = false; return true; }
		public void ToggleSoftInput(ShowFlags showFlags, HideSoftInputFlags hideFlags) { HostKeyboardShown = !HostKeyboardShown; }
		public void RestartInput(View view) { }
	}
}

namespace Android.Views.Animations
{
	public enum RepeatMode { Restart = 1, Reverse = 2 }

	/// <summary>No drawing happens: starting an animation posts its end (AnimationStart, then AnimationEnd) to the UI thread.</summary>
	public abstract partial class Animation : Java.Lang.Object
	{
		public long Duration { get; set; }
		public long StartOffset { get; set; }
		public RepeatMode RepeatMode { get; set; } = RepeatMode.Restart;
		public int RepeatCount { get; set; }
		public bool FillAfter { get; set; }
		public event EventHandler<AnimationStartEventArgs> AnimationStart;
		public event EventHandler<AnimationEndEventArgs> AnimationEnd;
		public event EventHandler<AnimationRepeatEventArgs> AnimationRepeat;
		internal void RunOn(View v)
		{
			AnimationStart?.Invoke(this, new AnimationStartEventArgs(this));
			if (RepeatCount < 0) return;
			v.Post(() =>
			{
				for (int i = 0; i < RepeatCount; i++) AnimationRepeat?.Invoke(this, new AnimationRepeatEventArgs(this));
				AnimationEnd?.Invoke(this, new AnimationEndEventArgs(this));
			});
		}
		public partial class AnimationStartEventArgs : EventArgs { public AnimationStartEventArgs(Animation a) { Animation = a; } public Animation Animation { get; private set; } }
		public partial class AnimationEndEventArgs : EventArgs { public AnimationEndEventArgs(Animation a) { Animation = a; } public Animation Animation { get; private set; } }
		public partial class AnimationRepeatEventArgs : EventArgs { public AnimationRepeatEventArgs(Animation a) { Animation = a; } public Animation Animation { get; private set; } }
	}

	public partial class AlphaAnimation : Animation
	{
		public AlphaAnimation(float fromAlpha, float toAlpha) { FromAlpha = fromAlpha; ToAlpha = toAlpha; }
		public float FromAlpha { get; private set; }
		public float ToAlpha { get; private set; }
	}
}

namespace Android.Animation { internal static class UiNamespace { } }

namespace Android.Widget
{
	public enum ToastLength { Short = 0, Long = 1 }

	/// <summary>Show() writes "toast: &lt;text&gt;" to the device log.</summary>
	public partial class Toast : Java.Lang.Object
	{
		public Toast(Context context) { }
		public string Text { get; private set; }
		public ToastLength Duration { get; set; }
		public static Toast MakeText(Context context, string text, ToastLength duration) => new Toast(context) { Text = text, Duration = duration };
		public static Toast MakeText(Context context, Java.Lang.ICharSequence text, ToastLength duration) => MakeText(context, text?.ToString(), duration);
		public static Toast MakeText(Context context, int resId, ToastLength duration) => MakeText(context, context.Resources.GetString(resId), duration);
		public void SetText(string text) => Text = text;
		public void SetText(int resId) => Text = Android.App.Application.Context.Resources.GetString(resId);
		public void Show() { lock (Android.App.AndroidHost.Log) Android.App.AndroidHost.Log.Add("toast: " + Text); }
		public void Cancel() { }
	}

	/// <summary>A pop-up over the activity: ShowAsDropDown/ShowAtLocation make it the top window in AndroidHost.Windows, Dismiss removes it.</summary>
	public partial class PopupWindow : Java.Lang.Object
	{
		public PopupWindow() { }
		public PopupWindow(Context context) { }
		public PopupWindow(View contentView) { ContentView = contentView; }
		public PopupWindow(View contentView, int width, int height) : this(contentView, width, height, false) { }
		public PopupWindow(View contentView, int width, int height, bool focusable) { ContentView = contentView; Width = width; Height = height; Focusable = focusable; }
		public PopupWindow(int width, int height) { Width = width; Height = height; }
		public View ContentView { get; set; }
		public int Width { get; set; }
		public int Height { get; set; }
		public bool Focusable { get; set; }
		public bool OutsideTouchable { get; set; }
		public bool Touchable { get; set; } = true;
		public int AnimationStyle { get; set; }
		public bool IsShowing { get; private set; }
		public void SetBackgroundDrawable(Drawable d) { }
		public event EventHandler DismissEvent;

		void Open()
		{
			if (IsShowing) return;
			IsShowing = true;
			lock (Android.App.AndroidHost.Windows) Android.App.AndroidHost.Windows.Add(this);
		}
		public void ShowAsDropDown(View anchor) => Open();
		public void ShowAsDropDown(View anchor, int xoff, int yoff) => Open();
		public void ShowAsDropDown(View anchor, int xoff, int yoff, GravityFlags gravity) => Open();
		public void ShowAtLocation(View parent, GravityFlags gravity, int x, int y) => Open();
		public void Update() { }
		public void Dismiss()
		{
			if (!IsShowing) return;
			IsShowing = false;
			lock (Android.App.AndroidHost.Windows) Android.App.AndroidHost.Windows.Remove(this);
			DismissEvent?.Invoke(this, EventArgs.Empty);
		}
	}
}

namespace Android.Webkit
{
	/// <summary>Loads nothing: records the address it was asked to load (Url) and the ones before it (back history).</summary>
	public partial class WebView : Android.Widget.FrameLayout
	{
		public WebView(Context context) : base(context) { }
		public WebView(Context context, IAttributeSet attrs) : base(context, attrs) { }
		readonly List<string> history = new List<string>();
		public string Url => history.Count == 0 ? null : history[history.Count - 1];
		public WebSettings Settings { get; } = new WebSettings();
		public WebViewClient WebViewClient { get; private set; }
		public void SetWebViewClient(WebViewClient client) { WebViewClient = client; }
		public void LoadUrl(string url)
		{
			if (url == Url) return;
			history.Add(url);
		}
		/// <summary>A link tapped in the page: the client may take it (ShouldOverrideUrlLoading true); otherwise the view loads it.</summary>
		public void HostNavigate(string url)
		{
			if (WebViewClient != null && WebViewClient.ShouldOverrideUrlLoading(this, new HostWebResourceRequest(url))) return;
			LoadUrl(url);
		}
		public bool CanGoBack() => history.Count > 1;
		public void GoBack() { if (CanGoBack()) history.RemoveAt(history.Count - 1); }
		public void Reload() { }

		sealed class HostWebResourceRequest : Java.Lang.Object, IWebResourceRequest
		{
			public HostWebResourceRequest(string url) { Url = Android.Net.Uri.Parse(url); }
			public Android.Net.Uri Url { get; private set; }
		}
	}

	public partial class WebSettings : Java.Lang.Object
	{
		public bool JavaScriptEnabled { get; set; }
		public bool DomStorageEnabled { get; set; }
	}

	public partial interface IWebResourceRequest : Android.Runtime.IJavaObject
	{
		Android.Net.Uri Url { get; }
	}

	public partial class WebViewClient : Java.Lang.Object
	{
		public virtual bool ShouldOverrideUrlLoading(WebView view, IWebResourceRequest request) => false;
	}
}

namespace Android.Graphics
{
	public enum TypefaceStyle { Normal = 0, Bold = 1, Italic = 2, BoldItalic = 3 }

	public partial class Typeface : Java.Lang.Object
	{
		Typeface(TypefaceStyle style) { Style = style; }
		public TypefaceStyle Style { get; private set; }
		public static Typeface Default { get; } = new Typeface(TypefaceStyle.Normal);
		public static Typeface DefaultBold { get; } = new Typeface(TypefaceStyle.Bold);
		public static Typeface Create(Typeface family, TypefaceStyle style) => new Typeface(style);
	}

	/// <summary>A width x height grid of ARGB pixels.</summary>
	public sealed partial class Bitmap : Java.Lang.Object
	{
		Bitmap(int width, int height) { Width = width; Height = height; pixels = new int[width * height]; }
		readonly int[] pixels;
		public int Width { get; private set; }
		public int Height { get; private set; }
		public static Bitmap CreateBitmap(int width, int height, Config config) => new Bitmap(width, height);
		public int GetPixel(int x, int y) => pixels[y * Width + x];
		public void SetPixel(int x, int y, int color) => pixels[y * Width + x] = color;
		public void Recycle() { }

		public sealed partial class Config : Java.Lang.Object
		{
			Config() { }
			public static Config Argb8888 { get; } = new Config();
		}
	}
}

namespace Android.Graphics.Drawables
{
	public partial class BitmapDrawable : Drawable
	{
		public BitmapDrawable(Bitmap bitmap) { Bitmap = bitmap; }
		public Bitmap Bitmap { get; private set; }
	}
}
