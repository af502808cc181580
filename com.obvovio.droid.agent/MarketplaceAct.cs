/*
 * Lists the currently open Nacional Cap campaigns as tappable images and offers a reprint of the
 * last such sale from the right-hand menu. OnCreate wires the menus, header colour and layout
 * references. OnResume asks the shared context to evaluate the third-party product download and
 * then rebuilds the list from Contexto.Ctx.ProdutosTerceiros. The static Currentx holds the latest
 * created instance. SolicitarReimpressao is static, so it can run from any GActivity using only
 * saved state.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.Content.Res;
using Android.Graphics;
using Android.Net.Wifi;
using Android.OS;
using Android.Views;
using Android.Webkit;
using Android.Widget;
using BelroVan.Pcl.Dto;
using Newtonsoft.Json;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// Because KeyboardHidden is listed in ConfigurationChanges, that change goes to
    /// OnConfigurationChanged instead of recreating the activity.
    /// </summary>
    [Activity(Label = "Nacional Cap", ScreenOrientation = ScreenOrientation.Portrait, LaunchMode = LaunchMode.SingleTask,
        ConfigurationChanges = ConfigChanges.KeyboardHidden, Theme = "@style/MarketplaceTheme")]
    public class MarketplaceAct : GActivity
    {
        public ScrollView svprodutos;
        public LinearLayout llprodutos;

        public static MarketplaceAct Currentx;
        public static Android.Graphics.Color CorHeader = Android.Graphics.Color.ParseColor("#30599b");

        protected override void OnCreate(Bundle bundle)
        {
            // step records the last stage reached, so the error toast and dialog can say where
            // OnCreate failed.
            string step = "a";
            try
            {
                step = "a01";
                base.OnCreate(bundle);
                SetContentView(Resource.Layout.msktplace);
                MarketplaceAct.Currentx = this;

                step = "a02";
                this.AttachFloatLeftMenu(Contexto.Ctx.GetMainMenu(this));

                this.AttachFloatRightMenu(GetRightMenu());

                step = "a03";
                ActionBar.SetBackgroundDrawable(new Android.Graphics.Drawables.ColorDrawable(CorHeader));

                step = "a05";
                this.SetTitulo("Nacional Cap");

                step = "a06";

                step = "a07";
                llprodutos = FindViewById<LinearLayout>(Resource.Id.ll);
                svprodutos = FindViewById< ScrollView>(Resource.Id.sv);


                step = "a08";
                ConfiguraOrientacao();

                step = "a99";
            }
            catch (System.Exception ex)
            {
                GToast.Show("Erro Create na:" + ex.Message + " Loc:" + step, true, ToastLength.Short);
                GDialog.ShowErrorx(this, ex, step);
            }
        }


        protected override void OnResume()
        {
            base.OnResume();


            try
            {
                // Runs before UpdateUi so that the list is built from whatever campaign data the
                // context holds after this call.
                Contexto.Ctx.AvaliarDownloadProdutosTerceiros(true, false);


                UpdateUi();
            }
            catch (System.Exception ex)
            {
                GToast.Show("erro Resume:" + ex.Message, true, ToastLength.Short);
            }
        }

        public override void OnConfigurationChanged(Android.Content.Res.Configuration newConfig)
        {
            base.OnConfigurationChanged(newConfig);
            ConfiguraOrientacao();
        }

        private void ConfiguraOrientacao()
        {
        }

        public void UpdateUi()
        {
            // Clearing first keeps repeated resumes from stacking duplicate items.
            llprodutos.RemoveAllViews();

            if (Contexto.Ctx.ProdutosTerceiros.CampanhasNacionalCap == null
                || Contexto.Ctx.ProdutosTerceiros.CampanhasNacionalCap.Count() == 0)
                return;
   

            if (Utils.ISDebugEstacao())
                GDialog.ShowMessage(Utils.SerializeToString(Contexto.Ctx.ProdutosTerceiros, Formatting.None), "debug1", "OK");

            // Both bounds are strict: a campaign shows only while now is after DataInicioVenda and
            // before DataFinalVenda. ToList takes a snapshot of the selection before any views are
            // added.
            foreach (var item in Contexto.Ctx.ProdutosTerceiros.CampanhasNacionalCap.Where(e=>e.DataInicioVenda<DateTime.Now && e.DataFinalVenda>DateTime.Now).ToList())
            {
                // The try wraps each item, so a campaign that fails to inflate or load reports its
                // message and the rest are still added.
                try
                {
                    LinearLayout ll = (LinearLayout)LayoutInflater.Inflate(Resource.Layout.mkplace_item, null);
                    var img = ll.FindViewById<ImageView>(Resource.Id.img);


                        // The cache key carries the campaign id, so each campaign keeps its own
                        // cached image.
                        Utils.DownloadImagex(item.Imagem, "cache_mkt" + item.CampanhaId, img, true);


                    // The foreach variable is fresh on each pass, so each handler opens its own
                    // campaign.
                    img.Click += (s, e) =>
                    {
                        MarketplaceCampanhaNacionalCap.Show(this, item);
                    };

                    LinearLayout.LayoutParams p = new LinearLayout.LayoutParams(
                        ViewGroup.LayoutParams.MatchParent,
                        ViewGroup.LayoutParams.MatchParent);

                    p.SetMargins(10, 10, 10, 10);
                    p.Weight = 1;
                    p.Gravity = GravityFlags.CenterHorizontal;

                    llprodutos.AddView(ll, p);
                }
                catch (Exception ex)
                {
                    GDialog.ShowMessage("Falha Marketplace " + ex.Message, "Erro", "OK");

                }
            }
        }

        /// <summary>
        /// Builds a horizontal, centred row and adds it to llprodutos before returning it, so the
        /// caller gets a row that is already attached.
        /// </summary>
        LinearLayout CreateLl()
        {
            LinearLayout ll = new LinearLayout(this);
            ll.Orientation = Android.Widget.Orientation.Horizontal;
            ll.Clickable = false;
            ViewGroup.LayoutParams p = new ViewGroup.LayoutParams(
               ViewGroup.LayoutParams.MatchParent,
               ViewGroup.LayoutParams.MatchParent);
            llprodutos.AddView(ll, p);
            ll.SetGravity(GravityFlags.Center);

            return ll;

        }


        List<GDispatcher> GetRightMenu()
        {


            var ret = new List<GDispatcher>();


            ret.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Reimpressão", Resource.Drawable.exrifa_ixcera, "REIMPRESSAO_WF", async () =>
            {
                await SolicitarReimpressao(this);
            }));

            // The reprint entry is added first, and the shared entries from the context are
            // appended after it.
            Contexto.Ctx.AddComumRightMenu(this, ret);


            return ret;
        }

        public static async System.Threading.Tasks.Task SolicitarReimpressao(GActivity act)
        {
            try
            {
                // Only a last document of type ncap is reprinted here; for any other type the
                // method returns with no message.
                if (Contexto.Ctx.LoadTpUltDoc() != "ncap") return;

                var meta = Contexto.Ctx.ConfigApp.Load("ultimancapresp", "", true);
                if (meta == "")
                    throw new Exception("última Rifa Não Localizada");


                // Example: with a limit of 10 minutes and a last document issued 12 minutes ago,
                // 12 > 10 and the reprint is refused. At exactly 10 minutes it still goes ahead.
                if (DateTime.Now.Subtract(Contexto.Ctx.LoadHrUltDoc()).TotalMinutes >
                    Contexto.Ctx.AuthResp.ConfigsComum.ReimpresaoLimiteMinutos)
                {
                    throw new Exception("Tempo para reimpressão excedido.");
                }

                var doc = Utils.DeserializeFromString<VendaCampanhaNacionalCapResp>(meta);
                await MarketplaceCampanhaNacionalCap.Imprimir(act, doc, true, "REIMPRESSAO");
            }
            catch (Exception ex)
            {
                // Missing data, an expired window and printing errors all end up in this dialog.
                GDialog.ShowErrorx(act, ex, "Erro Reimpressão Nacional Cap");
            }
        }

    }

}
