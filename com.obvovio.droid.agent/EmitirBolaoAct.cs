/*
 * Shows the open bolões as a vertical list of banners and lets the user open one, recover a bet or
 * reprint the last bolão slip. OnCreate builds the menus and layout and stores the instance in
 * Currentx. Each OnResume asks Contexto.Ctx to check bolão downloads and subscribe to the bolão
 * channel, then RefreshBoloes fills Boloes and UpdateBoloesUi rebuilds the banners from it. A
 * tapped banner, or a recovered bet whose bolão is still listed, goes to Bolao.Show.
 */
using Android.App;
using Android.Content.PM;
using Android.OS;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;
using System;
using System.Collections.Generic;
using System.Linq;

namespace com.obvovio.droid.agent
{
    [Activity(Label = "Bolão Campeão",
    ScreenOrientation = ScreenOrientation.Portrait,
    LaunchMode = LaunchMode.SingleTop,
    ConfigurationChanges = Android.Content.PM.ConfigChanges.KeyboardHidden,
    Theme = "@style/BolaoTheme"
    )]
    public class EmitirBolaoAct : GActivity
    {
        /// <summary>
        /// Static header color, applied to the action bar in OnCreate.
        /// </summary>
        public static Android.Graphics.Color CorHeader = Android.Graphics.Color.ParseColor("#a65865");
        public ImageView ivrecuperar;
        public LinearLayout llboloes;
        /// <summary>
        /// Most recently created instance; EmitirBolaoEventosAdp inflates its rows through it, so
        /// an instance must exist before that adapter draws.
        /// </summary>
        public static EmitirBolaoAct Currentx;

        public long PreVendaId = 0;

        protected override void OnCreate(Bundle bundle)
        {
            // Last step reached in OnCreate; the catch reports it so a failure can be placed
            // between two markers.
            string ehtmp = "a";
            try
            {
                ehtmp = "a01";
                base.OnCreate(bundle);
                SetContentView(Resource.Layout.EmitirBolao);
                Currentx = this;

                ehtmp = "a02";
                AttachFloatLeftMenu(Contexto.Ctx.GetMainMenu(this));
                AttachFloatRightMenu(GetRightMenu());
                ehtmp = "a02";

                // The page body is inflated apart from the main layout and added to xabllmain at
                // full width and height.
                var inflatedView = LayoutInflater.Inflate(Resource.Layout.EmitirBolaoActPM, null) as LinearLayout;
                inflatedView.LayoutParameters = new ViewGroup.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.MatchParent);
                xabllmain.AddView(inflatedView);

                SetTitulo("Bolão Campeão");

                ehtmp = "a03";
                ActionBar.SetBackgroundDrawable(new Android.Graphics.Drawables.ColorDrawable(CorHeader));

                ehtmp = "a05";
                ivrecuperar = FindViewById<ImageView>(Resource.Id.ivrecuperar);


                ehtmp = "a06";
                ehtmp = "a07";
                llboloes = FindViewById<LinearLayout>(Resource.Id.llboloes);

                ehtmp = "a08";
                ehtmp = "a13";

                // Recovery is delegated to Aposta.RecuperarAposta with this activity and bet type
                // BO.
                ivrecuperar.Click += (s, e) => { Aposta.RecuperarAposta(this, TipoAposta.ENTipo.BO); };

                ehtmp = "a99";
            }
            catch (Exception ex)
            {
                // A setup failure shows a toast and an error dialog with the step marker; the
                // activity stays open, so views found after the failing step stay null.
                GToast.Show("Erro Create na:" + ex.Message + " Loc:" + ehtmp, true);
                GDialog.ShowErrorx(this, ex, ehtmp, "");
            }
        }

        protected override void OnResume()
        {
            base.OnResume();
            // Runs on every resume so the list follows new downloads and the clock: a bolão drops
            // out once its start time passes.
            try
            {
                Contexto.Ctx.AvaliarDownLoadBoloes(true);
                Contexto.Ctx.AssinarCanalBolao();
                RefreshBoloes();
            }
            catch (Exception ex)
            {
                GToast.Show("erro Resume:" + ex.Message, true);
            }
        }

        public override void OnBackPressed()
        {
            base.OnBackPressed();
        }

        protected override void OnPause()
        {
            base.OnPause();
        }

        protected override void OnDestroy()
        {
            // Cancellation is only scheduled here, and any error is swallowed so base.OnDestroy
            // still runs.
            try
            {
                Contexto.Ctx.AgendarCancelamentoAssinaturaCanalBolao();
            }
            catch (Exception)
            {
            }
            base.OnDestroy();
        }

        /// <summary>
        /// Reprint and results query come first, then Contexto.Ctx.AddComumRightMenu appends the
        /// shared entries to the same list.
        /// </summary>
        private List<GDispatcher> GetRightMenu()
        {
            List<GDispatcher> l = new List<GDispatcher>();
            l.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Reimpressão", Resource.Drawable.menu_printer, "REIMPRESSAO_WF", () => { SolicitarReimpressao(this); }, null, true));
            l.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Consultar Resultados", Resource.Drawable.menu_results, "CONSULTARESULTADOS_WF", () => { Utils.ShowActivity(this, typeof(ConsultaResultadosBolaoAct)); }));

            Contexto.Ctx.AddComumRightMenu(this, l);
            return l;
        }

        /// <summary>
        /// Bolões currently shown; Recuperar searches this list, so only listed bolões can be
        /// recovered.
        /// </summary>
        public List<BolaoWorkForce> Boloes = new List<BolaoWorkForce>();
        /// <summary>
        /// Keeps bolões whose IniL is still ahead and whose status is Aberto, ordered by Ord, IniL,
        /// then No; at 09:59 a bolão with IniL 10:00 is kept, at 10:01 it is dropped. The old and
        /// new lists are compared by MD5 of their compact JSON.
        /// </summary>
        public void RefreshBoloes()
        {
            string md5olddrw = Utils.GerarMD5Hash(Utils.SerializeToString(Boloes, Newtonsoft.Json.Formatting.None));
            var ndrws = (from x in Contexto.Ctx.Boloes
                         where x.IniL > DateTime.Now && x.St == BelroVan.Pcl.Dto.Bolao.ENStatus.Aberto
                         orderby x.Ord, x.IniL, x.No
                         select x).ToList();

            string md5newdrw = Utils.GerarMD5Hash(Utils.SerializeToString(ndrws, Newtonsoft.Json.Formatting.None));
            Boloes = ndrws;
            UpdateBoloesUi();
            if (md5olddrw != md5newdrw)
            {
                UpdateBoloesUi();
            }
        }

        /// <summary>
        /// Clears llboloes and adds one banner per bolão; a failure on one bolão is toasted with
        /// its Bi and the loop goes on.
        /// </summary>
        void UpdateBoloesUi()
        {
            llboloes.RemoveAllViews();
            foreach (var idrw in Boloes)
            {
                try
                {
                    var l = LayoutInflater.Inflate(Resource.Layout.BolaoActPM, null) as LinearLayout;
                    var IVBanner = l.FindViewById<ImageView>(Resource.Id.banner);
                    Utils.ResolveAtualizarImageInImageView(IVBanner, "Bolao", idrw.Ic + ".png", 200);
                    IVBanner.Click += (s, e) =>
                    {
                        // Each handler captures its own idrw, so a banner opens the bolão it was
                        // built for.
                        Bolao.Show(this, idrw);
                    };

                    AddBolaoView(l, idrw);
                }
                catch (Exception ex)
                {
                    GToast.Show("Erro Carregando Bolao " + idrw.Bi.ToString() + " " + ex.Message, true);
                }
            }
        }
        /// <summary>
        /// Appends a horizontal row to llboloes at once and tags it "1" when telacheia is true, "0"
        /// otherwise.
        /// </summary>
        LinearLayout CreateLl(bool telacheia)
        {
            LinearLayout l = new LinearLayout(this);
            l.Orientation = Orientation.Horizontal;
            l.Clickable = false;
            ViewGroup.LayoutParams imageButtonParams = new ViewGroup.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.MatchParent);
            llboloes.AddView(l, imageButtonParams);
            l.SetGravity(GravityFlags.Center);
            if (telacheia)
                l.Tag = "1";
            else
                l.Tag = "0";

            return l;
        }
        /// <summary>
        /// When rf.Tc is true the first row is tagged "1" and a second row is made, so the banner
        /// goes into the second of two rows; otherwise into the single row. Weight 1 and 10-pixel
        /// margins let it fill the row.
        /// </summary>
        private void AddBolaoView(LinearLayout v, BolaoWorkForce rf)
        {
            LinearLayout l = null;
            l = CreateLl(rf.Tc);
            if (l.Tag.ToString() == "1") l = CreateLl(rf.Tc);
            var at = new LinearLayout.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.MatchParent);
            at.SetMargins(10, 10, 10, 10);
            at.Weight = 1f;
            at.Gravity = GravityFlags.Center;
            l.AddView(v, at);
        }

        /// <summary>
        /// Static so any GActivity can start a reprint. If the last document type is not "bo", the
        /// generic reprint of Contexto.Ctx takes over.
        /// </summary>
        public static void SolicitarReimpressao(GActivity act)
        {
            try
            {
                if (Contexto.Ctx.LoadTpUltDoc() != "bo")
                {
                    Contexto.Ctx.ReimpressaoUltimoDocumento(act);
                    return;
                }

                var uapt = Contexto.Ctx.ConfigApp.Load("ultimaboresp", "", true);
                // No stored response, or more minutes elapsed than ReimpresaoLimiteMinutos, ends
                // in the error dialog; with a limit of 10 and a slip printed 12 minutes ago, 12 >
                // 10 refuses the reprint.
                if (uapt == "") throw new Exception("Último Bolão Não Localizado");
                if (DateTime.Now.Subtract(Contexto.Ctx.LoadHrUltDoc()).TotalMinutes > Contexto.Ctx.AuthResp.ConfigsComum.ReimpresaoLimiteMinutos) throw new Exception("Tempo para reimpressão excedido.");

                var ultreq = Utils.DeserializeFromString<EmitirBolaoResp>(uapt);
                // The chosen option goes to Bolao.DirecionarSlip with true as third argument; the
                // second callback does nothing.
                var rp = new ReimpressaoPicker(act,
                async (string x) => { await Bolao.DirecionarSlip(act, ultreq, true, x); },
                (x) => { }
                );
                rp.Show();
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(act, ex, "Erro Reimpressão de Bolão", "");
            }
        }
        /// <summary>
        /// Matches d.Bolao.BolaoId against Bi in Boloes; if the bolão is not listed, for example
        /// after its start time, a toast reports it unavailable.
        /// </summary>
        public void Recuperar(RecuperarApostaReq r, RecuperarApostaRespDetalhe d)
        {

            var b = Boloes.FirstOrDefault(x => x.Bi == d.Bolao.BolaoId);
            if (b == null)
            {
                GToast.Show("Bolão " + d.Bolao.BolaoId.ToString() + " Não Disponível", true);
                return;
            }
            Bolao.Show(this, b, d);
        }
    }
}
