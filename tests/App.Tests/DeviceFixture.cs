using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Threading;
using AndroidDevice;
using Xunit;

namespace App.Tests
{
	/// <summary>
	/// The Android host is one per process, as on a phone: every test shares one booted device, and one back-end
	/// stand-in on a free port of this machine.
	/// </summary>
	public class DeviceFixture : IDisposable
	{
		readonly Process server;
		readonly BlockingCollection<string> serverOutput = new BlockingCollection<string>();
		public string ServerUrl { get; }
		public Device Device { get; } = new Device(Path.Combine(Path.GetTempPath(), "apptests-" + Guid.NewGuid().ToString("N")));
		/// <summary>What the device showed right after it booted.</summary>
		public string BootScreen { get; }

		public DeviceFixture()
		{
			BootScreen = Device.Screen();
			var l = new TcpListener(IPAddress.Loopback, 0);
			l.Start();
			int port = ((IPEndPoint)l.LocalEndpoint).Port;
			l.Stop();
			ServerUrl = "http://127.0.0.1:" + port;
			server = Process.Start(new ProcessStartInfo("dotnet", $"AppServer.dll --urls {ServerUrl}")
			{ WorkingDirectory = AppContext.BaseDirectory, RedirectStandardOutput = true, UseShellExecute = false });
			server.OutputDataReceived += (s, e) => { if (e.Data != null) serverOutput.Add(e.Data); };
			server.BeginOutputReadLine();
			for (int i = 0; i < 100; i++)
			{
				try { using var c = new TcpClient("127.0.0.1", port); return; }
				catch (SocketException) { Thread.Sleep(100); }
			}
		}

		/// <summary>Logs on from wherever the app is: out through the side menu first, then the settings dialog points it at the server.</summary>
		public string Logon(string login, string senha)
		{
			var s = Device.Screen();
			// An open question is answered with its last button (NÃO, OK), as a person closing it would.
			for (int i = 0; i < 3 && s.Contains("\n-- dialog"); i++)
			{
				var b = Regex.Matches(s, @"buttons: .*\[([^\]]+)\]").LastOrDefault();
				s = b == null ? Device.Do("back") : Device.Do("button " + b.Groups[1].Value);
			}
			if (!s.StartsWith("== LogonAct"))
			{
				s = Device.Do("tap appactionbar_ivrightmenu");
				s = Device.Do("item appfloatleftmenu_content_lv " + Row(s, "Sair da conta"));
				s = Device.Do("item mainact_gridviewmenu 0");
			}
			Device.Do("tap logonlaybcfg");
			Device.Do("type logonconfigetendpoint " + ServerUrl);
			Device.Do("back");
			Device.Do("type logonlayedlogin " + login);
			return Device.Do("type logonlayedsenha " + senha);
		}

		/// <summary>Back to the main screen, closing what is open (a question with its last button), as a person leaving does.</summary>
		public void Voltar()
		{
			var s = Device.Screen();
			for (int i = 0; i < 12 && !s.StartsWith("== LogonAct") && (!s.StartsWith("== MainActivity") || s.Contains("\n-- ")); i++)
			{
				var b = s.Contains("\n-- ") ? Regex.Matches(s.Substring(s.LastIndexOf("\n-- ", StringComparison.Ordinal)), @"buttons: .*\[([^\]]+)\]").LastOrDefault() : null;
				try { s = Device.Do(b == null ? "back" : "button " + b.Groups[1].Value); }
				catch (ArgumentException) { s = Device.Do("back"); }
			}
		}

		/// <summary>The next line the server writes that holds the text (the stand-in writes the SMS it would send there).</summary>
		public string ServerLine(string text)
		{
			while (serverOutput.TryTake(out var l, 10000))
				if (l.Contains(text)) return l;
			throw new TimeoutException("the server wrote no line with " + text);
		}

		/// <summary>The position of the list row that shows the text.</summary>
		public static int Row(string screen, string text)
		{
			var upto = screen.Substring(0, screen.IndexOf("\"" + text + "\"", StringComparison.Ordinal));
			return int.Parse(Regex.Matches(upto, @"#(\d+)").Last().Groups[1].Value);
		}

		public void Dispose()
		{
			try { server.Kill(true); } catch (InvalidOperationException) { }
		}
	}

	[CollectionDefinition("device")]
	public class DeviceCollection : ICollectionFixture<DeviceFixture> { }
}
