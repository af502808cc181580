// Stand-in for the Android host (Mono.Android), not the real one: Java.* and Android.Runtime types the app uses.
using System;
using System.Collections.Generic;

namespace Android.Runtime
{
	public interface IJavaObject : IDisposable
	{
		IntPtr Handle { get; }
	}

	public enum JniHandleOwnership { DoNotTransfer = 0, TransferLocalRef = 1, TransferGlobalRef = 2 }

	[AttributeUsage(AttributeTargets.Class | AttributeTargets.Interface | AttributeTargets.Method | AttributeTargets.Constructor | AttributeTargets.Property | AttributeTargets.Field)]
	public partial class RegisterAttribute : Attribute
	{
		public RegisterAttribute(string name) { Name = name; }
		public string Name { get; }
	}

	public partial class JavaDictionary<K, V> : Dictionary<K, V> { }

	public static partial class Extensions
	{
		public static T JavaCast<T>(this IJavaObject instance) where T : class, IJavaObject
		{
			// Only a .NET cast here, which throws InvalidCastException when the instance's class
			// does not implement T; Mono.Android checks the Java object instead.
			return (T)instance;
		}
	}
}

namespace Java.Lang
{
	public interface ICharSequence : IEnumerable<char>, Android.Runtime.IJavaObject
	{
		string ToString();
	}

	public partial class Object : Android.Runtime.IJavaObject
	{
		public Object() { }
		public Object(IntPtr handle, Android.Runtime.JniHandleOwnership transfer) { }
		/// <summary>
		/// Always IntPtr.Zero because no Java object stands behind this stub, while in Mono.Android
		/// it is the JNI reference.
		/// </summary>
		public IntPtr Handle => IntPtr.Zero;
		public static implicit operator Object(string value) => value == null ? null : new String(value);
		public void Dispose() { Dispose(true); }
		protected virtual void Dispose(bool disposing) { }
	}

	public sealed partial class String : Object, ICharSequence
	{
		readonly string value;
		public String(string value) { this.value = value ?? ""; }
		public override string ToString() => value;
		public IEnumerator<char> GetEnumerator() => value.GetEnumerator();
		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => value.GetEnumerator();
	}
}

namespace Java.IO
{
	public partial class File : Java.Lang.Object
	{
		public File(string pathname) { AbsolutePath = System.IO.Path.GetFullPath(pathname); }
		public string AbsolutePath { get; }
	}
}

namespace Java.Util
{
	public sealed partial class UUID : Java.Lang.Object
	{
		readonly Guid value;
		UUID(Guid value) { this.value = value; }
		public static UUID FromString(string name) => new UUID(Guid.Parse(name));
		public override string ToString() => value.ToString();
	}
}

namespace Java.Util.Regex
{
	/// <summary>A Java pattern run by .NET's Regex; possessive quantifiers become atomic groups.</summary>
	public sealed partial class Pattern : Java.Lang.Object
	{
		readonly System.Text.RegularExpressions.Regex regex;
		Pattern(string regex) { this.regex = new System.Text.RegularExpressions.Regex(regex); }
		public static Pattern Compile(string regex) =>
			new Pattern(System.Text.RegularExpressions.Regex.Replace(regex, @"(\[(?:\\.|[^\]])*\]|\\.|[^\\()\[\]|])(\*|\+|\?|\{\d+(?:,\d*)?\})\+", "(?>$1$2)"));
		public Matcher Matcher(Java.Lang.ICharSequence input) => new Matcher(regex, input?.ToString() ?? "");
	}

	public sealed partial class Matcher : Java.Lang.Object
	{
		readonly System.Text.RegularExpressions.Regex regex;
		readonly string input;
		internal Matcher(System.Text.RegularExpressions.Regex regex, string input) { this.regex = regex; this.input = input; }
		/// <summary>True when the whole input matches.</summary>
		public bool Matches()
		{
			var m = new System.Text.RegularExpressions.Regex(@"\A(?:" + regex + @")\z").Match(input);
			return m.Success;
		}
	}
}
