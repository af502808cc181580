// Stand-in for the Android host (Mono.Android), not the real one: Android.Text (+Method, Style) as the app calls them.
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using Java.Lang;

namespace Android.Text
{
	public partial interface ISpanned : ICharSequence { }

	/// <summary>Styled text; here the characters only.</summary>
	public partial class SpannableString : Java.Lang.Object, ISpanned
	{
		readonly string value;
		public SpannableString(string text) { value = text ?? ""; }
		public int Length() => value.Length;
		public char CharAt(int index) => value[index];
		public override string ToString() => value;
		public IEnumerator<char> GetEnumerator() => value.GetEnumerator();
		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => value.GetEnumerator();
	}

	public static partial class Html
	{
		/// <summary>The HTML's text: tags dropped, &lt;br&gt; and &lt;p&gt; as line breaks, entities decoded.</summary>
		public static ISpanned FromHtml(string source)
		{
			// Styling tags leave no spans here, unlike Android's Html.fromHtml, which keeps bold,
			// italics, links and the like as spans of the text.
			var s = Regex.Replace(source ?? "", @"<\s*br\s*/?\s*>", "\n", RegexOptions.IgnoreCase);
			s = Regex.Replace(s, @"</\s*p\s*>", "\n\n", RegexOptions.IgnoreCase);
			s = Regex.Replace(s, @"<[^>]*>", "");
			return new SpannableString(System.Net.WebUtility.HtmlDecode(s));
		}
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

	public partial class TextChangedEventArgs : EventArgs
	{
		public TextChangedEventArgs(IEnumerable<char> text, int start, int before, int after) { Text = text; Start = start; BeforeCount = before; AfterCount = after; }
		public IEnumerable<char> Text { get; private set; }
		public int Start { get; private set; }
		public int BeforeCount { get; private set; }
		public int AfterCount { get; private set; }
	}

}

namespace Android.Text.Method
{
	public partial interface IMovementMethod : Android.Runtime.IJavaObject { }
	public partial class ScrollingMovementMethod : Java.Lang.Object, IMovementMethod { }
}

namespace Android.Text.Style { internal static class UiNamespace { } }
