/*
 * Runs a two-step client deposit dialog, then sends, prints and reprints the deposit. Show keeps
 * all wizard state in local closures: the client found by phone is held in cli, and the current
 * step is held as the text of tvpasso. A TextChanged handler on tvpasso switches panels, button
 * labels and keyboard focus. Step 0 looks up the client and step 1 takes the amount. Confirming
 * runs a password check and then EnviarDepositoCliente, which posts the request and calls
 * Imprimir. The last response, the document type and a duplicate hash are saved in ConfigApp, and
 * SolicitarReimpressao reads them back to reprint.
 */
using System;
using System.Threading.Tasks;

using Android.App;
using Android.Widget;
using Android.OS;
using Android.Views;
using Android.Views.InputMethods;
using BelroVan.Pcl.Dto;
using Android.Content;
using Android.Graphics;
using Newtonsoft.Json;
using BelroVan.Pcl;
using Android.Text;
using System.Net.Http;
using Android.Icu.Util;

namespace com.obvovio.droid.agent
{
    public class DepositoCliente
    {

        public DepositoCliente()
        {
        }

        /// <summary>
        /// Builds the dialog, wires every handler and shows it; an exception raised while wiring is
        /// shown in a message dialog rather than passed to the caller.
        /// </summary>
        public static void Show(GActivity act)
        {
            try
            {

                var gd = new GDialog(act);

                var view1 = act.LayoutInflater.Inflate(Resource.Layout.DepositoCliente, null);

                var tvheader2 = view1.FindViewById<TextView>(Resource.Id.tvheader2);
                tvheader2.Text = "";

                var llcoletartelefone = view1.FindViewById<LinearLayout>(Resource.Id.llcoletartelefone);

                var ettelefone = view1.FindViewById<EditText>(Resource.Id.ettelefone);
                var tvcliente = view1.FindViewById<TextView>(Resource.Id.tvcliente);

                var llcoletarvalor = view1.FindViewById<LinearLayout>(Resource.Id.llcoletarvalor);

                var etvalor = view1.FindViewById<EditText>(Resource.Id.etvalor);

                // prim is the first step and ulti the last; the handlers compare tvpasso's text
                // against these, but the TextChanged handler also uses the literals "0" and "1",
                // so both must change together if steps are added.
                string prim = "0", ulti = "1";
                var tvpasso = view1.FindViewById<TextView>(Resource.Id.tvpasso);

                var btnao = view1.FindViewById<Button>(Resource.Id.btnao);

                var btsim = view1.FindViewById<Button>(Resource.Id.btsim);
                // Client returned by the phone lookup; null means no lookup has succeeded for the
                // current phone text, and btsim refuses to leave step 0 while it is null.
                DetalhesWebPublicUser cli = null;

                ettelefone.Text = "";
                tvcliente.Text = "";
                etvalor.Text = "";

                new EditTextMask(ettelefone, "###########");

                // The lookup runs when no client is held; once a client is held, the same click
                // advances through btsim instead. Both the Done action and btsim at step 0 route
                // through this handler.
                ettelefone.Click += async delegate
                {
                    try
                    {
                        if (cli == null)
                        {
                            // Any failure in the lookup leaves cli null and shows the message, so
                            // the user stays on step 0.
                            cli = await Cliente.GetClienteByTelefone(ettelefone.Text);

                            tvheader2.Text = cli.Nome;
                            tvcliente.Text = cli.Nome;



                            return;
                        }

                        btsim.PerformClick();
                    }
                    catch (Exception ex)
                    {
                        GDialog.ShowMessage(ex.Message, "Depósito Site Exemplo", "OK");
                    }
                };

                // Done on a non-empty phone field re-enters the click handler, which either looks
                // the client up or advances.
                ettelefone.EditorAction += async delegate (object sender, TextView.EditorActionEventArgs e)
                {

                    if (e.ActionId == ImeAction.Done
                       && ettelefone.Text.ToString() != "")
                    {
                        ettelefone.PerformClick();
                    }
                };

                // Every edit of the phone discards the held client and clears its name, so a
                // changed number forces a fresh lookup before step 0 can be left.
                ettelefone.TextChanged += delegate (object s, Android.Text.TextChangedEventArgs e)
                {
                    cli = null;
                    tvheader2.Text = "";
                    tvcliente.Text = "";

                };

                etvalor.SetFilters(new IInputFilter[] { new DecimalInputFilter(10, 2) });

                // Next with an amount above zero submits the step through btsim; an amount of 0
                // does nothing.
                etvalor.EditorAction += async delegate (object sender, TextView.EditorActionEventArgs e)
                {

                    if (e.ActionId == ImeAction.Next
                       && etvalor.Text.ToDecimal() > 0)
                    {
                        btsim.PerformClick();
                    }
                };

                // Every step change takes effect here, so steps must only be changed by writing
                // tvpasso.Text. For example, the text "1" shows the amount panel, hides the phone
                // panel, sets the labels to VOLTAR and CONFIRMAR and opens the keyboard on
                // etvalor; any other text except "0" hides the keyboard.
                tvpasso.TextChanged += delegate (object s, Android.Text.TextChangedEventArgs e)
                {
                    llcoletartelefone.Visibility = ((tvpasso.Text == prim).ViewStateTrueVisibleFalseGone());
                    llcoletarvalor.Visibility = ((tvpasso.Text == "1").ViewStateTrueVisibleFalseGone());

                    btnao.Text = (tvpasso.Text == "0" ? "FECHAR" : "VOLTAR");
                    btsim.Text = (tvpasso.Text == ulti ? "CONFIRMAR" : "PRÓXIMO");

                    switch (tvpasso.Text)
                    {
                        case "0":
                            act.ShowKeyBoard(ettelefone);
                            break;
                        case "1":
                            act.ShowKeyBoard(etvalor);
                            break;
                        default:
                            act.HideKeyBoard(etvalor);
                            break;
                    }

                };

                // On the first step this closes the dialog; otherwise it moves back one step.
                btnao.Click += delegate
                {
                    if (tvpasso.Text == prim)
                    {
                        gd.Dismiss();
                        return;
                    }

                    ProcessaPasso(-1, tvpasso);

                };

                // Decides by step: at step 0 it needs a client, at the last step it validates and
                // confirms, and in any other case it advances one step.
                btsim.Click += delegate
                {
                    try
                    {
                        // With no client, a typed phone triggers the lookup through the field's
                        // click handler; an empty phone raises the error below, which the catch
                        // shows as a message.
                        if (tvpasso.Text == prim && cli == null)
                        {
                            if (ettelefone.Text.Length > 0)
                            {
                                ettelefone.PerformClick();
                                return;
                            }

                            throw new Exception("Informe um cliente válido");
                        }

                        // The amount must lie within the logged agent's configured minimum and
                        // maximum. For example, with a minimum of 10.00, typing 5 shows the
                        // minimum in a toast and the step stays at 1.
                        if (tvpasso.Text == ulti)
                        {
                            if (etvalor.Text.ToDecimal() < Contexto.Ctx.PadraoAgenteLogado.VlDepositoClienteMinimo)
                            {
                                GToast.Show("Valor mínimo para depósito: R$:" + Contexto.Ctx.PadraoAgenteLogado.VlDepositoClienteMinimo.ToString("#,##0.00"),
                                    true);
                                return;
                            }

                            if (etvalor.Text.ToDecimal() > Contexto.Ctx.PadraoAgenteLogado.VlDepositoClienteMaximo)
                            {
                                GToast.Show("Valor máximo para depósito: R$:" + Contexto.Ctx.PadraoAgenteLogado.VlDepositoClienteMaximo.ToString("#,##0.00"),
                                    true);
                                return;
                            }

                            act.HideKeyBoard(etvalor);

                            // The summary is shown in the confirmation dialog and passed again to
                            // the password confirmation.
                            var obs1 = "Cliente: "
                                + cli.Nome
                                + Environment.NewLine
                                + "Valor do Depósito:"
                                + etvalor.Text.ToDecimal().ToString("n2");

                            GDialog.ShowOptions(obs1
                                    , "Depósito Site Exemplo"
                                    , "CONFIRMAR", () =>
                                        {
                                            // The send is handed to Utils.ConfimarSenha as a
                                            // callback, together with the summary and a notice
                                            // that the deposit cannot be cancelled.
                                            Utils.ConfimarSenha(Contexto.TopActivity, async delegate
                                            {
                                                // The amount is read from etvalor again when the
                                                // callback runs.
                                                await EnviarDepositoCliente(act, cli, etvalor.Text.ToDecimal(), gd);
                                            }, obs1, "Ao confirmar o depósito, não será permitido solicitar o cancelamento.");
                                        }
                                        , "VOLTAR", () =>
                                        {
                                            // Adding zero keeps the dialog on the amount step.
                                            ProcessaPasso(0, tvpasso);
                                        }
                                        , ""
                                        , null);
                            return;
                        }

                        // Reached at step 0 once a client is held, moving to step 1.
                        ProcessaPasso(1, tvpasso);
                    }
                    catch (Exception ex)
                    {
                        GDialog.ShowMessage(ex.Message, "Depósito Site Exemplo", "OK");
                    }
                };

                gd.SetContentView(view1);
                gd.SetCanceledOnTouchOutside(true);
                gd.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(90));

                // Adds one to tvpasso's layout value after the dialog is shown; the changed text
                // fires the TextChanged handler, which lays out the first visible step.
                ProcessaPasso(1, tvpasso);
            }
            catch (Exception ex)
            {
                GDialog.ShowMessage(ex.Message, "Depósito Site Exemplo", "OK");
            }

        }

        /// <summary>
        /// Parses the step text, adds add and writes it back, for example "0" plus 1 gives "1" and
        /// "1" plus -1 gives "0". No bounds are enforced; callers keep the step in range.
        /// </summary>
        static void ProcessaPasso(int add, TextView tvpasso)
        {
            tvpasso.Text = (tvpasso.Text.ToInt() + add).ToString("0");
        }

        /// <summary>
        /// Sends one deposit unless it matches the last one sent, saves what a later reprint needs,
        /// prints the slip and closes the wizard. On any exception the message is shown and the
        /// dialog stays open.
        /// </summary>
        private static async Task EnviarDepositoCliente(GActivity act, DetalhesWebPublicUser cli, decimal vl, GDialog gd)
        {
            try
            {
                Contexto.TopActivity.ShowProgressDialog();

                DepositoClienteReq req = new DepositoClienteReq();
                req.AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                req.ClienteId = cli.UsuarioId;
                req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
                req.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                req.Valor = vl;

                // A hash of the request, compared with the hash stored for the last successful
                // deposit so that a repeated send of the same request is caught.
                var hash = req.GetMD5DuplicidadeHash();

                // On a match, nothing is posted; the user can reprint the last slip or abandon,
                // and either choice closes the wizard.
                if (Contexto.Ctx.ConfigApp.Load<string>("hashultimodepositocliente", "", true) == hash)
                {
                    Contexto.TopActivity.HideProgressDialog();

                    GDialog.ShowOptions("Depósito Igual ao Anterior"
                                       , "Depósito Site Exemplo"
                                       , "Reimprimir", () =>
                                       {
                                           SolicitarReimpressao(act);
                                           gd.Dismiss();
                                       }
                                       , "Abandonar", () =>
                                       {
                                           gd.Dismiss();
                                       }
                                       , ""
                                       , null);
                    return;
                }

                // If the post throws, nothing below runs, so no response, document type or hash is
                // saved and the same deposit can be retried.
                var depreqresp = await Contexto.Ctx.RestClient.Post<DepositoClienteReq, DepositoClienteResp>(
                   "api/v1/root/DepositoCliente", req, true,
                          null, RestClient.ENCompress.Default);

                // The response is saved before printing so SolicitarReimpressao can reprint even
                // when this print fails.
                Contexto.Ctx.ConfigApp.Save("ultimodepositoclienteresp", depreqresp.SerializeToString(Formatting.None), true);

                Contexto.Ctx.SaveTpUltDoc("depositocliente");

                // The hash is stored only after a successful post, which makes the next identical
                // request hit the duplicate branch.
                Contexto.Ctx.ConfigApp.Save("hashultimodepositocliente", hash, true);

                // Imprimir handles its own print failures, so the lines below still run and the
                // wizard closes even if printing failed, while Imprimir's retry prompt stays up.
                await Imprimir(Contexto.TopActivity, depreqresp.DepositoClienteId, depreqresp.Slip, false);

                Contexto.TopActivity.HideProgressDialog();


                gd.Dismiss();

            }
            catch (Exception ex)
            {
                GDialog.ShowMessage(ex.Message, "Depósito Site Exemplo", "OK");
                Contexto.TopActivity.HideProgressDialog();
            }
        }



        /// <summary>
        /// Prints a slip script and logs it under the deposit id; reimprimindo is passed through to
        /// the printer.
        /// </summary>
        private static async Task Imprimir(GActivity act, long id, Slip s, bool reimprimindo)
        {
            try
            {

                GToast.Show("Imprimindo...", true);

                EnviarLog(id, "Imprimindo Depósito de Cliente");
                await GPrinter.Criar("").Imprimir(s.Script, false, reimprimindo);

                act.HideProgressDialog();

            }
            catch (Exception ex)
            {
                act.HideProgressDialog();

                ex.Nada();

                // Repetir calls Imprimir again with reimprimindo true, so each failed retry offers
                // the prompt again. Desistir logs the choice and then throws from inside its
                // callback.
                GDialog.ShowOptions("Erro Imprimindo"
                                                    , "Banca Exemplo"
                                                    , "Repetir", async () =>
                                                    {
                                                        act.ShowProgressDialog("Imprimindo o Depósito de Cliente");
                                                        await Imprimir(act, id, s, true);

                                                    }
                                                    , "Desistir", () =>
                                                    {
                                                        EnviarLog(id, "Desistiu de Reimpressão Depósito Cliente");
                                                        throw new Exception("Erro Imprimindo Depósito Cliente");
                                                    }, ""
                                                    , null);

            }
        }

        /// <summary>
        /// Tags the log with the deposit id, for example id 42 gives "#DepositoCliente_42#".
        /// </summary>
        public static void EnviarLog(long depid, string log)
        {
            Contexto.Ctx.Logger.Enviarx(log, "#DepositoCliente_" + depid.ToString() + "#");
        }

        /// <summary>
        /// Reprints the last deposit after three checks made in order: the last document type, a
        /// non-empty saved response, and the reprint time limit. Any failure is shown as an error
        /// dialog.
        /// </summary>
        public static void SolicitarReimpressao(GActivity act)
        {
            try
            {

                if (Contexto.Ctx.LoadTpUltDoc() != "depositocliente")
                {
                    throw new Exception("Último documento impresso não foi um depósito no site Exemplo.");
                }

                string json = Contexto.Ctx.ConfigApp.Load<string>("ultimodepositoclienteresp", "", true);

                if (json == "")
                {
                    throw new Exception("Último Depósito Cliente Não Localizado");
                }

                // For example, a last document 10 minutes old against a limit of 5 minutes fails
                // here.
                if (DateTime.Now.Subtract(Contexto.Ctx.LoadHrUltDoc()).TotalMinutes > Contexto.Ctx.AuthResp.ConfigsComum.ReimpresaoLimiteMinutos)
                {
                    throw new Exception("Tempo para reimpressão excedido.");
                }

                var ultreq = json.DeserializeFromString<DepositoClienteResp>();

                // The first callback reprints with reimprimindo true; the second does nothing.
                ReimpressaoPicker l = new ReimpressaoPicker(act
                                                          , async delegate (string x)
                                                          {
                                                              await Imprimir(act, ultreq.DepositoClienteId, ultreq.Slip, true);

                                                          }
                                                          , delegate (string x)
                                                          {
                                                              return;
                                                          });
                l.Show();

                return;


            }
            catch (Exception ex)
            {

                GDialog.ShowErrorx(ex, "Erro Reimpressão de Depósito Cliente");
            }
        }
    }
}
