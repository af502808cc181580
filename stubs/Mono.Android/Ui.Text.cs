// Stand-in for the Android host (Mono.Android), not the real one: Android.Text (+Method, Style) as the app calls them.
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using Java.Lang;

namespace Android.Text
{
	public partial interface ISpanned : ICharSequence { }
	public partial interface ISpannable : ISpanned { }
	public partial interface IEditable : ISpannable { }

	/// <summary>Text with marks (spans) kept beside it; the characters are the plain text.</summary>
	public partial class SpannableString : Java.Lang.Object, ISpannable
	{
		readonly string value;
		public SpannableString(string text) { value = text ?? ""; }
		public SpannableString(ICharSequence text) : this(text?.ToString()) { }
		public readonly List<(Java.Lang.Object Span, int Start, int End)> Spans = new List<(Java.Lang.Object, int, int)>();
		public void SetSpan(Java.Lang.Object what, int start, int end, SpanTypes flags) => Spans.Add((what, start, end));
		public int Length() => value.Length;
		public char CharAt(int index) => value[index];
		public override string ToString() => value;
		public IEnumerator<char> GetEnumerator() => value.GetEnumerator();
		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => value.GetEnumerator();
	}

	[Flags]
	public enum SpanTypes { InclusiveExclusive = 17, InclusiveInclusive = 18, ExclusiveExclusive = 33, ExclusiveInclusive = 34 }

	[Flags]
	public enum FromHtmlOptions { ModeLegacy = 0, ModeCompact = 63 }

	public static partial class Html
	{
		/// <summary>The HTML's text: tags dropped, &lt;br&gt; and &lt;p&gt; as line breaks, entities decoded.</summary>
		public static ISpanned FromHtml(string source)
		{
			var s = Regex.Replace(source ?? "", @"<\s*br\s*/?\s*>", "\n", RegexOptions.IgnoreCase);
			s = Regex.Replace(s, @"</\s*p\s*>", "\n\n", RegexOptions.IgnoreCase);
			s = Regex.Replace(s, @"<[^>]*>", "");
			return new SpannableString(System.Net.WebUtility.HtmlDecode(s));
		}
		public static ISpanned FromHtml(string source, FromHtmlOptions flags) => FromHtml(source);
	}

	public partial interface IInputFilter : Android.Runtime.IJavaObject
	{
		ICharSequence FilterFormatted(ICharSequence source, int start, int end, ISpanned dest, int dstart, int dend);
	}

	/// <summary>Makes typed letters upper case.</summary>
	public partial class InputFilterAllCaps : Java.Lang.Object, IInputFilter
	{
		public virtual ICharSequence FilterFormatted(ICharSequence source, int start, int end, ISpanned dest, int dstart, int dend)
		{
			var s = source.ToString().Substring(start, end - start);
			var u = s.ToUpperInvariant();
			return u == s ? null : new Java.Lang.String(u);
		}
	}

	/// <summary>Keeps the text at most Max characters long.</summary>
	public partial class InputFilterLengthFilter : Java.Lang.Object, IInputFilter
	{
		public InputFilterLengthFilter(int max) { Max = max; }
		public int Max { get; private set; }
		public virtual ICharSequence FilterFormatted(ICharSequence source, int start, int end, ISpanned dest, int dstart, int dend)
		{
			int keep = Max - (dest.Length() - (dend - dstart));
			if (keep <= 0) return new Java.Lang.String("");
			if (keep >= end - start) return null;
			return new Java.Lang.String(source.ToString().Substring(start, keep));
		}
	}

	public partial class TextChangedEventArgs : EventArgs
	{
		public TextChangedEventArgs(IEnumerable<char> text, int start, int before, int after) { Text = text; Start = start; BeforeCount = before; AfterCount = after; }
		public IEnumerable<char> Text { get; private set; }
		public int Start { get; private set; }
		public int BeforeCount { get; private set; }
		public int AfterCount { get; private set; }
	}

	public partial class AfterTextChangedEventArgs : EventArgs
	{
		public AfterTextChangedEventArgs(IEditable editable) { Editable = editable; }
		public IEditable Editable { get; private set; }
	}

	[Flags]
	public enum InputTypes
	{
		Null = 0, ClassText = 1, ClassNumber = 2, ClassPhone = 3, ClassDatetime = 4,
		NumberFlagSigned = 4096, NumberFlagDecimal = 8192, NumberVariationPassword = 16,
		TextVariationPassword = 128, TextVariationVisiblePassword = 144, TextVariationEmailAddress = 32,
		TextFlagCapCharacters = 4096, TextFlagNoSuggestions = 524288, TextFlagMultiLine = 131072,
	}
}

namespace Android.Text.Method
{
	public partial interface IMovementMethod : Android.Runtime.IJavaObject { }
	public partial class ScrollingMovementMethod : Java.Lang.Object, IMovementMethod { }
}

namespace Android.Text.Style { internal static class UiNamespace { } }
