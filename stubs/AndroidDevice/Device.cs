// Stand-in for the Android device: boots the app's MainLauncher activity on the Mono.Android stand-in, then
// takes typed commands (a tap, typed text, a date, a scanned code, a GPS fix, a push or real-time message) and
// shows the screen.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Xml.Linq;
using Android.App;
using Android.Views;
using Android.Widget;

namespace AndroidDevice
{
	public class Device
	{
		int logSeen;

		public Device(string dataDir)
		{
			// The phone's language and region: Brazilian Portuguese, as the app's users' phones are.
			CultureInfo.DefaultThreadCurrentCulture = CultureInfo.DefaultThreadCurrentUICulture = new CultureInfo("pt-BR");
			var app = typeof(com.obvovio.droid.agent.MainActivity).Assembly;
			var main = app.GetTypes().First(t => t.GetCustomAttribute<ActivityAttribute>()?.MainLauncher == true);
			var manifest = XDocument.Load(Path.Combine(AppContext.BaseDirectory, "Properties", "AndroidManifest.xml"));
			var version = (string)manifest.Root.Attribute(XName.Get("versionName", "http://schemas.android.com/apk/res/android"));
			AndroidHost.Boot(main, dataDir, version);
		}

		/// <summary>Runs one command line and returns the screen after it.</summary>
		public string Do(string line)
		{
			var p = line.Trim().Split(' ', 3, StringSplitOptions.RemoveEmptyEntries);
			if (p.Length == 0) return Screen();
			string Arg(int i) => p.Length > i ? p[i] : throw new ArgumentException("usage: " + p[0] + " needs more arguments");
			switch (p[0])
			{
				case "screen": break;
				case "tap":
					// "tap <id> <n>": the n-th (from 0) shown view of that id, where the id repeats on one screen.
					var v = Find(Arg(1), p.Length > 2 ? int.Parse(p[2]) : 0);
					AndroidHost.Run(() => v.PerformClick()); break;
				case "type":
					var rest = line.Trim().Split(' ', 3);
					var field = (TextView)Find(Arg(1));
					// The text is typed, then the keyboard's action key (the field's imeOptions) is pressed.
					AndroidHost.Run(() => { field.HostReplace(rest.Length > 2 ? rest[2] : ""); field.HostEditorAction(); }); break;
				case "item":
					var list = (ViewGroup)Find(Arg(1));
					int n = int.Parse(Arg(2));
					if (n < 0 || n >= list.ChildCount) throw new ArgumentException(Arg(1) + " has no row " + n);
					// A pager's row is its page, tapped.
					AndroidHost.Run(() => { if (list is AdapterView av) av.HostSelectItem(n); else list.GetChildAt(n).PerformClick(); }); break;
				case "button":
					var text = line.Trim().Substring(7).Trim();
					var b = (TopWindow() as Dialog)?.HostButtons.FirstOrDefault(x => x.Text == text) ?? throw new ArgumentException("no button " + text);
					AndroidHost.Run(b.Press); break;
				case "back": AndroidHost.Back(); break;
				case "scan": AndroidHost.Scan(Arg(1)); AndroidHost.Run(null); break;
				case "date":
					// The date of the open date picker is set (kept in its bounds), then the button right after it, its OK, is pressed.
					var day = DateTime.ParseExact(Arg(1), "d/M/yyyy", CultureInfo.InvariantCulture);
					var picker = (DatePicker)Shown(x => x is DatePicker).FirstOrDefault() ?? throw new ArgumentException("no date picker shown");
					var box = (ViewGroup)picker.Parent;
					int at = 0;
					while (box.GetChildAt(at) != picker) at++;
					AndroidHost.Run(() => { picker.UpdateDate(day.Year, day.Month - 1, day.Day); (box.GetChildAt(at + 1) as Button)?.PerformClick(); }); break;
				// GPS coordinates are typed with a point, whatever the phone's language; a comma is refused, not read as thousands.
				case "gps":
					double Grau(string t) => double.Parse(t, NumberStyles.Float, CultureInfo.InvariantCulture);
					AndroidHost.SetLocation(Grau(Arg(1)), Grau(Arg(2))); AndroidHost.Run(null); break;
				case "printed": return Printed();
				case "push": AndroidHost.Run(() => Pushwoosh.PushNotificationsManager.Deliver(line.Trim().Substring(5))); break;
				case "publish": Publish(Arg(1), Arg(2)); break;
				default: throw new ArgumentException("unknown command: " + p[0]);
			}
			return Screen();
		}

		object TopWindow() => AndroidHost.Windows.LastOrDefault();

		/// <summary>The n-th (from 0) view with that id name: in the top window when one is open, else in the top activity.</summary>
		View Find(string idName, int n = 0)
		{
			// "@name": the shown image of that drawable, for an icon that has no id.
			int id = idName.StartsWith('@') ? -ResourceNames.Value("Drawable", idName[1..]) : ResourceNames.Value("Id", idName);
			// Like a person, it waits a moment for a screen or dialog still on its way.
			for (int wait = 0; wait < 20; wait++)
			{
				var found = Shown(v => v.Id == id || (id < 0 && v is ImageView iv && iv.ImageResource == -id)).Skip(n).FirstOrDefault();
				if (found != null) return found;
				Thread.Sleep(100);
			}
			throw new ArgumentException("no view shown: " + idName + (n > 0 ? " " + n : ""));
		}

		/// <summary>The shown views that match, in screen order: in the top window when one is open, else in the top activity.</summary>
		IEnumerable<View> Shown(Func<View, bool> match) => Roots().SelectMany(root => Search(root, match));

		static IEnumerable<View> Search(View v, Func<View, bool> match)
		{
			// A person reaches only what is shown.
			if (v == null || v.Visibility != ViewStates.Visible) yield break;
			if (match(v)) yield return v;
			if (v is ViewGroup g)
				for (int i = 0; i < g.ChildCount; i++)
					foreach (var r in Search(g.GetChildAt(i), match)) yield return r;
		}

		/// <summary>Publishes the text on the channel through PubNub, as the back-end does with the keys it gave the app at logon,
		/// and waits until the channel's subscribers in this process have it.</summary>
		static void Publish(string channel, string text)
		{
			var auth = com.obvovio.droid.agent.Contexto.Ctx?.AuthResp;
			var pn = new PubnubApi.Pubnub(new PubnubApi.PNConfiguration { PublishKey = auth?.RealtimePublishKey, SubscribeKey = auth?.RealtimeSubscribeKey });
			using var sent = new ManualResetEventSlim();
			pn.Publish().Channel(channel).Message(text).Async(new PubnubApi.PNPublishResultExt((r, s) => sent.Set()));
			sent.Wait();
			pn.Destroy();
			AndroidHost.Run(null);
		}

		IEnumerable<View> Roots()
		{
			var w = TopWindow();
			if (w is Dialog d) return new[] { d.HostView };
			if (w is PopupWindow pw) return new[] { pw.ContentView };
			var a = AndroidHost.TopActivity;
			return new[] { ActionBarView(a), a?.HostContentView };
		}

		static View ActionBarView(Activity a) => a?.ActionBar != null && a.ActionBar.IsShowing ? a.ActionBar.CustomView : null;

		public string Screen()
		{
			var sb = new StringBuilder();
			var a = AndroidHost.TopActivity;
			sb.AppendLine("== " + (a == null ? "(no activity)" : a.GetType().Name + ": " + a.Title));
			if (a != null)
			{
				Print(sb, ActionBarView(a), 1);
				Print(sb, a.HostContentView, 1);
			}
			foreach (var w in AndroidHost.Windows.ToArray())
			{
				if (w is Dialog d)
				{
					sb.AppendLine("-- dialog: " + d.HostTitle + (string.IsNullOrEmpty(d.HostMessage) ? "" : " | " + d.HostMessage));
					Print(sb, d.HostView, 1);
					if (d.HostButtons.Count > 0)
						sb.AppendLine("   buttons: " + string.Join(" ", d.HostButtons.Select(x => "[" + x.Text + "]")));
				}
				else if (w is PopupWindow pw)
				{
					sb.AppendLine("-- popup");
					Print(sb, pw.ContentView, 1);
				}
			}
			var log = AndroidHost.Log.ToArray();
			foreach (var l in log.Skip(logSeen)) sb.AppendLine("   " + l);
			logSeen = log.Length;
			return sb.ToString();
		}

		static void Print(StringBuilder sb, View v, int depth)
		{
			if (v == null) return;
			var name = ResourceNames.IdName(v.Id);
			var text = v is TextView tv ? tv.Text : null;
			// An image shows the name of its drawable, as a person sees the picture.
			if (v is ImageView iv && iv.ImageResource != 0) text = "@" + ResourceNames.DrawableName(iv.ImageResource);
			// A picture from a file shows its size.
			if (v is ImageView bv && bv.ImageBitmap != null) text = "bitmap " + bv.ImageBitmap.Width + "x" + bv.ImageBitmap.Height;
			// A web page shows the address it was asked to load and the page's title.
			if (v is Android.Webkit.WebView wv) text = wv.Url + " | " + wv.Title;
			// A date picker shows its date.
			if (v is DatePicker dp) text = dp.DateTime.ToString("dd/MM/yyyy");
			bool shown = name != null || !string.IsNullOrEmpty(text);
			if (shown)
			{
				sb.Append(new string(' ', depth * 2)).Append(name ?? "-").Append(' ').Append(v.GetType().Name);
				if (!string.IsNullOrEmpty(text)) sb.Append(" \"").Append(text.Replace("\n", "\\n")).Append('"');
				else if (v is EditText et && !string.IsNullOrEmpty(et.Hint)) sb.Append(" (").Append(et.Hint).Append(')');
				if (v is CompoundButton cb) sb.Append(cb.Checked ? " [x]" : " [ ]");
				if (v is Spinner sp) sb.Append(" selected #").Append(sp.SelectedItemPosition);
				if (v.Visibility != ViewStates.Visible) sb.Append(" (").Append(v.Visibility.ToString().ToLower()).Append(')');
				sb.AppendLine();
			}
			if (v.Visibility != ViewStates.Visible) return;
			if (v is ViewGroup g)
				for (int i = 0; i < g.ChildCount; i++)
				{
					bool rows = v is AdapterView || v is AndroidX.ViewPager.Widget.ViewPager;
					if (rows) sb.Append(new string(' ', depth * 2 + 2)).AppendLine("#" + i);
					Print(sb, g.GetChildAt(i), depth + (shown ? 1 : 0) + (rows ? 1 : 0));
				}
		}

		/// <summary>What the Bluetooth printer got, as text: printable characters and line breaks, control codes left out.</summary>
		static string Printed()
		{
			if (!File.Exists(AndroidHost.PrinterFile)) return "(nothing printed)\n";
			var bytes = File.ReadAllBytes(AndroidHost.PrinterFile);
			var text = Encoding.UTF8.GetString(bytes);
			return new string(text.Where(c => c == '\n' || (c >= ' ' && c != '\x7f')).ToArray()) + "\n";
		}
	}

	public static class Program
	{
		public static int Main(string[] args)
		{
			var device = new Device(args.Length > 0 ? args[0] : "device-data");
			Console.Write(device.Screen());
			string line;
			while ((line = Console.ReadLine()) != null && line.Trim() != "quit")
			{
				try { Console.Write(device.Do(line)); }
				catch (Exception e) { Console.WriteLine("! " + e.Message); }
			}
			return 0;
		}
	}
}
