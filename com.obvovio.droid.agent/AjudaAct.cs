/*
 * Shows a help page in a portrait screen. The page ajudav.html is addressed relative to the
 * server's public URL and loaded into a WebView with JavaScript and DOM storage enabled. Back
 * presses step through the WebView's history before they leave the screen.
 */
using System;
using Android.App;
using Android.Webkit;
using Android.Content.PM;
using Android.OS;
using Android.Views;
using Android.Widget;
using System.IO;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    [Activity(Label = "Ajuda", ScreenOrientation = ScreenOrientation.Portrait)]
    public class AjudaAct : GActivity
    {
        WebView web_view;
        protected override void OnCreate(Bundle bundle)
        {
            base.OnCreate(bundle);
            SetContentView(Resource.Layout.ajuda);
            var url = Path.Combine(Contexto.Ctx.InitialServerPublicUrl, "ajudav.html");
            AttachFloatLeftMenu(Contexto.Ctx.GetMainMenu(this));
            SetTitulo("Ajuda (" + Contexto.AppVersao + ") ");
            web_view = FindViewById<WebView>(Resource.Id.webview);
            web_view.Settings.JavaScriptEnabled = true;
            web_view.Settings.DomStorageEnabled = true;
            try
            {
                // The client is set before LoadUrl so that links open inside this WebView. A
                // failure here shows a toast and does not end the screen.
                var we = new HelloWebViewClient();
                web_view.SetWebViewClient(we);
                web_view.LoadUrl(url);
            }
            catch (Exception ex)
            {
                GToast.Show("erro con ext:" + ex.Message, true);
            }
        }
        public override void OnBackPressed()
        {
            // Back first returns to pages visited inside the WebView. The screen closes only when
            // there is no history left.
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
    public class HelloWebViewClient : WebViewClient
    {
        public override bool ShouldOverrideUrlLoading(WebView view, IWebResourceRequest request)
        {
            view.LoadUrl(request.Url.ToString());
            return false;
        }
    }
}
