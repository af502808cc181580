// Stand-in for the Android host (Mono.Android), not the real one: Android.Graphics and Android.Graphics.Drawables as the app calls them.
using System;
using System.Collections.Generic;
using System.Globalization;

namespace Android.Graphics
{
	public partial struct Color
	{
		readonly int argb;
		public Color(int argb) { this.argb = argb; }
		public Color(int r, int g, int b) : this(255, r, g, b) { }
		public Color(int r, int g, int b, int a) { argb = (a & 255) << 24 | (r & 255) << 16 | (g & 255) << 8 | (b & 255); }
		public byte A => (byte)(argb >> 24);
		public byte R => (byte)(argb >> 16);
		public byte G => (byte)(argb >> 8);
		public byte B => (byte)argb;
		public int ToArgb() => argb;
		public static implicit operator int(Color c) => c.argb;
		public static bool operator ==(Color a, Color b) => a.argb == b.argb;
		public static bool operator !=(Color a, Color b) => a.argb != b.argb;
		public override bool Equals(object o) => o is Color c && c.argb == argb;
		public override int GetHashCode() => argb;
		public override string ToString() => "#" + ((uint)argb).ToString("x8");

		public static Color FromArgb(int argb) => new Color(argb);

		static readonly Dictionary<string, int> names = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase)
		{
			{ "black", unchecked((int)0xFF000000) }, { "darkgray", unchecked((int)0xFF444444) }, { "gray", unchecked((int)0xFF888888) },
			{ "lightgray", unchecked((int)0xFFCCCCCC) }, { "white", unchecked((int)0xFFFFFFFF) }, { "red", unchecked((int)0xFFFF0000) },
			{ "green", unchecked((int)0xFF00FF00) }, { "blue", unchecked((int)0xFF0000FF) }, { "yellow", unchecked((int)0xFFFFFF00) },
			{ "cyan", unchecked((int)0xFF00FFFF) }, { "magenta", unchecked((int)0xFFFF00FF) }, { "transparent", 0 },
		};

		/// <summary>"#RRGGBB", "#AARRGGBB" or a colour name, as android.graphics.Color.parseColor.</summary>
		public static Color ParseColor(string s)
		{
			if (s != null && s.StartsWith("#") && (s.Length == 7 || s.Length == 9)
				&& uint.TryParse(s.Substring(1), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out var v))
				return new Color(unchecked((int)(s.Length == 7 ? v | 0xFF000000 : v)));
			// Only these twelve names are known here, so names that Android's parseColor also
			// accepts, such as aqua, lime, navy, silver or grey, fall through to the throw.
			// Android throws IllegalArgumentException rather than ArgumentException.
			if (s != null && names.TryGetValue(s, out var n)) return new Color(n);
			throw new ArgumentException("Unknown color");
		}

		public static Color White => new Color(names["white"]);
		public static Color Red => new Color(names["red"]);
		public static Color Green => new Color(names["green"]);
		public static Color Transparent => new Color(0);
	}
}

namespace Android.Graphics.Drawables
{
	public partial class Drawable : Java.Lang.Object
	{
		public int ResourceId { get; set; }
	}

	public partial class ColorDrawable : Drawable
	{
		public ColorDrawable() { }
		public ColorDrawable(Color color) { Color = color; }
		public Color Color { get; set; }
	}
}
