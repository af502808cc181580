// Stand-in for the Android host (Mono.Android), not the real one: Android.OS (Bundle, Looper, Handler, Build) and the UI thread.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading;

namespace Android.OS
{
	public partial interface IBinder : Android.Runtime.IJavaObject { }
	public partial interface IParcelable : Android.Runtime.IJavaObject { }

	public sealed partial class Bundle : Java.Lang.Object
	{
		internal readonly Dictionary<string, object> Values = new Dictionary<string, object>();
		public bool ContainsKey(string key) => Values.ContainsKey(key);
		public void PutString(string key, string value) => Values[key] = value;
		public string GetString(string key) => Values.TryGetValue(key, out var v) ? v as string : null;
	}

	/// <summary>The one UI thread: a queue run by a thread that carries this SynchronizationContext.</summary>
	internal sealed class UiLoop : SynchronizationContext
	{
		readonly BlockingCollection<(SendOrPostCallback, object)> queue = new BlockingCollection<(SendOrPostCallback, object)>();
		internal int Pending;   // queued or running
		internal int Operations; // async void methods started on this thread and not finished
		internal readonly Thread Thread;

		internal UiLoop()
		{
			Thread = new Thread(Loop) { IsBackground = true, Name = "main" };
			Thread.Start();
		}

		void Loop()
		{
			SetSynchronizationContext(this);
			foreach (var (d, state) in queue.GetConsumingEnumerable())
			{
				try { d(state); }
				catch (Exception e) { Android.App.AndroidHost.Log.Add("crash: " + e.GetType().Name + ": " + e.Message); }
				finally { Interlocked.Decrement(ref Pending); }
			}
		}

		public override void Post(SendOrPostCallback d, object state)
		{
			Interlocked.Increment(ref Pending);
			queue.Add((d, state));
		}

		public override void OperationStarted() => Interlocked.Increment(ref Operations);
		public override void OperationCompleted() => Interlocked.Decrement(ref Operations);
		public override SynchronizationContext CreateCopy() => this;
	}

	public sealed partial class Looper : Java.Lang.Object
	{
		internal readonly UiLoop Loop;
		Looper(UiLoop loop) { Loop = loop; }
		static Looper main;
		public static Looper MainLooper => main;
		internal static void Prepare() { main = new Looper(new UiLoop()); }
		internal static Looper MyLooper() => main != null && Thread.CurrentThread == main.Loop.Thread ? main : null;
	}

	public partial class Handler : Java.Lang.Object
	{
		readonly Looper looper;
		public Handler(Looper looper) { this.looper = looper; }
		public bool Post(Action action)
		{
			looper.Loop.Post(_ => action(), null);
			return true;
		}
	}

	/// <summary>Fixed, plain values of the stand-in device.</summary>
	public static partial class Build
	{
		public static partial class VERSION
		{
			public static string Release => "11";
		}
	}
}
