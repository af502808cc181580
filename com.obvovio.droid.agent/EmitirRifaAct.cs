/*
 * Shows the open raffles as image tiles and lets the user open one, refresh the download, or
 * reprint the last raffle slip. OnCreate builds the layout, the menus and the refresh button, and
 * stores the instance in the static Currentx, which other code reads to reach this activity.
 * OnResume starts a download check, subscribes to the raffle channel and calls RefreshRifas.
 * RefreshRifas filters Contexto.Ctx.Rifas and rebuilds the tiles through UpdateRifasUi only when
 * the filtered list has changed. OnDestroy schedules the channel subscription to be cancelled, and
 * the static SolicitarReimpressao takes any GActivity, so it needs no instance of this activity.
 */
using Android.App;
using Android.Content.PM;
using Android.Graphics.Drawables;
using Android.OS;
using Android.Views;
using Android.Widget;
using Newtonsoft.Json;
using BelroVan.Pcl.Dto;
using System;
using System.Collections.Generic;
using System.Linq;

namespace com.obvovio.droid.agent {
    /// <summary>
    /// KeyboardHidden in ConfigurationChanges sends keyboard-hidden changes to
    /// OnConfigurationChanged instead of recreating the activity, and SingleTask keeps a single
    /// instance.
    /// </summary>
    [Activity(Label = "Rifa", LaunchMode = LaunchMode.SingleTask, Theme = "@style/RifaTheme", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = Android.Content.PM.ConfigChanges.KeyboardHidden)]
    public class EmitirRifaAct : GActivity {
        /// <summary>
        /// Holds the last filtered and ordered raffle list shown on screen. RefreshRifas compares
        /// its hash with the new list's hash to decide whether to rebuild the tiles.
        /// </summary>
        public List<RifaWorkForceAux> Rifas = new List<RifaWorkForceAux>();
        public LinearLayout llrifas;


        public static Android.Graphics.Color CorHeader = Android.Graphics.Color.ParseColor("#a69076");
        /// <summary>
        /// Set in OnCreate to the most recently created instance. EmitirRifaNumerosAdpOutras
        /// inflates its views with this activity's LayoutInflater, so this activity must have been
        /// created first.
        /// </summary>
        public static EmitirRifaAct Currentx;

        protected override void OnCreate(Bundle bundle) {
            // loc is advanced before each step so the error toast and dialog report which step
            // threw; for example, a failure in FindViewById reports Loc:a07.
            var loc = "a";
            try {
                loc = "a01";
                base.OnCreate(bundle);
                SetContentView(Resource.Layout.rifas);
                Currentx = this;

                loc = "a02";
                this.AttachFloatLeftMenu(Contexto.Ctx.GetMainMenu(this));
                this.AttachFloatRightMenu(this.GetRightMenu());


                loc = "a03";
                this.ActionBar.SetBackgroundDrawable(new ColorDrawable(CorHeader));

                loc = "a05";
                this.SetTitulo("Rifa");

                loc = "a06";
                var btReper = Utils.CreateImageView(this, Resource.Drawable.replay, 40, 40, 8, 10);
                // ChildCount - 2 inserts the button before the last two children of the action bar
                // root, not at its end.
                this.xabllroot.AddView(btReper, this.xabllroot.ChildCount - 2);
                btReper.Click += async (s, e) => {
                    Contexto.Ctx.AvaliarDownLoadRifas(true, true, false);
                };

                loc = "a07";
                this.llrifas = this.FindViewById<LinearLayout>(Resource.Id.llrifas);

                loc = "a08";

                loc = "a19";
                ConfiguraOrientacao();
                loc = "a99";
            } catch (Exception e) {
                GToast.Show("Erro Create na:" + e.Message + " Loc:" + loc, true);
                GDialog.ShowErrorx(this, e, loc);
            }
        }
        protected override void OnResume() {
            base.OnResume();

            // Any exception from the download, the subscription or the refresh becomes a toast and
            // does not propagate out of OnResume.
            try {
                Contexto.Ctx.AvaliarDownLoadRifas(true, false, true);
                Contexto.Ctx.AssinarCanalRifa();
                this.RefreshRifas();
            } catch (Exception e) {
                GToast.Show("erro Resume:" + e.Message, true);
            }
        }
        public override void OnBackPressed() {
            base.OnBackPressed();
        }

        protected override void OnPause() {
            base.OnPause();
        }

        protected override void OnDestroy() {
            // Exceptions are swallowed here so that base.OnDestroy below still runs.
            try {
                Contexto.Ctx.AgendarCancelamentoAssinaturaCanalRifa();
            } catch (Exception e) {

            }
            base.OnDestroy();
        }

        public override void OnConfigurationChanged(Android.Content.Res.Configuration newConfig) {
            base.OnConfigurationChanged(newConfig);
            ConfiguraOrientacao();
        }

        private void ConfiguraOrientacao() {

        }

        /// <summary>
        /// Builds the right-hand menu: a reprint entry and a results lookup for type RF, followed
        /// by whatever AddComumRightMenu appends to the same list.
        /// </summary>
        private List<GDispatcher> GetRightMenu() {
            var disps = new List<GDispatcher>();
            disps.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Reimpressão", Resource.Drawable.printer, "REIMPRESSAO_WF", () => {
                SolicitarReimpressao(this);
            }, null, true));
            disps.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Consultar Resultados", Resource.Drawable.table, "CONSULTARESULTADOS_WF", () => {
                Resultado.ConsultarResultadosGeral(this, TipoAposta.ENTipo.RF);
            }, null, false));
            Contexto.Ctx.AddComumRightMenu(this, disps);
            return disps;
        }


        public void RefreshRifas() {
            // Both lists are serialized and hashed with MD5, and equal hashes leave the tiles
            // untouched. On the first call Rifas is empty, so an empty filtered list causes no
            // rebuild.
            var curr = Utils.GerarMD5Hash(Utils.SerializeToString(this.Rifas));
            // Keeps raffles whose SorL is still in the future and whose status is Aberto, ordered
            // by Ord, then SorL, then Tit. A raffle drops out on the next refresh after its SorL
            // passes.
            List<RifaWorkForceAux> rifas = Contexto.Ctx.Rifas.Where(x => x.SorL > DateTime.Now && x.St == BelroVan.Pcl.Dto.Rifa.ENStatus.Aberto).OrderBy(x => x.Ord).ThenBy(x => x.SorL).ThenBy(x => x.Tit).ToList();
            var nov = Utils.GerarMD5Hash(Utils.SerializeToString(rifas));
            // Rifas is replaced whether or not the tiles are rebuilt, so the next comparison is
            // made against this list.
            this.Rifas = rifas;
            if(curr != nov) {
                this.UpdateRifasUi();
            }
        }
        private void UpdateRifasUi() {
            // Rebuilds from scratch: all tiles are removed, then one inflated tile per raffle is
            // added in list order.
            this.llrifas.RemoveAllViews();
            foreach (var r in Rifas) {
                try {
                    LinearLayout ll = (LinearLayout)this.LayoutInflater.Inflate(Resource.Layout.itemRifaApp, null, false);
                    var imRifa = ll.FindViewById<ImageView>(Resource.Id.imRifa);
                    // The image is looked up by the raffle's Ic plus ".png" in the "rifa" set,
                    // with 200 as the size argument.
                    Utils.ResolveAtualizarImageInImageView(imRifa, "rifa", r.Ic + ".png", 200);
                    imRifa.Click += (s, e) => {
                        // Raffles in the RifaMilhao band open the RifaMilhao screen, and every
                        // other band opens RifaOutras.
                        if(r.Fx == BelroVan.Pcl.Dto.Rifa.ENFaixa.RifaMilhao) {
                            RifaMilhao.Show(this, r);
                        } else {
                            RifaOutras.Show(this, r);
                        }
                    };
                    // -1 is MatchParent for both width and height. With weight 1, the tiles share
                    // the container's space.
                    LinearLayout.LayoutParams param = new LinearLayout.LayoutParams(-1, -1);
                    param.SetMargins(10,10,10,10);
                    param.Weight = 1f;
                    param.Gravity = GravityFlags.CenterHorizontal;
                    this.llrifas.AddView(ll, param);
                } catch (Exception e) {
                    GToast.Show("Erro Carregando Rifa " + r.Ri.ToString() + " " + e.Message, true);
                }
            }
        }

        public static void SolicitarReimpressao(GActivity act) {
            try {
                // Any last document other than type "rf" goes through the general reprint path.
                if (Contexto.Ctx.LoadTpUltDoc() != "rf") {
                    Contexto.Ctx.ReimpressaoUltimoDocumento(act);
                } else {
                    // The last raffle response is stored as a serialized string under
                    // "ultimarfresp", and an empty value means none was saved.
                    var esps = Contexto.Ctx.ConfigApp.Load("ultimarfresp", "", true);
                    if (esps == "")
                        throw new Exception("última Rifa Não Localizada");
                    // Reprint is allowed only within ReimpresaoLimiteMinutos of the last document
                    // time. With a limit of 10, a document from 12 minutes ago fails and one from
                    // exactly 10 minutes ago passes.
                    if ((DateTime.Now.Subtract(Contexto.Ctx.LoadHrUltDoc()).TotalMinutes > Contexto.Ctx.AuthResp.ConfigsComum.ReimpresaoLimiteMinutos)) {
                        throw new Exception("Tempo para reimpressão excedido.");
                    } else {
                        var req = Utils.DeserializeFromString<EmitirRifaResp>(esps);
                        // The option chosen in the picker is passed to RifaMilhao.DirecionarSlip
                        // with the stored response and true; the second callback is empty.
                        var rp = new ReimpressaoPicker(act, async (x) => {
                            await RifaMilhao.DirecionarSlip(act, req, true, x);
                        }, (x) => { });
                        rp.Show();
                    }
                }
            } catch (Exception e) {
                // Errors raised in this method, including the two thrown above, are shown in an
                // error dialog.
                GDialog.ShowErrorx(act, e, "Erro Reimpressão de Rifa");
            }
        }

    }
}
