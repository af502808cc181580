using System;

using Java.Lang;
using Android.Text;
using Java.Util.Regex;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// Input filter for decimal text limited by digit counts before and after the point.
    /// </summary>
    class DecimalInputFilter : Java.Lang.Object, IInputFilter
    {
		public DecimalInputFilter(int digitsBeforeZero, int digitsAfterZero)
		{
			// The pattern takes the counts as given because it is checked against the text as it will
			// be after the edit. For example, (5,2) gives {0,5} and {0,2}.
			mPattern = Pattern.Compile("[0-9]{0," + digitsBeforeZero + "}+((\\.[0-9]{0," + digitsAfterZero + "})?)||(\\.)?");
		}

		public ICharSequence FilterFormatted(ICharSequence source, int start, int end, ISpanned dest, int dstart, int dend)
		{
			try
			{

				string destText = dest.ToString();
				string newText = destText.Substring(0, dstart) + source.ToString().Substring(start, end - start) + destText.Substring(dend);
				Matcher matcher =
				mPattern.Matcher(new Java.Lang.String(newText));
				// Returning an empty string rejects the typed characters; returning null accepts
				// them unchanged. Any exception also rejects.
				if (!matcher.Matches())
				{
					return new Java.Lang.String("");
				}
				return null;

			}
			catch (System.Exception ex)
			{
				Utils.Nada(ex);
			}

			return new Java.Lang.String(string.Empty);
		}

		private Pattern mPattern;
	}
}
