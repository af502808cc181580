using System;
using Android.App;
using Android.Content;
using Android.Views;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// Dialog without a title bar that takes a content view and is shown at a given gravity and
	/// size; its static helpers show messages, errors and option dialogs with up to three buttons.
	/// </summary>
	public class GDialog : Dialog
	{
		public GDialog(Context ctx) : base(ctx)
		{
			RequestWindowFeature((int)WindowFeatures.NoTitle);
		}

		/// <summary>
		/// x and y are offsets in pixels, -1 leaves them as they are. Width and height are in
		/// pixels, -1 keeps the content's size.
		/// </summary>
		public void Show(GravityFlags gravidade, int x, int y, int largura = -1, int altura = -1)
		{
			Window.SetGravity(gravidade);
			var lp = Window.Attributes;
			if (x >= 0) lp.X = x;
			if (y >= 0) lp.Y = y;
			Window.Attributes = lp;
			Show();
			if (largura > 0 || altura > 0)
			{
				Window.SetLayout(largura > 0 ? largura : ViewGroup.LayoutParams.WrapContent, altura > 0 ? altura : ViewGroup.LayoutParams.WrapContent);
			}
		}

		public static AlertDialog ShowOptions(string msg, string titulo = "", string bt1 = "OK", Action acao1 = null, string bt2 = "", Action acao2 = null, string bt3 = "", Action acao3 = null, int largura = 0, int altura = 0, bool cancelavel = false)
		{
			return ShowOptions(Contexto.TopActivity, msg, titulo, bt1, acao1, bt2, acao2, bt3, acao3, largura, altura, cancelavel);
		}

		/// <summary>
		/// A button with an empty text is left out. A null action only closes the dialog. The dialog
		/// is shown on the UI thread and returned.
		/// </summary>
		public static AlertDialog ShowOptions(Activity act, string msg, string titulo = "", string bt1 = "OK", Action acao1 = null, string bt2 = "", Action acao2 = null, string bt3 = "", Action acao3 = null, int largura = 0, int altura = 0, bool cancelavel = false)
		{
			act = act ?? Contexto.TopActivity;
			var b = new AlertDialog.Builder(act);
			if (!string.IsNullOrEmpty(titulo)) b.SetTitle(titulo);
			b.SetMessage(msg ?? "");
			b.SetCancelable(cancelavel);
			if (!string.IsNullOrEmpty(bt1)) b.SetPositiveButton(bt1, (s, e) => { acao1?.Invoke(); });
			if (!string.IsNullOrEmpty(bt2)) b.SetNegativeButton(bt2, (s, e) => { acao2?.Invoke(); });
			if (!string.IsNullOrEmpty(bt3)) b.SetNeutralButton(bt3, (s, e) => { acao3?.Invoke(); });
			var ad = b.Create();
			act.RunOnUiThread(() =>
			{
				ad.Show();
				if (largura > 0 || altura > 0)
				{
					ad.Window.SetLayout(largura > 0 ? largura : ViewGroup.LayoutParams.WrapContent, altura > 0 ? altura : ViewGroup.LayoutParams.WrapContent);
				}
			});
			return ad;
		}

		public static void ShowMessage(string msg, string titulo = "", string bt = "OK")
		{
			ShowOptions(Contexto.TopActivity, msg, titulo, bt);
		}

		public static void ShowMessage(Activity act, string msg, string titulo = "", string bt = "OK")
		{
			ShowOptions(act, msg, titulo, bt);
		}

		public static void ShowErrorx(Exception ex, string loc = "", string titulo = "", bool detalhar = true)
		{
			ShowErrorx(Contexto.TopActivity, ex, loc, titulo, detalhar);
		}

		/// <summary>
		/// Like GToast.Show(Exception...): an empty loc skips the location line, and detalhar adds
		/// the stack trace after the message. An empty title shows "Erro".
		/// </summary>
		public static void ShowErrorx(Activity act, Exception ex, string loc = "", string titulo = "", bool detalhar = true)
		{
			var msg = "";
			if (!string.IsNullOrEmpty(loc))
			{
				msg = loc + Environment.NewLine;
			}
			msg += ex.Message;
			if (detalhar)
			{
				msg += Environment.NewLine + ex.StackTrace;
			}
			ShowOptions(act, msg, string.IsNullOrEmpty(titulo) ? "Erro" : titulo, "OK");
		}
	}
}
