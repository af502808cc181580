// Stand-in for the Android host (Mono.Android), not the real one: the host the device program drives.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using Android.Content;
using Android.OS;

namespace Android.App
{
	/// <summary>Boots the app, keeps its activity stack and windows, runs its UI thread and plays its devices.</summary>
	public static class AndroidHost
	{
		static readonly List<Activity> stack = new List<Activity>();
		static readonly Dictionary<string, Java.Lang.Object> services = new Dictionary<string, Java.Lang.Object>();

		public static string DataDir { get; private set; }
		public static string VersionName { get; private set; }
		public static string PackageName { get; private set; }
		public static Application Application { get; private set; }
		internal static Android.Content.PM.PackageManager PackageManagerInstance { get; } = new Android.Content.PM.PackageManager();

		/// <summary>Open dialogs and popups, top last.</summary>
		public static IList<object> Windows { get; } = new SyncList<object>();
		/// <summary>Toasts ("toast: …"), Log.* lines ("log: …"), crashes ("crash: …") and intents nothing in the app handles ("intent: …").</summary>
		public static IList<string> Log { get; } = new SyncList<string>();
		/// <summary>How long Run waits, with nothing queued, for async work still running (an answer from the server, a print).</summary>
		public static int SettleMillis { get; set; } = 15000;
		/// <summary>The bytes the Bluetooth printer got.</summary>
		public static string PrinterFile => Path.Combine(DataDir, "printer.out");

		public static Activity TopActivity { get { lock (stack) return stack.LastOrDefault(); } }
		public static IReadOnlyList<Activity> Activities { get { lock (stack) return stack.ToArray(); } }

		/// <summary>Starts the UI thread and the application context, then starts the main activity and waits until it settles.</summary>
		public static void Boot(Type mainActivity, string dataDir, string versionName)
		{
			DataDir = Path.GetFullPath(dataDir);
			Directory.CreateDirectory(DataDir);
			// As on Android, the personal folder (Environment.SpecialFolder.Personal) is the app's files folder in the data folder.
			Directory.CreateDirectory(Path.Combine(DataDir, "files"));
			Environment.SetEnvironmentVariable("HOME", Path.Combine(DataDir, "files"));
			Environment.SetEnvironmentVariable("XDG_DOCUMENTS_DIR", Path.Combine(DataDir, "files"));
			VersionName = versionName;
			PackageName = mainActivity.Namespace;
			Looper.Prepare();
			Application = new Application();
			Run(() => Application.StartActivity(new Intent(Application, mainActivity)));
		}

		/// <summary>Runs the action on the UI thread, then waits until the UI thread is idle and posted work and awaits have settled.</summary>
		public static void Run(Action action)
		{
			var loop = Looper.MainLooper.Loop;
			if (action != null)
			{
				using var done = new ManualResetEventSlim();
				loop.Post(_ => { try { action(); } finally { done.Set(); } }, null);
				done.Wait();
			}
			var quiet = DateTime.UtcNow;
			while (true)
			{
				Thread.Sleep(20);
				if (Volatile.Read(ref loop.Pending) > 0) { quiet = DateTime.UtcNow; continue; }
				var ms = (DateTime.UtcNow - quiet).TotalMilliseconds;
				if (ms >= 150 && Volatile.Read(ref loop.Operations) <= 0) return;
				if (ms >= SettleMillis) return;
			}
		}

		/// <summary>The back key: closes a cancelable top dialog or a pop-up, else goes to the top activity.</summary>
		public static void Back()
		{
			Run(() =>
			{
				var w = Windows.LastOrDefault();
				if (w is Dialog d) { if (d.HostCancelable) d.Dismiss(); }
				else if (w is Android.Widget.PopupWindow p) p.Dismiss();
				else TopActivity?.OnBackPressed();
			});
		}

		/// <summary>The reader of codes open now (set by whatever reads barcodes); Scan hands it the code on the UI thread.</summary>
		public static Action<string> Scanner { get; set; }

		public static void Scan(string code)
		{
			Run(() => { if (Scanner != null) Scanner(code); else Log.Add("scan: no reader open"); });
		}

		/// <summary>Gives the GPS a fix and tells the location listeners.</summary>
		public static void SetLocation(double lat, double lon)
		{
			Run(() => Android.Locations.LocationManager.SetFix(lat, lon));
		}

		internal static Java.Lang.Object GetService(string name)
		{
			lock (services)
			{
				if (!services.TryGetValue(name, out var s))
				{
					s = name switch
					{
						Context.LocationService => new Android.Locations.LocationManager(),
						Context.UsbService => new Android.Hardware.Usb.UsbManager(),
						Context.InputMethodService => new Android.Views.InputMethods.InputMethodManager(),
						_ => null,
					};
					services[name] = s;
				}
				return s;
			}
		}

		/// <summary>Starts the activity the intent names, on the UI thread after the caller's code, as Android does.
		/// An open activity of that type comes back to the front instead with ReorderToFront, with ClearTop or launch mode
		/// SingleTask/SingleInstance (which first finish those above it), and with SingleTop when it is already in front.
		/// An intent naming no activity of the app (an action for the system) is only written to the log.</summary>
		internal static void Start(Activity caller, Intent intent, int requestCode)
		{
			if (intent.Component == null)
			{
				Log.Add("intent: " + intent);
				return;
			}
			new Handler(Looper.MainLooper).Post(() =>
			{
				var below = TopActivity;
				var attr = intent.Component.GetCustomAttribute<ActivityAttribute>();
				var mode = attr?.LaunchMode ?? 0;
				bool clearTop = (intent.Flags & ActivityFlags.ClearTop) != 0 || mode == Android.Content.PM.LaunchMode.SingleTask || mode == Android.Content.PM.LaunchMode.SingleInstance;
				var open = clearTop || (intent.Flags & ActivityFlags.ReorderToFront) != 0 ? Activities.LastOrDefault(a => a.GetType() == intent.Component && !a.IsFinishing)
					: (mode == Android.Content.PM.LaunchMode.SingleTop || (intent.Flags & ActivityFlags.SingleTop) != 0) && below?.GetType() == intent.Component ? below : null;
				if (open != null)
				{
					if (clearTop)
						foreach (var a in Activities.Reverse().TakeWhile(a => a != open)) { Remove(a); a.HostDestroy(); }
					else if (open != below)
					{
						if (below != null && below.Resumed) below.HostPause();
						lock (stack) { stack.Remove(open); stack.Add(open); }
					}
					if (!open.Resumed) open.HostResume();
					return;
				}
				if (below != null && below.Resumed) below.HostPause();
				var act = (Activity)Activator.CreateInstance(intent.Component);
				act.Intent = intent;
				act.Caller = caller;
				act.RequestCode = requestCode;
				var label = attr?.Label;
				act.Title = label != null && label.StartsWith("@string/") ? Android.Content.Res.Resources.Instance.GetStringByName(label.Substring(8)) : label;
				lock (stack) stack.Add(act);
				act.HostCreate();
				if (act.IsFinishing) return;
				act.HostStart();
				act.HostResume();
			});
		}

		/// <summary>Finishes the activity on the UI thread: pauses it, tells the activity that started it for a result,
		/// resumes the one below and destroys it.</summary>
		internal static void Finish(Activity act)
		{
			act.IsFinishing = true;
			new Handler(Looper.MainLooper).Post(() =>
			{
				if (!Activities.Contains(act)) return;
				bool wasTop = TopActivity == act;
				Remove(act);
				var top = TopActivity;
				if (wasTop && top != null && !top.Resumed && !top.IsFinishing) top.HostResume();
				act.HostDestroy();
				if (top == null) Log.Add("app: closed");
			});
		}

		/// <summary>Pauses the activity, takes it off the stack and tells the activity that started it for a result
		/// (Canceled: the app sets none).</summary>
		static void Remove(Activity act)
		{
			act.IsFinishing = true;
			if (act.Resumed) act.HostPause();
			lock (stack) stack.Remove(act);
			var caller = act.Caller;
			if (act.RequestCode >= 0 && caller != null && Activities.Contains(caller))
				caller.HostResult(act.RequestCode, Result.Canceled, null);
		}

		sealed class SyncList<T> : IList<T>
		{
			readonly List<T> items = new List<T>();
			public T this[int index] { get { lock (items) return items[index]; } set { lock (items) items[index] = value; } }
			public int Count { get { lock (items) return items.Count; } }
			public bool IsReadOnly => false;
			public void Add(T item) { lock (items) items.Add(item); }
			public void Clear() { lock (items) items.Clear(); }
			public bool Contains(T item) { lock (items) return items.Contains(item); }
			/// <summary>Copies what fits, so a copy sized by an earlier Count holds while other threads add.</summary>
			public void CopyTo(T[] array, int arrayIndex) { lock (items) items.CopyTo(0, array, arrayIndex, Math.Min(items.Count, array.Length - arrayIndex)); }
			public int IndexOf(T item) { lock (items) return items.IndexOf(item); }
			public void Insert(int index, T item) { lock (items) items.Insert(index, item); }
			public bool Remove(T item) { lock (items) return items.Remove(item); }
			public void RemoveAt(int index) { lock (items) items.RemoveAt(index); }
			/// <summary>Enumerates a snapshot, so other threads may add meanwhile.</summary>
			public IEnumerator<T> GetEnumerator() { T[] copy; lock (items) copy = items.ToArray(); return ((IEnumerable<T>)copy).GetEnumerator(); }
			IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
		}
	}
}
