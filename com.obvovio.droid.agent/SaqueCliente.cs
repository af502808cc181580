/*
 * Runs a three-step client withdrawal dialog (phone lookup, amount, then an SMS token), and prints
 * or reprints the resulting slip. Show keeps its state in local closures: cli from the phone
 * lookup, saqreq and saqresp from the withdrawal post, and the current step as the text of
 * tvpasso. A TextChanged handler on tvpasso switches panels, button labels and keyboard focus.
 * Confirming the amount posts the withdrawal and moves to the token step. Confirming the token
 * posts it under saqresp's id, saves the response and document type in ConfigApp, and calls
 * Imprimir. SolicitarReimpressao reads those saved values back to reprint.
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

namespace com.obvovio.droid.agent
{
    public class SaqueCliente
    {

        /// <summary>
        /// Builds and shows the wizard; an exception raised while wiring it is shown through
        /// GDialog.ShowErrorx instead of being passed to the caller.
        /// </summary>
        public static void Show(GActivity act)
        {
            try
            {
                var gd = new GDialog(act);

                var view1 = act.LayoutInflater.Inflate(Resource.Layout.SaqueCliente, null);

                var tvheader2 = view1.FindViewById<TextView>(Resource.Id.tvheader2);
                tvheader2.Text = "";

                var llcoletartelefone = view1.FindViewById<LinearLayout>(Resource.Id.llcoletartelefone);

                var ettelefone = view1.FindViewById<EditText>(Resource.Id.ettelefone);
                var tvcliente = view1.FindViewById<TextView>(Resource.Id.tvcliente);

                var llcoletarvalor = view1.FindViewById<LinearLayout>(Resource.Id.llcoletarvalor);

                var etvalor = view1.FindViewById<EditText>(Resource.Id.etvalor);

                var llcoletartoken = view1.FindViewById<LinearLayout>(Resource.Id.llcoletartoken);

                var ettoken = view1.FindViewById<EditText>(Resource.Id.ettoken);

                // prim is the first step and ulti the last; the handlers also compare against the
                // literals "0", "1" and "2", so these must stay in step with ulti.
                string prim = "0", ulti = "2";
                var tvpasso = view1.FindViewById<TextView>(Resource.Id.tvpasso);

                var btnao = view1.FindViewById<Button>(Resource.Id.btnao);

                var btsim = view1.FindViewById<Button>(Resource.Id.btsim);
                // Client returned by the phone lookup; null blocks leaving step 0, and the amount
                // step reads its name and available balance.
                DetalhesWebPublicUser cli = null;
                // Request and response of the withdrawal posted at step 1; the token step builds
                // its URL from saqresp's id.
                SaqueClienteReq saqreq = null;
                SaqueClienteResp saqresp = null;
                ettelefone.Text = "";
                tvcliente.Text = "";
                etvalor.Text = "";
                ettoken.Text = "";


                new EditTextMask(ettelefone, "###########");

                // The lookup runs when no client is held, otherwise the click advances through
                // btsim; failures are shown as a toast and leave cli null.
                ettelefone.Click += async delegate
                {
                    try
                    {
                        if (cli == null)
                        {
                            cli = await Cliente.GetClienteByTelefone(ettelefone.Text);

                            tvheader2.Text = cli.Nome;
                            tvcliente.Text = cli.Nome;
                            return;
                        }

                        btsim.PerformClick();
                    }
                    catch (Exception ex)
                    {
                        GToast.Show(ex.Message, true);
                    }
                };

                ettelefone.EditorAction += async delegate (object sender, TextView.EditorActionEventArgs e)
                {

                    if (e.ActionId == ImeAction.Done
                       && ettelefone.Text.ToString() != "")
                    {
                        ettelefone.PerformClick();
                    }
                };

                // Each edit of the phone discards the held client, so a new number needs a new
                // lookup before step 0 can be left.
                ettelefone.TextChanged += delegate (object s, Android.Text.TextChangedEventArgs e)
                {
                    cli = null;
                    tvheader2.Text = "";
                    tvcliente.Text = "";

                };

                etvalor.SetFilters(new IInputFilter[] { new DecimalInputFilter(10, 2) });

                // Next with an amount above zero submits the amount step through btsim.
                etvalor.EditorAction += async delegate (object sender, TextView.EditorActionEventArgs e)
                {

                    if (e.ActionId == ImeAction.Next
                       && etvalor.Text.ToDecimal() > 0)
                    {
                        btsim.PerformClick();
                    }
                };

                new EditTextMask(ettoken, "####");

                // Done with a token whose numeric value is above zero submits the token step, so
                // "0000" does nothing.
                ettoken.EditorAction += async delegate (object sender, TextView.EditorActionEventArgs e)
                {

                    if (e.ActionId == ImeAction.Done
                       && ettoken.Text.ToDecimal() > 0)
                    {
                        btsim.PerformClick();
                    }
                };

                // Every step change takes effect here, so steps must only be changed by writing
                // tvpasso.Text. For example, "2" shows only the token panel, sets the labels to
                // VOLTAR and CONFIRMAR and opens the keyboard on ettoken.
                tvpasso.TextChanged += delegate (object s, Android.Text.TextChangedEventArgs e)
                {
                    llcoletartelefone.Visibility = ((tvpasso.Text == prim).ViewStateTrueVisibleFalseGone());
                    llcoletarvalor.Visibility = ((tvpasso.Text == "1").ViewStateTrueVisibleFalseGone());
                    llcoletartoken.Visibility = ((tvpasso.Text == "2").ViewStateTrueVisibleFalseGone());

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
                        case "2":
                            act.ShowKeyBoard(ettoken);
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

                // Decides by step: step 0 needs a client, step 1 validates and posts the
                // withdrawal, the last step validates the token, and any other case advances one
                // step.
                btsim.Click += delegate
                {
                    try
                    {
                        // With no client, a typed phone triggers the lookup through the click
                        // handler; an empty phone raises the error that the catch shows as a
                        // toast.
                        if (tvpasso.Text == prim && cli == null)
                        {
                            if (ettelefone.Text.Length > 0)
                            {
                                ettelefone.PerformClick();
                                return;
                            }

                            throw new Exception("Informe um cliente válido");
                        }


                        // The amount must lie within the agent's minimum and maximum and must not
                        // exceed the client's available balance. For example, with an available
                        // balance of 100.00, typing 150 shows the balance in a toast and the step
                        // stays at 1.
                        if (tvpasso.Text == "1")
                        {
                            if (etvalor.Text.ToDecimal() < Contexto.Ctx.PadraoAgenteLogado.VlSaqueClienteMinimo)
                            {
                                GToast.Show("Valor mínimo para saque: R$:" + Contexto.Ctx.PadraoAgenteLogado.VlSaqueClienteMinimo.ToString("#,##0.00"),
                                    true);
                                return;
                            }

                            if (etvalor.Text.ToDecimal() > Contexto.Ctx.PadraoAgenteLogado.VlSaqueClienteMaximo)
                            {
                                GToast.Show("Valor máximo para saque: R$:" + Contexto.Ctx.PadraoAgenteLogado.VlSaqueClienteMaximo.ToString("#,##0.00"),
                                    true);
                                return;
                            }

                            if (etvalor.Text.ToDecimal() > cli.VlDisponivelSaque)
                            {
                                GToast.Show("Valor disponível para saque: R$:" + cli.VlDisponivelSaque.ToString("#,##0.00"),
                                    true);
                                return;
                            }






                            // This confirmation always ends the handler, so the amount step is
                            // never left by the fallthrough below; only a successful post moves
                            // on.
                            GDialog.ShowOptions("Cliente: "
                                                + cli.Nome
                                                + Environment.NewLine
                                                + "Valor do Saque:"
                                                + etvalor.Text.ToDecimal().ToString("n2")
                                , "Saque Cliente"
                                , "CONFIRMAR", async () =>
                                 {
                                     try
                                     {

                                         Contexto.TopActivity.ShowProgressDialog();



                                         // Each confirmation here posts again and replaces saqreq
                                         // and saqresp, so going back from the token step and
                                         // confirming again makes the token step use the newest
                                         // response's id.
                                         saqreq = new SaqueClienteReq();
                                         saqreq.AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                                         saqreq.ClienteId = cli.UsuarioId;
                                         saqreq.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
                                         saqreq.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                                         saqreq.Valor = etvalor.Text.ToDecimal();

                                         saqresp = await Contexto.Ctx.RestClient.Post<SaqueClienteReq, SaqueClienteResp>(
                                         "api/v1/root/SaqueCliente", saqreq, true,
                                                 null, RestClient.ENCompress.Default);

                                         // On success the progress is hidden and the SMS notice
                                         // shown before moving to the token step; a failure is
                                         // caught below and keeps the amount step.
                                         Contexto.TopActivity.HideProgressDialog();

                                         GToast.Show("Enviado SMS Contendo o Token de Validação do Saque.", true);

                                         ProcessaPasso(1, tvpasso);

                                     }
                                     catch (Exception ex)
                                     {
                                         GToast.Show(ex.Message, true);
                                         Contexto.TopActivity.HideProgressDialog();
                                     }
                                 }
                                 , "VOLTAR", () =>
                                 {
                                     ProcessaPasso(0, tvpasso);
                                 }
                                 , ""
                                 , null);
                            return;
                        }

                        // The last step validates the SMS token against the withdrawal returned by
                        // the step-1 post.
                        if (tvpasso.Text == ulti)
                        {

                            GDialog.ShowOptions("Cliente: "
                                                    + cli.Nome
                                                    + Environment.NewLine
                                                    + "Valor do Saque:"
                                                    + etvalor.Text.ToDecimal().ToString("n2") + Environment.NewLine
                                                    + "Token:" + ettoken.Text
                                    , "Saque Cliente"
                                    , "CONFIRMAR", async () =>
                                     {
                                         try
                                         {
                                             Contexto.TopActivity.ShowProgressDialog();

                                             ValidarToken token = new ValidarToken();
                                             token.Token = ettoken.Text;

                                             // The token is posted to a URL that embeds saqresp's
                                             // id; the returned response carries the slip that
                                             // gets printed.
                                             var resp = await Contexto.Ctx.RestClient.Post<ValidarToken, SaqueClienteResp>(
                                             "api/v1/root/saquecliente/" + saqresp.SaqueClienteId.ToString() + "/validartokentelefone", token, true
                                                     , null, RestClient.ENCompress.Default);

                                             // The response and document type are saved before
                                             // printing so a reprint stays possible if this print
                                             // fails. Unlike the deposit flow, no duplicate hash
                                             // is stored.
                                             Contexto.Ctx.ConfigApp.Save("ultimosaqueclienteresp", resp.SerializeToString(Formatting.None), true);

                                             Contexto.Ctx.SaveTpUltDoc("saquecliente");

                                             // Imprimir handles its own print failures, so the
                                             // dialog is still dismissed afterwards while any
                                             // retry prompt stays up.
                                             await Imprimir(Contexto.TopActivity, saqresp.SaqueClienteId, resp.Slip, false);

                                             Contexto.TopActivity.HideProgressDialog();
                                             act.HideKeyBoard(etvalor);
                                             gd.Dismiss();
                                         }
                                         catch (Exception ex)
                                         {

                                             GToast.Show(ex.Message, true);
                                             Contexto.TopActivity.HideProgressDialog();
                                         }
                                     }
                                     , "VOLTAR", () =>
                                     {
                                         // Adding zero keeps the dialog on the token step.
                                         ProcessaPasso(0, tvpasso);
                                     }
                                     , ""
                                     , null);
                            return;
                        }

                        // Reached at step 0 once a client is held, moving to the amount step.
                        ProcessaPasso(1, tvpasso);

                    }
                    catch (Exception ex)
                    {
                        GToast.Show(ex.Message, true);
                    }
                };

                gd.SetContentView(view1);
                gd.SetCanceledOnTouchOutside(true);
                gd.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(90));

                // Adds one to tvpasso's layout value after showing; the changed text fires the
                // TextChanged handler, which lays out the first visible step.
                ProcessaPasso(1, tvpasso);
            }
            catch (Exception ex)
            {

                GDialog.ShowErrorx(ex, "Erro Informando Faixa");
            }

        }

        /// <summary>
        /// Parses the step text, adds add and writes it back, for example "1" plus 1 gives "2". No
        /// bounds are enforced; callers keep the step in range.
        /// </summary>
        static void ProcessaPasso(int add, TextView tvpasso)
        {
            tvpasso.Text = (tvpasso.Text.ToInt() + add).ToString("0");
        }

        /// <summary>
        /// Prints a slip script and logs it under the withdrawal id; reimprimindo is passed through
        /// to the printer.
        /// </summary>
        private static async Task Imprimir(GActivity act, long id, Slip s, bool reimprimindo)
        {
            try
            {

                GToast.Show("Imprimindo...", true);

                EnviarLog(id, "Imprimindo Saque de Cliente");
                await GPrinter.Criar("").Imprimir(s.Script, false, reimprimindo);

                act.HideProgressDialog();

            }
            catch (Exception ex)
            {
                act.HideProgressDialog();

                ex.Nada();

                // Repetir calls Imprimir again with reimprimindo true, so each failed retry offers
                // the prompt again. Desistir logs the choice and throws from inside its callback.
                GDialog.ShowOptions("Erro Imprimindo"
                                                    , ""
                                                    , "Repetir", async () =>
                                                    {
                                                        act.ShowProgressDialog("Imprimindo o Saque de Cliente");
                                                        await Imprimir(act, id, s, true);

                                                    }
                                                    , "Desistir", () =>
                                                    {
                                                        EnviarLog(id, "Desistiu de Reimpressão Saque Cliente");
                                                        throw new Exception("Erro Imprimindo Saque Cliente");
                                                    }, ""
                                                    , null);

            }
        }

        /// <summary>
        /// Tags the log with the withdrawal id, for example id 7 gives "#SaqueCliente_7#".
        /// </summary>
        public static void EnviarLog(long sqid, string log)
        {
            Contexto.Ctx.Logger.Enviarx(log, "#SaqueCliente_" + sqid.ToString() + "#");
        }


        /// <summary>
        /// Reprints the last withdrawal after three checks made in order: the last document type, a
        /// non-empty saved response, and the reprint time limit in minutes. Any failure is shown
        /// through GDialog.ShowErrorx.
        /// </summary>
        public static void SolicitarReimpressao(GActivity act)
        {
            try
            {

                if (Contexto.Ctx.LoadTpUltDoc() != "saquecliente")
                {
                    throw new Exception("Último documento impresso não foi um saque do site Exemplo.");
                }

                string json = Contexto.Ctx.ConfigApp.Load<string>("ultimosaqueclienteresp", "", true);

                if (json == "")
                {
                    throw new Exception("Último Saque Cliente Não Localizado");
                }

                // For example, a last document 12 minutes old against a limit of 10 minutes fails
                // here.
                if (DateTime.Now.Subtract(Contexto.Ctx.LoadHrUltDoc()).TotalMinutes > Contexto.Ctx.AuthResp.ConfigsComum.ReimpresaoLimiteMinutos)
                {
                    throw new Exception("Tempo para reimpressão excedido.");
                }

                var ultreq = json.DeserializeFromString<SaqueClienteResp>();

                // The first callback reprints the saved slip with reimprimindo true; the second
                // does nothing.
                ReimpressaoPicker l = new ReimpressaoPicker(act
                                                          , async delegate (string x)
                                                          {
                                                              await Imprimir(act, ultreq.SaqueClienteId, ultreq.Slip, true);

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

                GDialog.ShowErrorx(ex, "Erro Reimpressão de Saque Cliente");
            }
        }
    }
}
