// Stand-in for the Android host (Mono.Android), not the real one: Android.App (activities, application, dialogs, attributes).
using System;
using System.Collections.Generic;
using Android.Content;
using Android.OS;
using Android.Views;

namespace Android.App
{
	public enum Result { Canceled = 0 }

	[AttributeUsage(AttributeTargets.Class, AllowMultiple = false, Inherited = false)]
	public sealed partial class ActivityAttribute : Attribute
	{
		public string Label { get; set; }
		public bool MainLauncher { get; set; }
		public string Theme { get; set; }
		public Android.Content.PM.ConfigChanges ConfigurationChanges { get; set; }
		public Android.Content.PM.ScreenOrientation ScreenOrientation { get; set; }
		public Android.Content.PM.LaunchMode LaunchMode { get; set; }
		public SoftInput WindowSoftInputMode { get; set; }
	}

	public partial class Application : ContextWrapper
	{
		/// <summary>The application context of the running app.</summary>
		public static Context Context => AndroidHost.Application;
	}

	public partial class Activity : ContextWrapper
	{
		internal Activity Caller;
		internal int RequestCode = -1;
		internal bool Resumed;
		View content;
		ActionBar actionBar;

		public Intent Intent { get; internal set; }
		public string Title { get; set; }
		public bool IsFinishing { get; internal set; }
		public bool IsDestroyed { get; private set; }
		/// <summary>True while this is the resumed activity in front.</summary>
		public bool HasWindowFocus => Resumed && AndroidHost.TopActivity == this;
		public ActionBar ActionBar => actionBar ??= new ActionBar();
		public Window Window { get; } = new Window();
		public IWindowManager WindowManager { get; } = new HostWindowManager();
		public LayoutInflater LayoutInflater => LayoutInflater.From(this);
		/// <summary>The content view as set, for the device to read and tap.</summary>
		public View HostContentView => content;

		protected virtual void OnCreate(Bundle savedInstanceState) { }
		protected virtual void OnStart() { }
		protected virtual void OnResume() { }
		protected virtual void OnPause() { }
		protected virtual void OnDestroy() { }
		protected virtual void OnSaveInstanceState(Bundle outState) { }
		protected virtual void OnActivityResult(int requestCode, Result resultCode, Intent data) { }
		public virtual void OnConfigurationChanged(Android.Content.Res.Configuration newConfig) { }
		public virtual void OnBackPressed() => Finish();
		/// <summary>
		/// Always returns true and changes nothing, unlike Android, where the call turns the
		/// feature on for the window.
		/// </summary>
		public bool RequestWindowFeature(WindowFeatures featureId) => true;

		internal void HostCreate() { OnCreate(null); }
		internal void HostStart() { OnStart(); }
		internal void HostResume() { Resumed = true; OnResume(); }
		internal void HostPause() { Resumed = false; OnPause(); }
		internal void HostDestroy() { OnDestroy(); IsDestroyed = true; }
		internal void HostResult(int requestCode, Result resultCode, Intent data) { OnActivityResult(requestCode, resultCode, data); }

		public virtual void SetContentView(int layoutResID) => SetContentView(LayoutInflater.From(this).Inflate(layoutResID, null));
		public virtual void SetContentView(View view) { content = view; }
		public T FindViewById<T>(int id) where T : View => content?.FindViewById<T>(id);
		public View FindViewById(int id) => content?.FindViewById(id);

		public void RunOnUiThread(Action action)
		{
			// A thread with any looper runs the action at once here, but Android runs it at once
			// only on the UI thread and posts it otherwise.
			if (Looper.MyLooper() != null) action(); else new Handler(Looper.MainLooper).Post(action);
		}

		public override void StartActivity(Intent intent) => AndroidHost.Start(this, intent, -1);
		public void StartActivityForResult(Intent intent, int requestCode) => AndroidHost.Start(this, intent, requestCode);
		public virtual void Finish() => AndroidHost.Finish(this);
	}

	/// <summary>The system bar of an activity; keeps the custom view the app puts there.</summary>
	public partial class ActionBar : Java.Lang.Object
	{
		public View CustomView { get; private set; }
		public Android.Graphics.Drawables.Drawable BackgroundDrawable { get; private set; }
		public bool IsShowing { get; private set; } = true;
		public void Hide() { IsShowing = false; }
		/// <summary>
		/// These display setters ignore their argument, unlike Android, where each one changes what
		/// the bar shows.
		/// </summary>
		public void SetDisplayUseLogoEnabled(bool useLogo) { }
		public void SetDisplayShowTitleEnabled(bool showTitle) { }
		public void SetDisplayShowHomeEnabled(bool showHome) { }
		public void SetDisplayShowCustomEnabled(bool showCustom) { }
		public void SetCustomView(View view, LayoutParams layoutParams) { CustomView = view; view.LayoutParameters = layoutParams; }
		public void SetBackgroundDrawable(Android.Graphics.Drawables.Drawable d) { BackgroundDrawable = d; }

		public new partial class LayoutParams : ViewGroup.MarginLayoutParams
		{
			public LayoutParams(int width, int height, GravityFlags gravity) : base(width, height) { Gravity = gravity; }
			public GravityFlags Gravity { get; set; }
		}
	}

	public partial class PendingIntent : Java.Lang.Object
	{
		/// <summary>
		/// Ignores every argument and returns a new empty object, unlike Android, whose pending
		/// intent sends the given broadcast when it fires.
		/// </summary>
		public static PendingIntent GetBroadcast(Context context, int requestCode, Intent intent, PendingIntentFlags flags) => new PendingIntent();
	}

	[Flags]
	public enum PendingIntentFlags { UpdateCurrent = 0x8000000 }

	/// <summary>A window over the activity: shown, it is the top of AndroidHost.Windows until dismissed.</summary>
	public partial class Dialog : Java.Lang.Object
	{
		protected internal readonly List<(string Text, Action Press)> buttons = new List<(string Text, Action Press)>();
		bool cancelable = true;

		public Dialog(Context context) { Context = context; }

		public Context Context { get; }
		public bool IsShowing { get; private set; }
		public Window Window { get; } = new Window();
		public IReadOnlyList<(string Text, Action Press)> HostButtons => buttons;
		public string HostTitle { get; protected set; }
		public string HostMessage { get; protected set; }
		public View HostView { get; protected set; }
		public bool HostCancelable => cancelable;

		public event EventHandler DismissEvent;

		public virtual void SetTitle(string title) { HostTitle = title; }
		public void SetContentView(View view) { HostView = view; }
		public void SetCancelable(bool flag) { cancelable = flag; }
		public void SetCanceledOnTouchOutside(bool cancel) { }
		public bool RequestWindowFeature(int featureId) => true;

		public virtual void Show()
		{
			if (IsShowing) return;
			IsShowing = true;
			AndroidHost.Windows.Add(this);
		}

		public virtual void Dismiss()
		{
			if (!IsShowing) return;
			IsShowing = false;
			AndroidHost.Windows.Remove(this);
			DismissEvent?.Invoke(this, EventArgs.Empty);
		}
	}

	public partial class AlertDialog : Dialog
	{
		protected AlertDialog(Context context) : base(context) { }

		public void SetMessage(string message) { HostMessage = message; }
		public void SetMessage(Java.Lang.ICharSequence message) { HostMessage = message?.ToString(); }
		public void SetButton(string text, EventHandler<DialogClickEventArgs> handler) { AddButton(text, -1, handler); }

		/// <summary>A press runs the handler and then dismisses the dialog, as Android does.</summary>
		internal void AddButton(string text, int which, EventHandler<DialogClickEventArgs> handler)
		{
			buttons.Add((text, () =>
			{
				handler?.Invoke(this, new DialogClickEventArgs(which));
				Dismiss();
			}));
		}

		public partial class Builder : Java.Lang.Object
		{
			readonly AlertDialog dialog;
			public Builder(Context context) { dialog = new AlertDialog(context); }

			public Builder SetTitle(string title) { dialog.SetTitle(title); return this; }
			public Builder SetMessage(string message) { dialog.SetMessage(message); return this; }
			public Builder SetCancelable(bool cancelable) { dialog.SetCancelable(cancelable); return this; }
			/// <summary>Choosing an item runs the handler and leaves the dialog open, as Android does.</summary>
			public Builder SetSingleChoiceItems(string[] items, int checkedItem, EventHandler<DialogClickEventArgs> handler)
			{
				for (int i = 0; i < items.Length; i++)
				{
					int which = i;
					// Items become plain buttons and checkedItem is ignored, unlike Android, which
					// shows them as a list with that item already checked.
					dialog.buttons.Add((items[i], () => handler?.Invoke(dialog, new DialogClickEventArgs(which))));
				}
				return this;
			}
			public Builder SetPositiveButton(string text, EventHandler<DialogClickEventArgs> handler) { dialog.AddButton(text, -1, handler); return this; }
			public Builder SetNegativeButton(string text, EventHandler<DialogClickEventArgs> handler) { dialog.AddButton(text, -2, handler); return this; }
			public Builder SetNeutralButton(string text, EventHandler<DialogClickEventArgs> handler) { dialog.AddButton(text, -3, handler); return this; }
			/// <summary>
			/// Returns the one dialog the builder made, so repeated calls share it, unlike Android,
			/// where each Create builds a new dialog.
			/// </summary>
			public AlertDialog Create() => dialog;
			public AlertDialog Show() { dialog.Show(); return dialog; }
		}
	}

	public partial class ProgressDialog : AlertDialog
	{
		public ProgressDialog(Context context) : base(context) { }
		public bool Indeterminate { get; set; }
	}
}

namespace Android.Content
{
	public partial class DialogClickEventArgs : EventArgs
	{
		public DialogClickEventArgs(int which) { Which = which; }
		public int Which { get; }
	}
}
