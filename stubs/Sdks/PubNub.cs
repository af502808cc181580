// Stand-in for the PubNub C# SDK (namespace PubnubApi), as RealTClient.cs calls it: configuration,
// listeners, subscribe/unsubscribe and publish. No network: a publish reaches, in this process, every
// Pubnub instance of the same subscribe key that is subscribed to its channel (the publisher too, as on
// PubNub), through the message callback of each listener. Subscribing reports a connected status.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace PubnubApi
{
	public enum PNHeartbeatNotificationOption { None, Failures, All }
	public enum PNReconnectionPolicy { NONE, LINEAR, EXPONENTIAL }

	public class PNConfiguration
	{
		public string PublishKey { get; set; }
		public string SubscribeKey { get; set; }
		/// <summary>
		/// Nothing is encrypted with the cipher key here, unlike in the SDK.
		/// </summary>
		public string CipherKey { get; set; }
		public bool Secure { get; set; }
		public string Uuid { get; set; }
		public int SubscribeTimeout { get; set; }
		public int NonSubscribeRequestTimeout { get; set; }
		public PNHeartbeatNotificationOption HeartbeatNotificationOption { get; set; }
		public int PresenceTimeout { get; set; }
		public PNReconnectionPolicy ReconnectionPolicy { get; set; }

		public PNConfiguration SetPresenceTimeoutWithCustomInterval(int timeout, int interval)
		{
			// The heartbeat interval only paces network heartbeats, which one process does not send.
			PresenceTimeout = timeout;
			return this;
		}
	}

	public class PNMessageResult<T>
	{
		public T Message { get; internal set; }
		public string Channel { get; internal set; }
	}

	public class PNPresenceEventResult { }

	public class PNErrorData
	{
		public PNErrorData(string information) { Information = information; }
		public string Information { get; }
	}

	public class PNStatus
	{
		public bool Error { get; internal set; }
		public PNErrorData ErrorData { get; internal set; }
	}

	public class PNPublishResult { }

	public abstract class SubscribeCallback
	{
		public abstract void Message<T>(Pubnub pubnub, PNMessageResult<T> message);
		public abstract void Presence(Pubnub pubnub, PNPresenceEventResult presence);
		public abstract void Status(Pubnub pubnub, PNStatus status);
	}

	public class SubscribeCallbackExt : SubscribeCallback
	{
		readonly Action<Pubnub, PNMessageResult<object>> message;
		readonly Action<Pubnub, PNPresenceEventResult> presence;
		readonly Action<Pubnub, PNStatus> status;

		public SubscribeCallbackExt(Action<Pubnub, PNMessageResult<object>> messageCallback,
			Action<Pubnub, PNPresenceEventResult> presenceCallback, Action<Pubnub, PNStatus> statusCallback)
		{
			message = messageCallback; presence = presenceCallback; status = statusCallback;
		}

		public override void Message<T>(Pubnub pubnub, PNMessageResult<T> m) =>
			message?.Invoke(pubnub, new PNMessageResult<object> { Message = m.Message, Channel = m.Channel });
		public override void Presence(Pubnub pubnub, PNPresenceEventResult p) => presence?.Invoke(pubnub, p);
		public override void Status(Pubnub pubnub, PNStatus s) => status?.Invoke(pubnub, s);
	}

	public abstract class PNCallback<T>
	{
		public abstract void OnResponse(T result, PNStatus status);
	}

	public class PNPublishResultExt : PNCallback<PNPublishResult>
	{
		readonly Action<PNPublishResult, PNStatus> callback;
		public PNPublishResultExt(Action<PNPublishResult, PNStatus> callback) { this.callback = callback; }
		public override void OnResponse(PNPublishResult result, PNStatus status) => callback?.Invoke(result, status);
	}

	public class Pubnub
	{
		static readonly List<Pubnub> live = new List<Pubnub>();

		readonly PNConfiguration config;
		readonly List<SubscribeCallback> listeners = new List<SubscribeCallback>();
		readonly HashSet<string> channels = new HashSet<string>();

		public Pubnub(PNConfiguration config)
		{
			this.config = config;
			lock (live) live.Add(this);
		}

		public bool AddListener(SubscribeCallback listener)
		{
			lock (listeners) listeners.Add(listener);
			return true;
		}

		public SubscribeOperation<T> Subscribe<T>() => new SubscribeOperation<T>(this);
		public UnsubscribeOperation<T> Unsubscribe<T>() => new UnsubscribeOperation<T>(this);

		public void UnsubscribeAll<T>()
		{
			lock (channels) channels.Clear();
		}

		public void Destroy()
		{
			UnsubscribeAll<object>();
			lock (listeners) listeners.Clear();
			lock (live) live.Remove(this);
		}

		public PublishOperation Publish() => new PublishOperation(this);

		SubscribeCallback[] Listeners() { lock (listeners) return listeners.ToArray(); }

		internal void Join(string[] chs)
		{
			lock (channels) foreach (var c in chs) channels.Add(c);
			var st = new PNStatus { Error = false };
			Task.Run(() => { foreach (var l in Listeners()) l.Status(this, st); });
		}

		internal void Leave(string[] chs)
		{
			lock (channels) foreach (var c in chs) channels.Remove(c);
		}

		internal void Send(string channel, object message, PNCallback<PNPublishResult> callback)
		{
			Pubnub[] targets;
			// Instances are matched on the subscribe key only; the publish key is neither checked
			// nor needed here, while PubNub rejects a publish without a valid one.
			lock (live) targets = live.Where(p => p.config.SubscribeKey == config.SubscribeKey).ToArray();
			Task.Run(() =>
			{
				foreach (var p in targets)
				{
					bool sub;
					lock (p.channels) sub = p.channels.Contains(channel);
					if (!sub) continue;
					// The subscriber gets the very object that was published; the SDK sends JSON,
					// so a receiver gets a newly parsed value.
					var m = new PNMessageResult<object> { Message = message, Channel = channel };
					foreach (var l in p.Listeners()) l.Message(p, m);
				}
				// Answered once the subscribers have it, so a publisher (the device's `publish`) can wait for that.
				callback?.OnResponse(new PNPublishResult(), new PNStatus { Error = false });
			});
		}
	}

	public class SubscribeOperation<T>
	{
		readonly Pubnub pn;
		string[] chs = new string[0];
		internal SubscribeOperation(Pubnub pn) { this.pn = pn; }
		public SubscribeOperation<T> Channels(string[] channels) { chs = channels; return this; }
		public void Execute() => pn.Join(chs);
	}

	public class UnsubscribeOperation<T>
	{
		readonly Pubnub pn;
		string[] chs = new string[0];
		internal UnsubscribeOperation(Pubnub pn) { this.pn = pn; }
		public UnsubscribeOperation<T> Channels(string[] channels) { chs = channels; return this; }
		public void Execute() => pn.Leave(chs);
	}

	public class PublishOperation
	{
		readonly Pubnub pn;
		object message;
		string channel;
		internal PublishOperation(Pubnub pn) { this.pn = pn; }
		public PublishOperation Message(object message) { this.message = message; return this; }
		public PublishOperation Channel(string channel) { this.channel = channel; return this; }
		// Storage in history and the HTTP verb change nothing in one process; the flags are taken as given.
		public PublishOperation ShouldStore(bool store) { return this; }
		public PublishOperation UsePOST(bool post) { return this; }
		public void Async(PNCallback<PNPublishResult> callback) => pn.Send(channel, message, callback);
	}
}
