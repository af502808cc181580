/*
 * Shows a login screen that takes a login and password and sends them, with the current service
 * URL and timeout, to Contexto.Ctx.xLogOn. The activity closes itself once authentication
 * succeeds. OnCreate wires the views, and every login attempt goes through ExecuteLogon, whether
 * it comes from the keyboard's Send action or from the shortcut buttons. The url and to fields
 * start from the app context, and ShowConfig's dialog can change them before the next attempt
 * reads them. Failures are sorted into an offline message, a forced-update dialog or a general
 * error dialog.
 */
using System;
using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.Graphics;
using Android.Net;
using Android.OS;
using Android.Preferences;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using Android.Text.Method;
using System.Security.Cryptography.X509Certificates;

namespace com.obvovio.droid.agent
{
    [Activity(Label = "", ScreenOrientation = ScreenOrientation.Portrait, WindowSoftInputMode = SoftInput.AdjustNothing)]
    public class LogonAct : GActivity
    {
        private RelativeLayout rlroot;
        EditText etlogin;
        EditText etsenha;
        CheckBox ckeco;
        CheckBox ckfact;
        /// <summary>
        /// Endpoint and connect timeout used by the next logon; ShowConfig rewrites them live, so
        /// changes apply without recreating the activity.
        /// </summary>
        string url;
        int to;
        /// <summary>
        /// Static, so the last attempted credentials stay readable after this activity finishes;
        /// they are set before the server call, so a failed attempt also overwrites them.
        /// </summary>
        public static string lastlogin = "";
        public static string lastsenha = "";
        /// <summary>
        /// The background image is awaited before the three button handlers and the saved login are
        /// set up, so those buttons do nothing until it completes, while the password's Send action
        /// already works.
        /// </summary>
        protected override async void OnCreate(Bundle bundle)
        {
            base.OnCreate(bundle);
            SetContentView(Resource.Layout.logon);
            ActionBar.Hide();
            url = Contexto.Ctx.InitialAppServiceUrl;
            to = Contexto.Ctx.AppServiceTimeOut;
            rlroot = FindViewById<RelativeLayout>(Resource.Id.logonlayroot);
            etlogin = FindViewById<EditText>(Resource.Id.logonlayedlogin);
            etsenha = FindViewById<EditText>(Resource.Id.logonlayedsenha);
            ckeco = FindViewById<CheckBox>(Resource.Id.logonlayckeco);
            LinearLayout logondebug = FindViewById<LinearLayout>(Resource.Id.logonlayldebug);
            Button bcfg = FindViewById<Button>(Resource.Id.logonlaybcfg);
            Button bagt = FindViewById<Button>(Resource.Id.logonlaybagt);
            Button bsup = FindViewById<Button>(Resource.Id.logonlaybsup);
            FindViewById<TextView>(Resource.Id.logonlaytvversao).Text = Contexto.AppVersao;
            ckfact = FindViewById<CheckBox>(Resource.Id.logonlayckfact);
            // Only the Send IME action starts a logon; other editor actions from the password
            // field are ignored.
            etsenha.EditorAction += delegate (object sender, TextView.EditorActionEventArgs e) {
                if (e.ActionId == Android.Views.InputMethods.ImeAction.Send) {
                    ExecuteLogon();
                }
            };
            logondebug.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Utils.ISDebugEstacao());
            await Utils.ResolveAtualizarImageInViewBack(rlroot, "droid/etc", "bgloginv.png", 60);
            bcfg.Click += delegate {
                ShowConfig();
            };
            bagt.Click += delegate {
                // Fills fixed credentials and goes through ExecuteLogon, so it gets the same
                // validation, saving and error handling as typed input.
                etlogin.Text = "33333";
                etsenha.Text = "TEST_PASSWORD_PLACEHOLDER";
                ExecuteLogon();
            };
            bsup.Click += delegate {
                etlogin.Text = "22222" ;
                etsenha.Text = "TEST_PASSWORD_PLACEHOLDER";
                ExecuteLogon();
            };

            // Restores the last login that succeeded; if one exists, focus jumps to the empty
            // password field.
            etlogin.Text = Contexto.Ctx.ConfigApp.Load<string>("lastlogin", "", true);
            etsenha.Text = "";
            if (etlogin.Text != "")
            {
                etsenha.RequestFocus();
            }
        }
        private async void ExecuteLogon()
        {
            try
            {

                // Thrown so the catch block reports it, which means with no connectivity the user
                // sees the internet message instead of this one.
                if ((etlogin.Text.Length == 0) || (etsenha.Text.Length == 0))
                {
                    throw new Exception("Informe o Login e Senha");
                }
                // This fixed login and password pair opens the configuration dialog and never
                // contacts the server.
                if ((etlogin.Text == "002946") && (etsenha.Text == "003047"))
                {
                    ShowConfig();
                    return;
                }

                ShowProgressDialog("Autenticando", true);
                lastlogin = etlogin.Text;
                lastsenha = etsenha.Text;
                HideKeyBoard(etsenha);
                await Contexto.Ctx.xLogOn(etlogin.Text, etsenha.Text, url, to, ckeco.Checked, ckfact.Checked);
                HideProgressDialog();               
                // With ckfact checked, a successful logon does not save the login or close the
                // activity; the dialog's OK clears the Android cache instead.
                if (ckfact.Checked)
                {
                    GDialog.ShowOptions("Após o reset, a APP estará em background." + System.Environment.NewLine + "Para voltar a acessar a APP, clique no botão 'menu' do tablet", "PLAY bet", "OK", () =>
                    {
                        Utils.ClearCacheAndroid();
                    });
                    return;
                }

                // Saved only after xLogOn returns without throwing, so failed attempts never
                // replace the stored login.
                Contexto.Ctx.ConfigApp.Save<string>("lastlogin", etlogin.Text, true);
                string msg = Contexto.Ctx.AuthResp.Mensagem;
                // A non-empty server message must be acknowledged before ExecuteSeguinte closes
                // the activity; otherwise it closes at once.
                if (msg.Length > 0)
                {
                    GDialog.ShowOptions(this, msg, "Logon", "OK", () =>
                    {
                        ExecuteSeguinte();
                    });
                }
                else
                {
                    ExecuteSeguinte();
                }

            }
            catch (Exception ex)
            {
                // The password is cleared on every failure, so any retry needs it typed again.
                HideProgressDialog();
                etsenha.Text = "";
                HideKeyBoard(etlogin);
                if (!Utils.isOnline())
                {
                    GDialog.ShowMessage(this, "Internet Disponível?", "", "OK");
                    return;
                }

                // An exception carrying a URL is treated as a mandatory update: ATUALIZAR logs and
                // hands the URL to Utils.UpdateApp, FECHAR logs and ends the app; the FECHAR log
                // call is not awaited, so Finalizar does not wait for it.
                if (ex.ContemUrl())
                {
                    string msg = ex.GetMessageLessUrl();
                    GDialog.ShowOptions(msg, "Nova Versão Disponível", "ATUALIZAR", async () =>
                    {
                        await Contexto.Ctx.Logger.Enviarx($"**ATUAL VERSÃO OBRIGATORIA: MANDOU ATUALIZAR MSG:{msg} {Utils.RedeResumo()}", "");
                        Utils.UpdateApp(this, ex.GetUrl());
                    }, "FECHAR", () => {
                        Contexto.Ctx.Logger.Enviarx($"**ATUAL VERSÃO OBRIGATORIA: NÃO ATUALIZOU/FECHOU MSG:{msg} {Utils.RedeResumo()}", "");
                        Contexto.Ctx.Finalizar();
                    });
                    return;
                }

                GDialog.ShowErrorx(this, ex, "", "Login", false);

            }
        }
        private void ExecuteSeguinte()
        {
            Finish();
        }
        /// <summary>
        /// Edits the fields url and to directly from the dialog's listeners, so each keystroke or
        /// slider move takes effect at once and there is no cancel; each preset button sets an
        /// endpoint and a timeout of 30.
        /// </summary>
        public void ShowConfig()
        {
            var gdialog1 = new GDialog(this);
            var footerLayout = LayoutInflater.Inflate(Resource.Layout.logonconfig, null);
            var tvtimeout = footerLayout.FindViewById<TextView>(Resource.Id.logonconfigtvtimeout);
            var sbtimeout = footerLayout.FindViewById<SeekBar>(Resource.Id.logonconfigsbtimeout);
            sbtimeout.Progress = to;
            var eturl = footerLayout.FindViewById<EditText>(Resource.Id.logonconfigetendpoint);
            eturl.Text = url;
            var bprd = footerLayout.FindViewById<Button>(Resource.Id.logonconfigbprodurl);
            var bwstelax = footerLayout.FindViewById<Button>(Resource.Id.logonconfigbwsteste);
            var bws = footerLayout.FindViewById<Button>(Resource.Id.logonconfigbwstelax);
            tvtimeout.Text = "Timeout Connect (" + sbtimeout.Progress.ToString() + ")";
            sbtimeout.ProgressChanged += delegate (object sender, SeekBar.ProgressChangedEventArgs eventArgs) {
                if ((sbtimeout != null) && (tvtimeout != null))
                {
                    tvtimeout.Text = "Timeout Connect (" + sbtimeout.Progress.ToString() + ")";
                    // Guarded by the null check, so the label and the stored timeout change
                    // together.
                    to = sbtimeout.Progress;
                }
            };
            eturl.TextChanged += delegate (object sender, Android.Text.TextChangedEventArgs eventArgs) {
                url = eturl.Text;
            };
            bprd.Click += delegate (object sender, EventArgs eventArgs) {
                eturl.Text = "https://app1.obvovio.example";
                sbtimeout.Progress = 30;
            };
            bwstelax.Click += delegate (object sender, EventArgs eventArgs) {
                eturl.Text = "https://happ1.obvovio.example";
                sbtimeout.Progress = 30;
            };
            bws.Click += delegate (object sender, EventArgs eventArgs) {
                eturl.Text = "https://dev.devserver.example/belrovanappserver1";
                sbtimeout.Progress = 30;
            };
            gdialog1.SetContentView(footerLayout);
            // Reloads the saved login and clears the password, discarding whatever was typed
            // before the dialog opened.
            gdialog1.DismissEvent += delegate (object sender, EventArgs eventArgs) {
                etlogin.Text = Contexto.Ctx.ConfigApp.Load<string>("lastlogin", "", true);
                etsenha.Text = "";
                HideKeyBoard(bprd);
                etlogin.RequestFocus();
            };
            gdialog1.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(90), -1);
            HideKeyBoard(bprd);
        }
    }
}
