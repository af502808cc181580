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
			// The pattern takes counts minus one because it is checked against the text as it was
			// before the edit. For example, (5,2) gives {0,4} and {0,1}.
			mPattern = Pattern.Compile("[0-9]{0," + (digitsBeforeZero - 1) + "}+((\\.[0-9]{0," + (digitsAfterZero - 1) + "})?)||(\\.)?");
		}

		public ICharSequence FilterFormatted(ICharSequence source, int start, int end, ISpanned dest, int dstart, int dend)
		{
			try
			{

				Matcher matcher =
				mPattern.Matcher(dest);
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
