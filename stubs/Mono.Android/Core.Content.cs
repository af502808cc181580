// Stand-in for the Android host (Mono.Android), not the real one: Android.Content, Android.Content.Res, Android.Content.PM.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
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
		public string GetString(int resId) => Resources.GetString(resId);

		public virtual ContentResolver ContentResolver => ContentResolver.Instance;
		public virtual Java.Lang.Object GetSystemService(string name) => AndroidHost.GetService(name);

		public virtual void StartActivity(Intent intent) => AndroidHost.Start(null, intent, -1);
	}

	public partial class ContextWrapper : Context { }

	public partial class ContentResolver : Java.Lang.Object
	{
		internal static readonly ContentResolver Instance = new ContentResolver();
	}

	[Flags]
	public enum ActivityFlags { NoAnimation = 0x10000, ClearTop = 0x4000000, NewTask = 0x10000000, SingleTop = 0x20000000, ClearTask = 0x8000 }

	/// <summary>Names the activity to start (its type) or an action no activity of the app handles; keeps its extras.</summary>
	public partial class Intent : Java.Lang.Object
	{
		internal Type Component;
		public Intent() { }
		public Intent(string action) { Action = action; }
		public Intent(Context packageContext, Type type) { Component = type; }
		public string Action { get; set; }
		public ActivityFlags Flags { get; set; }
		public Bundle Extras { get; private set; }

		public Intent AddFlags(ActivityFlags flags) { Flags |= flags; return this; }
		public Intent PutExtra(string name, string value) { (Extras ??= new Bundle()).PutString(name, value); return this; }
		public string GetStringExtra(string name) => Extras?.GetString(name);
	}
}

namespace Android.Content.Res
{
	public enum Orientation { Undefined = 0, Portrait = 1, Landscape = 2 }

	public partial class Configuration : Java.Lang.Object
	{
		public Orientation Orientation { get; set; } = Orientation.Portrait;
	}

	/// <summary>The app's resources: strings from Resources/values/*.xml found by the app's Resource.String ids.</summary>
	public partial class Resources : Java.Lang.Object
	{
		internal static readonly Resources Instance = new Resources();
		Dictionary<int, string> names;
		Dictionary<string, string> strings;

		internal static Type AppResourceClass(string nested) =>
			AppDomain.CurrentDomain.GetAssemblies().Where(a => !a.IsDynamic && a.GetName().Name != "Mono.Android")
				.SelectMany(a => { try { return a.GetTypes(); } catch (ReflectionTypeLoadException e) { return e.Types.Where(t => t != null); } })
				.FirstOrDefault(t => t.DeclaringType != null && t.Name == nested && t.DeclaringType.FullName.EndsWith(".Resource") && t.DeclaringType.DeclaringType == null);

		internal string GetStringByName(string name)
		{
			if (strings == null)
			{
				var found = new Dictionary<string, string>();
				var dir = Path.Combine(AppContext.BaseDirectory, "Resources", "values");
				if (Directory.Exists(dir))
					foreach (var f in Directory.GetFiles(dir, "*.xml"))
						foreach (var e in XDocument.Load(f).Descendants("string"))
							found[(string)e.Attribute("name")] = e.Value;
				strings = found;
			}
			return strings.TryGetValue(name, out var v) ? v : null;
		}

		public string GetString(int id)
		{
			if (names == null)
			{
				var t = AppResourceClass("String");
				names = t == null ? new Dictionary<int, string>() : t.GetFields(BindingFlags.Public | BindingFlags.Static).Where(f => f.FieldType == typeof(int))
					.GroupBy(f => (int)f.GetValue(null)).ToDictionary(g => g.Key, g => g.First().Name);
			}
			if (!names.TryGetValue(id, out var name)) throw new NotFoundException("String resource ID #0x" + id.ToString("x"));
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
	public enum LaunchMode { Multiple = 0, SingleTop = 1, SingleTask = 2, SingleInstance = 3 }
	public enum ScreenOrientation { Unspecified = -1, Landscape = 0, Portrait = 1, SensorPortrait = 7 }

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
