/*
 * Registers a cash supply for an agency through a dialog, posts it to the server, stores the
 * response and prints its slip, and reprints the last stored slip on request. CriarSuprimento
 * wires up the dialog. Its OK handler sets the last-document type to empty before posting and to
 * "Suprimento" after success, and saves the serialized response under "ultimosuprimentoresp".
 * SolicitarReimpressao reads both values back, so it relies on a successful registration having
 * stored them. Printing and its retry loop go through xImprimirSuprimento, which logs each step
 * through EnviarLog tagged with the supply id.
 */
using System;
using System.Threading.Tasks;
using Android.Views;
using Android.App;
using BelroVan.Pcl.Dto;
using Newtonsoft.Json.Linq;
using Android.Widget;

namespace com.obvovio.droid.agent
{
    public class Suprimento
    {
        /// <summary>
        /// Builds and shows the supply dialog for agency ag. Every widget handler is a closure over
        /// the local views, so the dialog keeps no other state. An exception before gd.Show leaves
        /// the dialog unshown and is reported by the outer catch.
        /// </summary>
        public static void CriarSuprimento(PainelAgenciaAct act, AgenciaBaseWorkForceII ag)
        {
            string wh = "a";
            try
            {
                wh = "b1";
                var gd = new GDialog(act);
                View dv = act.LayoutInflater.Inflate(Resource.Layout.telax_suprimento, null);
                wh = "b2";

                var tt1 = dv.FindViewById<TextView>(Resource.Id.telax_suprimento_tvtitle);
                var etvl = dv.FindViewById<EditText>(Resource.Id.telax_suprimento_etvl);
                var btmicr = dv.FindViewById<ImageView>(Resource.Id.telax_suprimento_btmic);
                var etobs = dv.FindViewById<EditText>(Resource.Id.telax_suprimento_etobs);
                var btok = dv.FindViewById<Button>(Resource.Id.telax_suprimento_bintok);
                var btcancel = dv.FindViewById<Button>(Resource.Id.telax_suprimento_bintcancel);
                wh = "b3";
                etvl.Text = "";
                etobs.Text = "";
                // OK stays hidden until the amount parses to more than zero, which also blocks the
                // keyboard Send action below.
                btok.Visibility = ViewStates.Invisible;
                wh = "b4";

                // Here the microphone image only clears the amount field.
                btmicr.Click += (s, e) =>
                {
                    etvl.Text = "";
                };
                wh = "b5";
                etvl.SetFilters(new Android.Text.IInputFilter[] { new DecimalInputFilter(10, 2) });

                etvl.TextChanged += (s, e) =>
                {
                    // Re-evaluated on every edit: "12.50" shows OK, while a value that parses to 0
                    // or less hides it again.
                    btok.Visibility = (etvl.Text.ToDecimal() > 0 ? ViewStates.Visible : ViewStates.Invisible);
                };

                etvl.EditorAction += (sender, e2) =>
                {
                    // Send from either field submits only while OK is visible, so the keyboard
                    // cannot post an amount of zero or less.
                    if (e2.ActionId == Android.Views.InputMethods.ImeAction.Send)
                    {
                        if (btok.Visibility == ViewStates.Visible)
                        {
                            btok.PerformClick();
                        }
                    }
                };
                etobs.EditorAction += (sender, e2) =>
                {
                    if (e2.ActionId == Android.Views.InputMethods.ImeAction.Send)
                    {
                        if (btok.Visibility == ViewStates.Visible)
                        {
                            btok.PerformClick();
                        }
                    }
                };
                wh = "b6";
                btok.Click += async (s, e) =>
                {
                    try
                    {
                        // Clearing the last-document type first means a failed post leaves reprint
                        // refused, instead of reprinting the previous document.
                        Contexto.Ctx.SaveTpUltDoc("");
                        act.HideKeyBoard(etvl);
                        var p = new SuprimentoReq();
                        p.SupervisorId = Contexto.Ctx.AuthResp.ConfigsSupervisor.Supervisor.SupervisorId;
                        p.AgenciaId = ag.AgenciaId;
                        p.Observacao = etobs.Text;
                        p.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                        p.VlSuprimento = etvl.Text.ToDecimal();
                        p.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);

                        act.ShowProgressDialog("", true);
                        // The printer connection is tested before the post; if the test throws,
                        // the catch runs and no supply is sent to the server.
                        await GPrinter.Criar().TesteConexaoz();
                        var pr = await Contexto.Ctx.RestClient.Post<SuprimentoReq, SuprimentoResp>("/api/v1/root/Suprimento", p);
                        act.HideProgressDialog();

                        // The type is marked and the response stored only after the post succeeds;
                        // SolicitarReimpressao needs both.
                        Contexto.Ctx.SaveTpUltDoc("Suprimento");
                        Contexto.Ctx.ConfigApp.Save("ultimosuprimentoresp", Utils.SerializeToString(pr, Newtonsoft.Json.Formatting.None), true);
                        await act.ShowDetalhes(true);

                        // The OK callback of this message clears both input fields.
                        GDialog.ShowOptions(act, "Suprimento Registrado Com Sucesso" + Environment.NewLine + "Suprimento:" +
                            pr.SuprimentoId, "Suprimento", "OK", () => { etvl.Text = ""; etobs.Text = ""; });

                        // Print failures are handled inside xImprimirSuprimento with a retry
                        // dialog, so the entry dialog is dismissed whether or not the slip
                        // printed.
                        await Suprimento.xImprimirSuprimento(pr.SuprimentoId, pr.Slip, false);
                        gd.Dismiss();
                    }
                    catch (Exception ex)
                    {
                        // Hides the progress dialog in case the failure came after it was shown;
                        // the entry dialog stays open with its values for another try.
                        act.HideProgressDialog();
                        GDialog.ShowErrorx(ex);
                    }
                };
                wh = "b7";

                btcancel.Click += (s, e) =>
                {
                    act.HideKeyBoard(etvl);
                    gd.Dismiss();
                };
                wh = "b8";
                gd.SetContentView(dv);
                gd.SetCanceledOnTouchOutside(true);
                wh = "b8";
                gd.DismissEvent += (s, e) =>
                {
                    act.HideKeyBoard(etvl);
                };
                gd.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(90), -1);
                act.ShowKeyBoard(etvl);
                wh = "b9";
                wh = "b10";
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(act, ex);
            }
        }

        /// <summary>
        /// Checks run in order: the last document must be a supply, its stored response must exist,
        /// and the minutes since the last document must not exceed ReimpresaoLimiteMinutos. For
        /// example, with a limit of 30, 31 minutes elapsed is refused. Each failure is thrown and
        /// shown by the catch.
        /// </summary>
        public static void SolicitarReimpressao()
        {
            try
            {
                if (Contexto.Ctx.LoadTpUltDoc() != "Suprimento")
                {
                    throw new Exception("Último documento impresso não foi um suprimento.");
                }

                string ss = Contexto.Ctx.ConfigApp.Load("ultimosuprimentoresp", "", true);
                if (ss == "")
                {
                    throw new Exception("Último Suprimento Não Localizado");
                }

                if (DateTime.Now.Subtract(Contexto.Ctx.LoadHrUltDoc()).TotalMinutes > Contexto.Ctx.AuthResp.ConfigsComum.ReimpresaoLimiteMinutos)
                {
                    throw new Exception("Tempo para reimpressão excedido.");
                }
                var ultreq = Utils.DeserializeFromString<SuprimentoResp>(ss);

                // Printing happens only when the user picks Reimprimir, and the slip is flagged as
                // a reprint.
                GDialog.ShowOptions("Reimpressão do Último Suprimento", "", "Reimprimir", async () =>
                {
                    try
                    {
                        await Suprimento.xImprimirSuprimento(ultreq.SuprimentoId, ultreq.Slip, true);
                    }
                    catch (Exception ex)
                    {
                        GDialog.ShowErrorx(ex, "Erro Reimpressão de Suprimento");
                    }
                }, "Fechar", () => { });
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(ex, "Erro Reimpressão de Suprimento");
            }
        }

        /// <summary>
        /// Prints the slip script. On failure it logs and offers Repetir, which calls this method
        /// again flagged as a reprint. Each further failure opens another retry dialog until the
        /// user picks Desistir.
        /// </summary>
        public static async Task xImprimirSuprimento(long id, Slip s, bool reimpressao)
        {
            try
            {
                EnviarLog(id, "Imprimindo Suprimento");
                await GPrinter.Criar().Imprimir(s.Script, false, reimpressao);
            }
            catch (Exception ex)
            {
                EnviarLog(id, "Erro Imprimindo Suprimento: " + ex.Message);
                GDialog.ShowOptions("Erro Imprimindo", "Contoso Games", "Repetir", async () =>
                {
                    EnviarLog(id, "Repetir Impressão Suprimento");
                    await xImprimirSuprimento(id, s, true);
                }, "Desistir", () => { EnviarLog(id, "Desistiu de Reimpressão Suprimento"); });
            }
        }


        /// <summary>
        /// Log entries carry a tag such as #Suprimento_42# for supply id 42.
        /// </summary>
        public static void EnviarLog(long supid, string log)
        {
            Contexto.Ctx.Logger.Enviarx(log, "#Suprimento_" + supid.ToString() + "#");
        }
    }
}
