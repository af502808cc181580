using System;
using Android.Content;
using Android.Runtime;
using Android.Util;
using Android.Widget;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// The app's own TextView, so layouts can name it and subclasses such as GTextViewOdd can
	/// build on it.
	/// </summary>
	public class GTextView : TextView
	{
		public GTextView(Context c) : base(c)
		{
		}

		public GTextView(Context c, IAttributeSet att) : base(c, att)
		{
		}

		public GTextView(Context c, IAttributeSet att, int defs) : base(c, att, defs)
		{
		}

		protected GTextView(IntPtr javaReference, JniHandleOwnership transfer) : base(javaReference, transfer)
		{
		}
	}
}
