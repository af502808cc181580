/*
 * OnCreate inflates the help layout, adds the main menu and sets the subclass's title, then loads
 * the subclass's page, relative to the server's public URL, into the WebView. OnBackPressed walks
 * that page's history before it leaves the screen.
 */
using System;
using Android.OS;
using Android.Webkit;
using System.IO;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// Shows one page of the server's public site in a WebView, as AjudaAct shows its help page.
    /// Subclasses name the page and the title.
    /// </summary>
    public abstract class PaginaPublicaAct : GActivity
    {
        WebView web_view;

        /// <summary>
        /// Page name joined to InitialServerPublicUrl; RegrasAct gives "regras.html".
        /// </summary>
        protected abstract string Pagina { get; }
        protected abstract string Titulo { get; }

        protected override void OnCreate(Bundle bundle)
        {
            base.OnCreate(bundle);
            SetContentView(Resource.Layout.ajuda);
            AttachFloatLeftMenu(Contexto.Ctx.GetMainMenu(this));
            SetTitulo(Titulo);
            web_view = FindViewById<WebView>(Resource.Id.webview);
            // Script and DOM storage are switched on before LoadUrl, so they already apply to the
            // first page.
            web_view.Settings.JavaScriptEnabled = true;
            web_view.Settings.DomStorageEnabled = true;
            try
            {
                web_view.SetWebViewClient(new HelloWebViewClient());
                web_view.LoadUrl(Path.Combine(Contexto.Ctx.InitialServerPublicUrl, Pagina));
            }
            catch (Exception ex)
            {
                // A failure while setting the client or starting the load is reported as a toast,
                // and the screen stays open.
                GToast.Show("erro con ext:" + ex.Message, true);
            }
        }

        public override void OnBackPressed()
        {
            // Back goes to the previous page inside the WebView; only on its first page does the
            // key leave the screen.
            if (web_view.CanGoBack())
            {
                web_view.GoBack();
            }
            else
            {
                base.OnBackPressed();
            }
        }
    }
}
