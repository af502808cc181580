// Stand-in for the Android host (Mono.Android), not the real one: layout inflation from Resources/layout/*.xml and resource names.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using Android.Content;
using Android.Util;

namespace Android.Views
{
	/// <summary>Names of the app's resources: reflection on its generated Resource class (the loaded type named *.Resource with a nested Layout).</summary>
	public static partial class ResourceNames
	{
		static Type resource;
		static readonly Dictionary<string, Dictionary<int, string>> byId = new Dictionary<string, Dictionary<int, string>>();
		static readonly Dictionary<string, Dictionary<string, int>> byName = new Dictionary<string, Dictionary<string, int>>();

		static Type Resource
		{
			get
			{
				if (resource != null) return resource;
				var own = typeof(ResourceNames).Assembly;
				foreach (var a in AppDomain.CurrentDomain.GetAssemblies())
				{
					if (a == own || a.IsDynamic) continue;
					Type[] types;
					try { types = a.GetTypes(); } catch (ReflectionTypeLoadException e) { types = e.Types.Where(t => t != null).ToArray(); }
					var t = types.FirstOrDefault(x => x.FullName != null && x.FullName.EndsWith(".Resource") && x.GetNestedType("Layout") != null);
					if (t != null) return resource = t;
				}
				return null;
			}
		}

		static void Load(string kind)
		{
			lock (byId)
			{
				if (byId.ContainsKey(kind) || Resource == null) return;
				var ids = new Dictionary<int, string>();
				var names = new Dictionary<string, int>();
				var nested = Resource.GetNestedType(kind);
				if (nested != null)
					foreach (var f in nested.GetFields(BindingFlags.Public | BindingFlags.Static).Where(f => f.FieldType == typeof(int)))
					{
						int v = (int)f.GetValue(null);
						ids.TryAdd(v, f.Name);
						names[f.Name] = v;
					}
				byName[kind] = names;
				byId[kind] = ids;
			}
		}

		/// <summary>The name of a resource id of a kind ("Id", "Layout", "Drawable", "String"…); null when unknown.</summary>
		public static string Name(string kind, int id) { Load(kind); lock (byId) return byId.TryGetValue(kind, out var d) && d.TryGetValue(id, out var n) ? n : null; }
		/// <summary>The value of a named resource of a kind; 0 when unknown.</summary>
		public static int Value(string kind, string name) { Load(kind); lock (byId) return name != null && byName.TryGetValue(kind, out var d) && d.TryGetValue(name, out var v) ? v : 0; }

		public static string IdName(int id) => Name("Id", id);
		public static string LayoutName(int id) => Name("Layout", id);
		public static string DrawableName(int id) => Name("Drawable", id);
	}

	/// <summary>
	/// Builds views from Resources/layout/&lt;name&gt;.xml beside the running program: each element becomes the widget it
	/// names (an Android widget by its short name, or a class by full name), with its id from @+id/name and its text,
	/// hint, visibility, enabled, checked, orientation and tag attributes.
	/// </summary>
	public partial class LayoutInflater : Java.Lang.Object
	{
		const string AndroidNs = "http://schemas.android.com/apk/res/android";
		readonly Context context;
		protected LayoutInflater(Context context) { this.context = context; }
		public Context Context => context;
		public static LayoutInflater From(Context context) => new LayoutInflater(context);

		public View Inflate(int resource, ViewGroup root) => Inflate(resource, root, root != null);

		public View Inflate(int resource, ViewGroup root, bool attachToRoot)
		{
			var xml = LoadLayout(resource);
			var v = Build(xml);
			if (root == null) return v;
			if (attachToRoot) { root.AddView(v, Params(xml, root)); return root; }
			v.LayoutParameters = Params(xml, root);
			return v;
		}

		static readonly Dictionary<int, XElement> cache = new Dictionary<int, XElement>();
		static XElement LoadLayout(int resource)
		{
			lock (cache)
			{
				if (cache.TryGetValue(resource, out var x)) return x;
				var name = ResourceNames.LayoutName(resource) ?? throw new Android.Content.Res.Resources.NotFoundException("Resource ID #0x" + resource.ToString("x"));
				// Layouts are read as plain XML files beside the program, where Android reads the
				// compiled layouts packed in the app.
				var path = Path.Combine(AppContext.BaseDirectory, "Resources", "layout", name + ".xml");
				// The build copies one of two files whose names differ only in case; that copy holds both's views.
				if (!File.Exists(path)) path = Directory.GetFiles(Path.GetDirectoryName(path)).FirstOrDefault(f => string.Equals(Path.GetFileName(f), name + ".xml", StringComparison.OrdinalIgnoreCase)) ?? path;
				if (!File.Exists(path)) throw new InflateException("Binary XML file: layout " + name + " not found (" + path + ")");
				return cache[resource] = XDocument.Load(path).Root;
			}
		}

		View Build(XElement e)
		{
			var v = Create(e);
			Apply(e, v);
			if (v is ViewGroup g)
				foreach (var c in e.Elements()) g.AddView(Build(c), Params(c, g));
			return v;
		}

		/// <summary>layout_width/height (match_parent, wrap_content or a size), as the parent's kind of LayoutParams.</summary>
		static ViewGroup.LayoutParams Params(XElement e, ViewGroup parent)
		{
			int w = Size(Attr(e, "layout_width")), h = Size(Attr(e, "layout_height"));
			switch (parent)
			{
				case Android.Widget.LinearLayout _:
					float.TryParse(Attr(e, "layout_weight") ?? "0", System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out var weight);
					return new Android.Widget.LinearLayout.LayoutParams(w, h, weight);
				case Android.Widget.FrameLayout _: return new Android.Widget.FrameLayout.LayoutParams(w, h);
				default: return new ViewGroup.MarginLayoutParams(w, h);
			}
		}
		static int Size(string v)
		{
			if (v == null || v == "wrap_content") return ViewGroup.LayoutParams.WrapContent;
			if (v == "match_parent" || v == "fill_parent") return ViewGroup.LayoutParams.MatchParent;
			var num = new string(v.TakeWhile(c => char.IsDigit(c) || c == '.').ToArray());
			// Sizes in dp or sp are doubled, as for a fixed density of 2, and px sizes are kept as
			// given. Android scales dp by the device's density, and sp by that density and the
			// font scale.
			return double.TryParse(num, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out var d) ? (int)(d * (v.EndsWith("px") ? 1 : 2)) : ViewGroup.LayoutParams.WrapContent;
		}

		static string Attr(XElement e, string name) => e.Attribute(XName.Get(name, AndroidNs))?.Value;
		static string RefName(string r) => r?.Substring(r.IndexOf('/') + 1);

		static string Text(string v) => v != null && v.StartsWith("@string/") ? Android.Content.Res.Resources.Instance.GetStringByName(RefName(v)) ?? v : v;

		/// <summary>
		/// Only these attributes are read. Android also applies padding, margins, gravity,
		/// textSize, background and every other attribute the view supports.
		/// </summary>
		static void Apply(XElement e, View v)
		{
			var id = Attr(e, "id");
			if (id != null) v.Id = ResourceNames.Value("Id", RefName(id));
			switch (Attr(e, "visibility"))
			{
				case "gone": v.Visibility = ViewStates.Gone; break;
				case "invisible": v.Visibility = ViewStates.Invisible; break;
			}
			if (Attr(e, "enabled") == "false") v.Enabled = false;
			var tag = Attr(e, "tag");
			if (tag != null) v.Tag = new Java.Lang.String(Text(tag));
			if (v is Android.Widget.TextView tv)
			{
				var t = Attr(e, "text");
				if (t != null) tv.Text = Text(t);
				var h = Attr(e, "hint");
				if (h != null) tv.Hint = Text(h);
				var ime = Attr(e, "imeOptions");
				if (ime != null && ime.StartsWith("action") && Enum.TryParse<Android.Views.InputMethods.ImeAction>(ime.Substring(6), true, out var a)) tv.ImeOptions = a;
			}
			if (v is Android.Widget.CompoundButton cb && Attr(e, "checked") == "true") cb.Checked = true;
			if (v is Android.Widget.LinearLayout ll && Attr(e, "orientation") == "vertical") ll.Orientation = Android.Widget.Orientation.Vertical;
			var src = Attr(e, "src");
			if (v is Android.Widget.ImageView iv && src != null && src.StartsWith("@drawable/")) iv.SetImageResource(ResourceNames.Value("Drawable", RefName(src)));
		}

		static readonly string[] ownNamespaces = { "Android.Widget", "Android.Views", "Android.Webkit", "AndroidX.ViewPager.Widget" };
		static readonly Dictionary<string, Type> types = new Dictionary<string, Type>();

		View Create(XElement e)
		{
			// <include> and <merge> are taken as class names here, unlike Android, which expands
			// them.
			var name = e.Name.LocalName == "view" ? (string)e.Attribute("class") : e.Name.LocalName;
			// An unknown class becomes a LinearLayout when it has children and a plain View
			// otherwise, where Android throws InflateException.
			var t = FindType(name) ?? (e.HasElements ? typeof(Android.Widget.LinearLayout) : typeof(View));
			var c2 = t.GetConstructor(new[] { typeof(Context), typeof(IAttributeSet) });
			// The attribute set passed is null, where Android passes the element's attributes, so
			// a custom view's constructor reads none of them.
			if (c2 != null) return (View)Invoke(c2, context, null);
			var c1 = t.GetConstructor(new[] { typeof(Context) }) ?? throw new InflateException("Binary XML file: error inflating class " + name);
			return (View)Invoke(c1, context);
		}
		static object Invoke(ConstructorInfo c, params object[] args)
		{
			try { return c.Invoke(args); }
			catch (TargetInvocationException x) when (x.InnerException != null) { throw new InflateException("Binary XML file: error inflating class " + c.DeclaringType.FullName, x.InnerException); }
		}

		static Type FindType(string name)
		{
			lock (types)
			{
				if (types.TryGetValue(name, out var t)) return t;
				var own = typeof(View).Assembly;
				var shortName = name.Substring(name.LastIndexOf('.') + 1);
				if (!name.Contains('.') || name.StartsWith("android.", StringComparison.Ordinal) || name.StartsWith("androidx.", StringComparison.Ordinal))
					t = ownNamespaces.Select(ns => own.GetType(ns + "." + shortName)).FirstOrDefault(x => x != null && typeof(View).IsAssignableFrom(x));
				if (t == null)
					foreach (var a in AppDomain.CurrentDomain.GetAssemblies())
					{
						if (a.IsDynamic) continue;
						t = a.GetType(name, false, true);
						if (t != null && typeof(View).IsAssignableFrom(t)) break;
						t = null;
					}
				return types[name] = t;
			}
		}
	}

	public partial class InflateException : Exception
	{
		public InflateException(string message) : base(message) { }
		public InflateException(string message, Exception inner) : base(message, inner) { }
	}
}
