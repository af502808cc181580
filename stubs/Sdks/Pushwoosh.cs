// Stand-in for the Pushwoosh push-notification SDK (Xamarin.Android binding: namespaces Pushwoosh,
// Pushwoosh.Function, Pushwoosh.Notification, Pushwoosh.Tags), as MainActivity.cs and Contexto.Pracas.cs call it.
// No push service is reached: registration yields a local token, tags are kept, and a message arrives only
// when one is handed in through PushNotificationsManager.Deliver (e.g. by the device's `push <message>`).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;

namespace Pushwoosh
{
	public class PushNotificationsManager
	{
		public static PushNotificationsManager Instance { get; } = new PushNotificationsManager();

		public string PushToken { get; private set; }
		public IDictionary<string, string> Tags { get; } = new Dictionary<string, string>();
		static Notification.NotificationServiceExtension extension;

		public void RegisterForPushNotifications(Function.ICallback callback)
		{
			PushToken ??= Guid.NewGuid().ToString("N");
			callback?.Process(new Function.Result(true, null));
		}

		public void SendTags(Tags.TagsBundle tags)
		{
			lock (Tags)
				foreach (var kv in tags.Values) Tags[kv.Key] = kv.Value;
		}

		/// <summary>
		/// Hands one push message to the app. Plain text becomes the message text; a JSON object is read as
		/// Pushwoosh's payload: "header", "title" (the text) and "u" (custom data, passed on as its raw JSON).
		/// It goes to the app's NotificationServiceExtension: OnMessageReceived, and when that leaves it to the
		/// library (app not in the foreground), StartActivityForPushMessage as the tap on the notification does.
		/// </summary>
		public static void Deliver(string payload)
		{
			var msg = Notification.PushMessage.Parse(payload);
			var ext = extension ??= Notification.NotificationServiceExtension.Find();
			if (ext == null) return;
			if (!ext.Receive(msg)) ext.Open(msg);
		}
	}
}

namespace Pushwoosh.Function
{
	public interface ICallback
	{
		void Process(Result result);
	}

	public class Result
	{
		public Result(bool success, Exception exception) { IsSuccess = success; Exception = exception; }
		public bool IsSuccess { get; }
		public Exception Exception { get; }
	}
}

namespace Pushwoosh.Notification
{
	public class PushMessage
	{
		public string Header { get; private set; }
		public string Message { get; private set; }
		public string CustomData { get; private set; }

		internal static PushMessage Parse(string payload)
		{
			var m = new PushMessage();
			var t = payload?.Trim() ?? "";
			if (t.StartsWith("{"))
			{
				try
				{
					using var d = JsonDocument.Parse(t);
					var r = d.RootElement;
					m.Header = r.TryGetProperty("header", out var h) ? h.ToString() : null;
					m.Message = r.TryGetProperty("title", out var x) ? x.ToString() : null;
					m.CustomData = r.TryGetProperty("u", out var u) ? u.GetRawText() : null;
					return m;
				}
				catch (JsonException) { }
			}
			m.Message = payload;
			return m;
		}
	}

	public abstract class NotificationServiceExtension
	{
		/// <summary>The app is up once it has registered for pushes (MainActivity does so when it starts).</summary>
		protected bool IsAppOnForeground => PushNotificationsManager.Instance.PushToken != null;

		protected virtual bool OnMessageReceived(PushMessage message) => false;

		// The library's own part (bringing up the launcher activity) is played by the device, which runs it.
		protected virtual void StartActivityForPushMessage(PushMessage message) { }

		internal bool Receive(PushMessage m) => OnMessageReceived(m);
		internal void Open(PushMessage m) => StartActivityForPushMessage(m);

		// The real library instantiates the extension class named in the app's manifest; here the app's
		// one concrete subclass is looked up among the loaded assemblies.
		internal static NotificationServiceExtension Find()
		{
			var t = AppDomain.CurrentDomain.GetAssemblies()
				.SelectMany(a => { try { return a.GetTypes(); } catch (System.Reflection.ReflectionTypeLoadException e) { return e.Types.Where(x => x != null); } })
				.FirstOrDefault(x => !x.IsAbstract && typeof(NotificationServiceExtension).IsAssignableFrom(x));
			return t == null ? null : (NotificationServiceExtension)Activator.CreateInstance(t);
		}
	}

	public static class PushwooshNotificationSettings
	{
		public static bool MultiNotificationMode { get; private set; }
		public static void SetMultiNotificationMode(bool on) => MultiNotificationMode = on;
	}
}

namespace Pushwoosh.Tags
{
	public class TagsBundle
	{
		internal readonly Dictionary<string, string> Values;
		TagsBundle(Dictionary<string, string> v) { Values = v; }

		public class Builder
		{
			readonly Dictionary<string, string> values = new Dictionary<string, string>();
			public Builder PutString(string key, string value) { values[key] = value; return this; }
			public TagsBundle Build() => new TagsBundle(new Dictionary<string, string>(values));
		}
	}
}
