/*
 * Rewrites an EditText on every change so that it follows a mask. A '#' in the mask takes the next
 * typed character, and any other mask character is inserted as a literal, but only while the text
 * is growing.
 */
using System;
using System.Runtime;
using System.Runtime.CompilerServices;

using Android.Content;
using Android.Runtime;
using Android.Util;
using Android.Views;
using Android.Widget;
using Android.Text;

namespace com.obvovio.droid.agent
{
	public class EditTextMask
	{
		public EditTextMask(EditText et, string mask)
		{
			this.et = et;
			this.mask = mask;

			et.TextChanged += (t, e) => 
			{
				String tmp = et.Text; 

				// Every mask character is removed, '#' included, leaving only what the user typed.
				foreach(var c in mask.ToCharArray()) { 
					tmp = tmp.Replace(c.ToString(), ""); 
				} 

				String mtxt = "";

				// Setting et.Text below fires TextChanged again. That nested call only records the
				// stripped text in old and returns.
				if (isUpdating) { 
					old = tmp; 
					isUpdating = false; 
					return;
				}

				int i = 0; 
				
				foreach (var c in mask.ToCharArray()) { 

					// Literals are added only when the stripped text is longer than before.
					// Example: with mask "##/##", typing the fourth digit of 1234 gives "12/34".
					if (c != '#' && tmp.Length > old.Length) { 
				           mtxt += c; 
				           continue; 
				    }

					try { 

						// Running past the typed characters throws, which ends the mask early.
						mtxt += tmp[i]; 

					} catch (System.Exception ee) { 

						Utils.Nada(ee);
				       
						break; 
					} 

				       i++; 
				   } 
				   
				    isUpdating = true; 
				   et.Text = mtxt; 
				   et.SetSelection(mtxt.Length); 
			};
		}

		bool isUpdating = false;
		EditText et;
		String mask = "";

		String old = "";
	}
}
