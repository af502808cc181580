/*
 * Shows a jobs web page full screen inside a WebView. OnCreate builds the address from the
 * authenticated base URL and the static Query string, which must be set before the activity
 * starts. The back key walks the page history before it closes the activity.
 */
using Android.App;
using Android.Content.PM;
using Android.Graphics;
using Android.OS;
using Android.Views;
using Android.Webkit;
using Android.Widget;
using Java.Lang;
using Newtonsoft.Json;
using BelroVan.Pcl.Dto;
using System;

namespace com.obvovio.droid.agent
{
    [Activity(Label = "Jobs", ScreenOrientation = ScreenOrientation.Portrait)]
    public class JobsWebAct : GActivity
    {
        public static string Query = "";
        WebView web_view;
        protected override void OnCreate(Bundle bundle)
        {
            base.OnCreate(bundle);

            // Window features must be requested before SetContentView, otherwise Android rejects
            // the request.
            this.RequestWindowFeature(WindowFeatures.NoTitle);
            this.Window.SetFlags(WindowManagerFlags.Fullscreen, WindowManagerFlags.Fullscreen);
            this.SetContentView(Resource.Layout.jobse_webview);

            try
            {


                // Query is appended after "solicitacoes?", so an empty Query leaves the URL ending
                // in a bare question mark.
                var url = System.IO.Path.Combine(Contexto.Ctx.AuthResp.UrlJobsWeb,"solicitacoes?"+Query);


                web_view = this.FindViewById<WebView>(Resource.Id.webView1);
                web_view.Settings.JavaScriptEnabled = true;
                web_view.Settings.DomStorageEnabled = true;
                web_view.SetWebViewClient(new HelloWebViewClient());
                web_view.LoadUrl(url);



            }
            catch (System.Exception ex)
            {
                GToast.Show("erro con ext: " + ex.Message, true, ToastLength.Short);
            }
        }


        public override void OnBackPressed()
        {
            if (web_view != null && web_view.CanGoBack())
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
