// Stand-in for the Android host (Mono.Android), not the real one: Android.Util.
using System;

namespace Android.Util
{
	public partial interface IAttributeSet : Android.Runtime.IJavaObject { }

	public enum ComplexUnitType { Px = 0, Dip = 1, Sp = 2, Pt = 3, In = 4, Mm = 5 }

	/// <summary>The stand-in screen: 720 x 1280 pixels at density 2.</summary>
	public partial class DisplayMetrics : Java.Lang.Object
	{
		public int WidthPixels { get; set; } = 720;
		public int HeightPixels { get; set; } = 1280;
		public float Density { get; set; } = 2f;
	}

	/// <summary>Each call appends "log: X/tag: message" to the device log.</summary>
	public static partial class Log
	{
		static int Write(string level, string tag, string msg)
		{
			Android.App.AndroidHost.Log.Add("log: " + level + "/" + tag + ": " + msg);
			return 0;
		}
		public static int Error(string tag, string msg) => Write("E", tag, msg);
	}
}
