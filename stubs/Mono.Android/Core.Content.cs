// Stand-in for the Android host (Mono.Android), not the real one: Android.Content, Android.Content.Res, Android.Content.PM.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Android.App;
using Android.OS;

namespace Android.Content
{
	/// <summary>One context does the work of all: the application, services, resources and files of the stand-in device.</summary>
	public abstract partial class Context : Java.Lang.Object
	{
		public const string InputMethodService = "input_method";
		public const string LocationService = "location";
		public const string UsbService = "usb";

		public virtual Context ApplicationContext => AndroidHost.Application;
		public virtual string PackageName => AndroidHost.PackageName;
		public virtual PM.PackageManager PackageManager => AndroidHost.PackageManagerInstance;
		public virtual Res.Resources Resources => Res.Resources.Instance;
		/// <summary>The app's cache folder, in the data folder.</summary>
		public virtual Java.IO.File CacheDir { get { var f = new Java.IO.File(System.IO.Path.Combine(AndroidHost.DataDir, "cache")); System.IO.Directory.CreateDirectory(f.AbsolutePath); return f; } }
		public string GetString(int resId) => Resources.GetString(resId);

		public virtual Java.Lang.Object GetSystemService(string name) => AndroidHost.GetService(name);

		public virtual void StartActivity(Intent intent) => AndroidHost.Start(null, intent, -1);
	}

	public partial class ContextWrapper : Context { }

	[Flags]
	public enum ActivityFlags { NoAnimation = 0x10000, ReorderToFront = 0x20000, ClearTop = 0x4000000, SingleTop = 0x20000000 }

	/// <summary>Names the activity to start (its type) or an action no activity of the app handles; keeps its extras.</summary>
	public partial class Intent : Java.Lang.Object
	{
		internal Type Component;
		public Intent(string action) { Action = action; }
		public Intent(string action, Android.Net.Uri uri) { Action = action; Data = uri; }
		public Intent(Context packageContext, Type type) { Component = type; }

		public const string ActionView = "android.intent.action.VIEW";
		public const string ActionSend = "android.intent.action.SEND";
		public const string ActionSendMultiple = "android.intent.action.SEND_MULTIPLE";
		public const string ExtraStream = "android.intent.extra.STREAM";
		public const string ExtraSubject = "android.intent.extra.SUBJECT";
		public const string ExtraText = "android.intent.extra.TEXT";

		public string Action { get; }
		public Android.Net.Uri Data { get; }
		public string Type { get; private set; }
		public ActivityFlags Flags { get; private set; }
		internal Bundle Extras { get; private set; }

		public Intent AddFlags(ActivityFlags flags) { Flags |= flags; return this; }
		public Intent SetType(string type) { Type = type; return this; }
		public Intent PutExtra(string name, string value) { (Extras ??= new Bundle()).PutString(name, value); return this; }
		public Intent PutParcelableArrayListExtra(string name, IList<IParcelable> value) { (Extras ??= new Bundle()).Values[name] = value; return this; }
		public string GetStringExtra(string name) => Extras?.GetString(name);

		/// <summary>The system's "share with" chooser over the target intent.</summary>
		public static Intent CreateChooser(Intent target, string title) => new Intent("android.intent.action.CHOOSER") { chooserTarget = target };
		Intent chooserTarget;

		/// <summary>How the device log shows an intent no activity of the app handles.</summary>
		public override string ToString() =>
			chooserTarget != null ? Action + " " + chooserTarget
			: string.Join(" ", new[] { Action, Data?.ToString(), Type }.Concat(Extras?.Values.Select(kv => kv.Key + "=" + (kv.Value is System.Collections.IEnumerable e && !(kv.Value is string) ? string.Join(",", e.Cast<object>()) : kv.Value)) ?? Enumerable.Empty<string>()).Where(x => !string.IsNullOrEmpty(x)));
	}
}

namespace Android.Content.Res
{
	public partial class Configuration : Java.Lang.Object { }

	/// <summary>The app's resources: strings from Resources/values/*.xml found by the app's Resource.String ids.</summary>
	public partial class Resources : Java.Lang.Object
	{
		internal static readonly Resources Instance = new Resources();
		public Android.Util.DisplayMetrics DisplayMetrics { get; } = new Android.Util.DisplayMetrics();
		Dictionary<string, string> strings;

		/// <summary>The value of &lt;string name="…"&gt; in Resources/values/*.xml beside the program; null when there is none.</summary>
		internal string GetStringByName(string name)
		{
			if (strings == null)
			{
				var found = new Dictionary<string, string>();
				var dir = Path.Combine(AppContext.BaseDirectory, "Resources", "values");
				if (Directory.Exists(dir))
					foreach (var f in Directory.GetFiles(dir, "*.xml"))
						foreach (var e in XDocument.Load(f).Descendants("string"))
							found[(string)e.Attribute("name")] = e.Value.Replace("\\n", "\n").Replace("\\'", "'").Replace("\\\"", "\"");
				strings = found;
			}
			return strings.TryGetValue(name, out var v) ? v : null;
		}

		public string GetString(int id)
		{
			var name = Android.Views.ResourceNames.Name("String", id) ?? throw new NotFoundException("String resource ID #0x" + id.ToString("x"));
			return GetStringByName(name) ?? throw new NotFoundException("String resource " + name);
		}

		public partial class NotFoundException : Exception
		{
			public NotFoundException(string message) : base(message) { }
		}
	}
}

namespace Android.Content.PM
{
	[Flags]
	public enum ConfigChanges { Orientation = 0x80, KeyboardHidden = 0x20, ScreenSize = 0x400 }
	public enum LaunchMode { SingleTop = 1, SingleTask = 2, SingleInstance = 3 }
	public enum ScreenOrientation { Portrait = 1, SensorPortrait = 7 }

	public partial class PackageInfo : Java.Lang.Object
	{
		public string PackageName { get; internal set; }
		public string VersionName { get; internal set; }
	}

	/// <summary>Knows one package, the app's, with the version name the host was booted with.</summary>
	public partial class PackageManager : Java.Lang.Object
	{
		public partial class NameNotFoundException : Exception
		{
			public NameNotFoundException(string name) : base(name) { }
		}

		public virtual PackageInfo GetPackageInfo(string packageName, int flags)
		{
			if (packageName != AndroidHost.PackageName) throw new NameNotFoundException(packageName);
			return new PackageInfo { PackageName = packageName, VersionName = AndroidHost.VersionName };
		}
	}
}
