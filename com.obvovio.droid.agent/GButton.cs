using System;
using Android.Content;
using Android.Runtime;
using Android.Util;
using Android.Widget;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// The app's own Button, named by the layouts of the value keypads.
	/// </summary>
	public class GButton : Button
	{
		public GButton(Context c) : base(c)
		{
		}

		public GButton(Context c, IAttributeSet att) : base(c, att)
		{
		}

		public GButton(Context c, IAttributeSet att, int defs) : base(c, att, defs)
		{
		}

		protected GButton(IntPtr javaReference, JniHandleOwnership transfer) : base(javaReference, transfer)
		{
		}
	}
}
