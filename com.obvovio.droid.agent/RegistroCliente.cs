/*
 * Runs a step-by-step client registration inside a dialog. The current step lives as text in
 * `tvpasso`, and each change to that text shows one input panel, relabels the buttons and moves
 * the keyboard. The forward button validates the current step, locally or by posting to the
 * registration API, and advances only when nothing throws. The back button steps back, or closes
 * the dialog on the first step. Step 4 creates the registration and keeps the response, whose id
 * steps 5 and 6 use to confirm the phone and email tokens.
 */
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Views;
using System;
using Android.Widget;
using BelroVan.Pcl.Dto;
using BelroVan.Pcl;
using Android.Text;
using Android.Views.InputMethods;
using Android.Telephony;

namespace com.obvovio.droid.agent
{
    public class RegistroCliente
    {
        public RegistroCliente()
        {

        }

        /// <summary>
        /// Each call builds a fresh dialog whose handlers share local state (`regreq`, `regresp`),
        /// so nothing carries over between openings.
        /// </summary>
        public static void Show(GActivity act)
        {
            try
            {
                var gd = new GDialog(act);
                var contentView = act.LayoutInflater.Inflate(Resource.Layout.registrocliente, null);
                var tvcabecalho = contentView.FindViewById<TextView>(Resource.Id.tvcabecalho);
                tvcabecalho.Text = "";
                var llcoletartelefone = contentView.FindViewById<LinearLayout>(Resource.Id.llcoletartelefone);
                var ettelefone = contentView.FindViewById<EditText>(Resource.Id.ettelefone);
                var llcoletarnome = contentView.FindViewById<LinearLayout>(Resource.Id.llcoletarnome);
                var etnome = contentView.FindViewById<EditText>(Resource.Id.etnome);
                var llcoletaremail = contentView.FindViewById<LinearLayout>(Resource.Id.llcoletaremail);
                var etemail = contentView.FindViewById<EditText>(Resource.Id.etemail);
                var llcoletarsenha = contentView.FindViewById<LinearLayout>(Resource.Id.llcoletarsenha);
                var etsenha = contentView.FindViewById<EditText>(Resource.Id.etsenha);
                var llcoletarsenha2 = contentView.FindViewById<LinearLayout>(Resource.Id.llcoletarsenha2);
                var etsenha2 = contentView.FindViewById<EditText>(Resource.Id.etsenha2);
                var llcoletartokentelefone = contentView.FindViewById<LinearLayout>(Resource.Id.llcoletartokentelefone);
                var ettokentelefone = contentView.FindViewById<EditText>(Resource.Id.ettokentelefone);
                var llcoletartokenemail = contentView.FindViewById<LinearLayout>(Resource.Id.llcoletartokenemail);
                var ettokenemail = contentView.FindViewById<EditText>(Resource.Id.ettokenemail);
                // These mark the first and last steps and are compared against `tvpasso.Text`; the
                // steps in between use literal strings.
                string prim = "0";
                string ulti = "6";

                var tvpasso = contentView.FindViewById<TextView>(Resource.Id.tvpasso);
                var btnao = contentView.FindViewById<Button>(Resource.Id.btnao);
                var btsim = contentView.FindViewById<Button>(Resource.Id.btsim);

                // Captured by the forward handler. Step 4 sets both, and steps 5 and 6 read them,
                // so those steps depend on step 4 having succeeded in this same dialog.
                RegistroUsuarioReq regreq = null;
                RegistroUsuarioResp regresp = null;

                ettelefone.Text = "";
                etnome.Text = "";
                etemail.Text = "";
                etsenha.Text = "";
                etsenha2.Text = "";
                ettokentelefone.Text = "";
                ettokenemail.Text = "";

                new EditTextMask(ettelefone, "###########");

                // The keyboard's Send action presses the forward button, so it runs the same
                // validation as tapping PRÓXIMO.
                ettelefone.EditorAction += async (sender, e2) =>
                {
                    if (e2.ActionId == ImeAction.Send)
                    {
                        btsim.PerformClick();
                    }
                };

                // `InputFilterAllCaps` upper-cases the name as it is typed.
                etnome.SetFilters(new IInputFilter[] { new InputFilterAllCaps() });
                etnome.EditorAction += async (sender, e2) =>
                {
                    if (e2.ActionId == ImeAction.Next)
                    {
                        btsim.PerformClick();
                    }

                };

                etemail.EditorAction += async (sender, e2) =>
                {
                    if (e2.ActionId == ImeAction.Send)
                    {
                        btsim.PerformClick();
                    }

                };
                etsenha.EditorAction += async (sender, e2) =>
                {
                    if (e2.ActionId == ImeAction.Next)
                    {
                        btsim.PerformClick();
                    }
                };
                // Gaining focus wipes the field, so the user must retype the password whenever
                // they return to this step.
                etsenha.FocusChange += (sr, e) =>
                {
                    if (e.HasFocus) { etsenha.Text = ""; }
                };
                etsenha2.EditorAction += async (sender, e2) =>
                {
                    if (e2.ActionId == ImeAction.Next)
                    {
                        btsim.PerformClick();
                    }
                };
                // Gets the same focus wipe, so both fields are retyped together before step 4
                // compares them.
                etsenha2.FocusChange += (sr, e) =>
                {
                    if (e.HasFocus) { etsenha2.Text = ""; }
                };


                new EditTextMask(ettokentelefone, "####");
                ettokentelefone.EditorAction += async (sender, e2) =>
                {
                    if (e2.ActionId == ImeAction.Send)
                    {
                        btsim.PerformClick();
                    }

                };
                ettokenemail.EditorAction += async (sender, e2) =>
                {
                    if (e2.ActionId == ImeAction.Send)
                    {
                        btsim.PerformClick();
                    }

                };

                // Acts as the step dispatcher: any write to `tvpasso` reruns it. Each value "0" to
                // "6" shows exactly one panel, and any other value hides every panel and, through
                // the default case, the keyboard.
                tvpasso.TextChanged += (s, e) =>
                {
                    llcoletartelefone.Visibility = Utils.ViewStateTrueVisibleFalseGone(tvpasso.Text == prim);
                    llcoletarnome.Visibility = Utils.ViewStateTrueVisibleFalseGone(tvpasso.Text == "1");
                    llcoletaremail.Visibility = Utils.ViewStateTrueVisibleFalseGone(tvpasso.Text == "2");
                    llcoletarsenha.Visibility = Utils.ViewStateTrueVisibleFalseGone(tvpasso.Text == "3");
                    llcoletarsenha2.Visibility = Utils.ViewStateTrueVisibleFalseGone(tvpasso.Text == "4");
                    llcoletartokentelefone.Visibility = Utils.ViewStateTrueVisibleFalseGone(tvpasso.Text == "5");
                    llcoletartokenemail.Visibility = Utils.ViewStateTrueVisibleFalseGone(tvpasso.Text == "6");

                    // The back button reads FECHAR only on step 0, and the forward button reads
                    // CONFIRMAR only on the last step.
                    btnao.Text = tvpasso.Text == "0" ? "FECHAR" : "VOLTAR";
                    btsim.Text = tvpasso.Text == ulti ? "CONFIRMAR" : "PRÓXIMO";

                    switch (tvpasso.Text)
                    {
                        case "0":
                            act.ShowKeyBoard(ettelefone);
                            break;
                        case "1":
                            act.ShowKeyBoard(etnome);
                            break;
                        case "2":
                            act.ShowKeyBoard(etemail);
                            break;
                        case "3":
                            act.ShowKeyBoard(etsenha);
                            break;
                        case "4":
                            act.ShowKeyBoard(etsenha2);
                            break;
                        case "5":
                            act.ShowKeyBoard(ettokentelefone);
                            break;
                        case "6":
                            act.ShowKeyBoard(ettokenemail);
                            break;
                        default:
                            act.HideKeyBoard(etnome);
                            break;
                    }
                };

                btnao.Click += (s, e) =>
                {
                    // On the first step this closes the dialog; on any later step it moves back
                    // one.
                    if (tvpasso.Text == prim) { gd.Dismiss(); } else { ProcessaPasso(-1, tvpasso); }
                };

                btsim.Click += async (s, e) =>
                {
                    try
                    {
                        // The step is read once before any await, so the switch acts on the step
                        // that was showing when the button was pressed.
                        string step = tvpasso.Text;
                        switch (step)
                        {
                            case "0":
                                Contexto.TopActivity.ShowProgressDialog("", true);
                                var ds = new TelefoneDto();
                                ds.Telefone = Utils.AjusteTelefone(ettelefone.Text, true);

                                // The reply is not inspected. If the call throws, the catch below
                                // keeps the user on step 0.
                                string r = await Contexto.Ctx.RestClient.Post<TelefoneDto, string>("api/v1/registro/validartelefone", ds);
                                string m = r;
                                Contexto.TopActivity.HideProgressDialog();

                                break;
                            case "1":
                                // For example, "ANA SILVA" has 9 characters and is refused; the
                                // exception message becomes the toast.
                                if (etnome.Text.Length < 10) { throw new Exception("Nome deve conter ao menos 10 caracteres"); }
                                break;
                            case "2":
                                // An empty email skips the server check entirely, so email is
                                // optional.
                                if (etemail.Text.Length > 0)
                                {

                                    Contexto.TopActivity.ShowProgressDialog("", true);
                                    var demm = new EmailDto();
                                    demm.Email = etemail.Text;
                                    string rx = await Contexto.Ctx.RestClient.Post<EmailDto, string>("api/v1/registro/validaremail", demm);
                                    string mx = rx;
                                    Contexto.TopActivity.HideProgressDialog();

                                }
                                break;
                            case "3":
                                if (etsenha.Text.Length < 5) { throw new Exception("Senha deve conter ao menos 5 caracteres"); }
                                break;
                            case "4":
                                // The two password fields must match exactly before anything is
                                // sent.
                                if (etsenha.Text != etsenha2.Text) { throw new Exception("Senha Diferente"); }
                                Contexto.TopActivity.ShowProgressDialog("", true);
                                regreq = new RegistroUsuarioReq();
                                regreq.Telefone = Utils.AjusteTelefone(ettelefone.Text, true);
                                regreq.Nome = etnome.Text;
                                regreq.Email = etemail.Text;
                                regreq.Senha = etsenha.Text;
                                // The response is kept for steps 5 and 6, which build their URLs
                                // from its `RegistroUsuarioId`.
                                var resx = await Contexto.Ctx.RestClient.Post<RegistroUsuarioReq, RegistroUsuarioResp>("api/v1/Registro", regreq);
                                regresp = resx;
                                Contexto.TopActivity.HideProgressDialog();
                                break;
                            case "5":
                                Contexto.TopActivity.ShowProgressDialog("", true);
                                ValidarToken validarg = new ValidarToken();
                                validarg.Token = ettokentelefone.Text;
                                // With `RegistroUsuarioId` 12, this posts to
                                // "api/v1/Registro/12/validartokentelefone".
                                var resz = await Contexto.Ctx.RestClient.Post<ValidarToken, RegistroUsuarioResp>("api/v1/Registro/" + regresp.RegistroUsuarioId + "/validartokentelefone", validarg);
                                var res = resz;

                                Contexto.TopActivity.HideProgressDialog();
                                // When the server reports `Finalizou`, a confirmation shows the
                                // name and phone, and its OK closes the registration dialog. The
                                // step still advances after the switch.
                                if (res.Finalizou)
                                {
                                    GDialog.ShowOptions("Cliente Registrado: " + regreq.Nome + System.Environment.NewLine + "Telefone:" + regreq.Telefone, "Registro de Cliente", "OK", () => { gd.Dismiss(); });
                                }
                                break;
                            case "6":
                                Contexto.TopActivity.ShowProgressDialog("", true);
                                ValidarToken validarh = new ValidarToken();
                                validarh.Token = ettokenemail.Text;
                                // Same as the phone token, but for the emailed token and its own
                                // endpoint.
                                var resw = await Contexto.Ctx.RestClient.Post<ValidarToken, RegistroUsuarioResp>("api/v1/Registro/" + regresp.RegistroUsuarioId + "/validartokenemail", validarh);
                                var resu = resw;

                                Contexto.TopActivity.HideProgressDialog();
                                if (resu.Finalizou)
                                {
                                    GDialog.ShowOptions("Cliente Registrado: " + regreq.Nome + System.Environment.NewLine + "Telefone:" + regreq.Telefone, "Registro de Cliente", "OK", () => { gd.Dismiss(); });
                                }
                                break;
                        }

                        // Reached only when the step's switch case completes without throwing.
                        // Advancing past the last step leaves every panel hidden.
                        ProcessaPasso(1, tvpasso);

                    }
                    catch (Exception ex)
                    {
                        // Any validation or request failure shows its message and clears the
                        // progress dialog, leaving the step unchanged.
                        GToast.Show(ex.Message, true);
                        Contexto.TopActivity.HideProgressDialog();
                    }

                };

                gd.SetContentView(contentView);
                gd.SetCanceledOnTouchOutside(true);
                gd.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(90), -1);

                // Setting the text fires the `TextChanged` handler attached above, which lays out
                // the first visible step; the handler must be attached before this call.
                ProcessaPasso(1, tvpasso);
            }
            catch (Exception ex)
            {
                // Errors while building the dialog are reported here instead of propagating.
                GDialog.ShowErrorx(ex, "Erro Informando Faixa");
            }
        }

        /// <summary>
        /// Parses the step text, adds `add` and writes it back. For example, "3" with -1 becomes
        /// "2". The write fires `tvpasso`'s `TextChanged` handler, which redraws the step.
        /// </summary>
        static void ProcessaPasso(int add, TextView tvpasso)
        {
            tvpasso.Text = (Extensions.ToInt(tvpasso.Text) + add).ToString("0");
        }
    }
}
