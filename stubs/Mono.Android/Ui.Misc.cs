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
		public GravityFlags Gravity { get; set; }
		public int X { get; set; }
		public int Y { get; set; }
	}

	/// <summary>An activity's or dialog's window: keeps its flags, size and gravity.</summary>
	public partial class Window : Java.Lang.Object
	{
		public WindowManagerLayoutParams Attributes { get; set; } = new WindowManagerLayoutParams();
		public void AddFlags(WindowManagerFlags flags) => Attributes.Flags |= flags;
		public void ClearFlags(WindowManagerFlags flags) => Attributes.Flags &= ~flags;
		public void SetFlags(WindowManagerFlags flags, WindowManagerFlags mask) => Attributes.Flags = (Attributes.Flags & ~mask) | (flags & mask);
		public void SetLayout(int width, int height) { Attributes.Width = width; Attributes.Height = height; }
		public void SetGravity(GravityFlags gravity) => Attributes.Gravity = gravity;
	}

	/// <summary>The stand-in screen (see DisplayMetrics), upright.</summary>
	public partial class Display : Java.Lang.Object
	{
		public SurfaceOrientation Rotation { get; set; } = SurfaceOrientation.Rotation0;
		/// <summary>
		/// Only the pixel size is filled in. Android also sets density, densityDpi, scaledDensity
		/// and the dpi fields.
		/// </summary>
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
		/// <summary>
		/// Nothing is shown or hidden and each call returns true, where Android returns whether the
		/// request was accepted. The view and flags are ignored.
		/// </summary>
		public bool ShowSoftInput(View view, ShowFlags flags) { HostKeyboardShown = true; return true; }
		public bool HideSoftInputFromWindow(Android.OS.IBinder windowToken, HideSoftInputFlags flags) { HostKeyboardShown = false; return true; }
		public void ToggleSoftInput(ShowFlags showFlags, HideSoftInputFlags hideFlags) { HostKeyboardShown = !HostKeyboardShown; }
		public void RestartInput(View view) { }
	}
}

namespace Android.Views.Animations
{
	public enum RepeatMode { Restart = 1, Reverse = 2 }

	/// <summary>No drawing happens: starting an animation posts its end (AnimationEnd) to the UI thread.</summary>
	public abstract partial class Animation : Java.Lang.Object
	{
		public long Duration { get; set; }
		public long StartOffset { get; set; }
		public RepeatMode RepeatMode { get; set; } = RepeatMode.Restart;
		public int RepeatCount { get; set; }
		public event EventHandler<AnimationEndEventArgs> AnimationEnd;
		internal void RunOn(View v)
		{
			// Duration, StartOffset and repeats are ignored and the end is posted at once, where
			// Android raises it after the animation has run. A negative (infinite) RepeatCount
			// gets no end, as on Android.
			if (RepeatCount >= 0) v.Post(() => AnimationEnd?.Invoke(this, new AnimationEndEventArgs(this)));
		}
		public partial class AnimationEndEventArgs : EventArgs { public AnimationEndEventArgs(Animation a) { Animation = a; } public Animation Animation { get; private set; } }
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
		public void SetText(string text) => Text = text;
		public void Show() { lock (Android.App.AndroidHost.Log) Android.App.AndroidHost.Log.Add("toast: " + Text); }
	}

	/// <summary>A pop-up over the activity: ShowAsDropDown/ShowAtLocation make it the top window in AndroidHost.Windows, Dismiss removes it.</summary>
	public partial class PopupWindow : Java.Lang.Object
	{
		public PopupWindow(View contentView, int width, int height, bool focusable) { ContentView = contentView; Width = width; Height = height; Focusable = focusable; }
		public View ContentView { get; set; }
		public int Width { get; set; }
		public int Height { get; set; }
		public bool Focusable { get; set; }
		public bool IsShowing { get; private set; }
		public event EventHandler DismissEvent;

		void Open()
		{
			if (IsShowing) return;
			IsShowing = true;
			lock (Android.App.AndroidHost.Windows) Android.App.AndroidHost.Windows.Add(this);
		}
		public void ShowAsDropDown(View anchor) => Open();
		/// <summary>
		/// The anchor, gravity and offsets are ignored. Android positions the pop-up from them.
		/// </summary>
		public void ShowAtLocation(View parent, GravityFlags gravity, int x, int y) => Open();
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
		/// <summary>The title of the page loaded, or the error it got instead (the page is read, not drawn).</summary>
		public string Title { get; private set; }
		public void LoadUrl(string url)
		{
			// Loading the address already shown does nothing here, where Android loads it again.
			if (url == Url) return;
			history.Add(url);
			Title = Read(url);
		}
		public bool CanGoBack() => history.Count > 1;
		public void GoBack() { if (CanGoBack()) { history.RemoveAt(history.Count - 1); Title = Read(Url); } }

		static string Read(string url)
		{
			try
			{
				using var http = new System.Net.Http.HttpClient { Timeout = TimeSpan.FromSeconds(10) };
				// The page is fetched synchronously on the calling thread for up to ten seconds,
				// where Android's LoadUrl returns at once and loads in the background.
				using var r = http.GetAsync(url).GetAwaiter().GetResult();
				if (!r.IsSuccessStatusCode) return "HTTP " + (int)r.StatusCode;
				var m = System.Text.RegularExpressions.Regex.Match(r.Content.ReadAsStringAsync().GetAwaiter().GetResult(), "<title>([^<]*)</title>", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
				return m.Groups[1].Value.Trim();
			}
			catch (Exception e) { return e.Message; }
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
	/// <summary>A decoded image: its size and the file it came from (nothing is drawn).</summary>
	public sealed partial class Bitmap : Java.Lang.Object
	{
		internal Bitmap(int width, int height, string source) { Width = width; Height = height; Source = source; }
		public int Width { get; private set; }
		public int Height { get; private set; }
		public string Source { get; private set; }
	}

	public static partial class BitmapFactory
	{
		/// <summary>Reads a PNG, JPEG or GIF file's size; null when the file is missing or no such image, as Android.</summary>
		public static Bitmap DecodeFile(string pathName)
		{
			byte[] b;
			try { b = System.IO.File.ReadAllBytes(pathName); } catch (System.IO.IOException) { return null; } catch (UnauthorizedAccessException) { return null; }
			int Be16(int i) => b[i] << 8 | b[i + 1];
			// BMP and WebP files give null here, though Android decodes them.
			if (b.Length >= 24 && b[0] == 0x89 && b[1] == (byte)'P' && b[2] == (byte)'N' && b[3] == (byte)'G')
				return new Bitmap(Be16(16) << 16 | Be16(18), Be16(20) << 16 | Be16(22), pathName);
			if (b.Length >= 10 && b[0] == (byte)'G' && b[1] == (byte)'I' && b[2] == (byte)'F')
				return new Bitmap(b[6] | b[7] << 8, b[8] | b[9] << 8, pathName);
			if (b.Length >= 4 && b[0] == 0xFF && b[1] == 0xD8)
				for (int i = 2; i + 9 < b.Length && b[i] == 0xFF;)
				{
					int marker = b[i + 1];
					if (marker >= 0xC0 && marker <= 0xCF && marker != 0xC4 && marker != 0xC8 && marker != 0xCC)
						return new Bitmap(Be16(i + 7), Be16(i + 5), pathName);
					i += 2 + Be16(i + 2);
				}
			return null;
		}
	}
}

namespace Android.Graphics.Drawables
{
	public partial class BitmapDrawable : Drawable
	{
		public BitmapDrawable(Bitmap bitmap) { Bitmap = bitmap; }
		public BitmapDrawable(Android.Content.Res.Resources res, Bitmap bitmap) : this(bitmap) { }
		public Bitmap Bitmap { get; private set; }
	}
}
