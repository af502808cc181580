/*
 * Moves money between treasury accounts through a dialog, posts the transfer, stores the response
 * and prints its slip, and reprints the last stored slip on request. CriarTransferencia offers the
 * origin supervisor's own account and linked account as the source. The target is either a fixed
 * destination supervisor or one of the logged user's enabled accounts. Spinner handlers write the
 * chosen account ids into locals that the OK handler reads when it builds the request. After a
 * successful post the last-document type is set to "transferencia" and the response is saved under
 * "ultimotransferenciaresp", which SolicitarReimpressao reads back; printing and its retry loop go
 * through ImprimirTransferencia.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Android.App;
using Android.Views;
using Android.Widget;
using Newtonsoft.Json.Linq;
using BelroVan.Pcl.Dto;
using System.Linq;
using Android.Media;
using Android.Graphics;

namespace com.obvovio.droid.agent
{
    public class Transferencia
    {
        /// <summary>
        /// Shows the transfer dialog titled with label. When dest is null the user picks the
        /// destination account; otherwise the destination is dest's account. An exception before
        /// gd.Show is reported by the outer catch, and no dialog appears.
        /// </summary>
        public static void CriarTransferencia(PainelSupervisorAct act, string label, SupervisorBaseWorkForce orig, SupervisorBaseWorkForce dest)
        {
            string w = "a";
            try
            {
                w = "b1";
                var gd = new GDialog(act);
                View dv = act.LayoutInflater.Inflate(Resource.Layout.telax_transferencia, null);
                w = "b2";
                var dvtitle = dv.FindViewById<TextView>(Resource.Id.telax_transferencia_tvtitle);
                dvtitle.Text = label;
                var tvde = dv.FindViewById<TextView>(Resource.Id.telax_transferencia_tvde);
                var tvpara = dv.FindViewById<TextView>(Resource.Id.telax_transferencia_tvpara);
                var spinnercontaorigem = dv.FindViewById<Spinner>(Resource.Id.telax_transferencia_cbocontaorigem);
                var spinnercontadestino = dv.FindViewById<Spinner>(Resource.Id.telax_transferencia_cbocontadestino);
                var etvl = dv.FindViewById<EditText>(Resource.Id.telax_transferencia_etvl);
                var btmicr = dv.FindViewById<ImageView>(Resource.Id.telax_transferencia_btmic);
                var etobs = dv.FindViewById<EditText>(Resource.Id.telax_transferencia_etobs);
                var btok2 = dv.FindViewById<Button>(Resource.Id.telax_transferencia_bintransferirok);
                var btcancel2 = dv.FindViewById<Button>(Resource.Id.telax_transferencia_bintransferircancel);

                // Written by the origin spinner handler and read by the OK handler; it starts at
                // the first origin entry.
                int contaOrigemId;
                List<UsuarioContaTesourariaWorkforce> contaso = new List<UsuarioContaTesourariaWorkforce>();
                // Position 0 is orig's own account and position 1 its linked account; the origin
                // handler relies on this order.
                contaso.Add(new UsuarioContaTesourariaWorkforce() { ContaTesourariaId = orig.ContaTesourariaId, Nome = "Conta Leiturista", Operacao = "" });
                contaso.Add(new UsuarioContaTesourariaWorkforce() { ContaTesourariaId = orig.ContaTesourariaVinculadaId, Nome = "Conta Vinculada Leiturista", Operacao = "" });
                // Sent as Observacao. It stays empty until a selection event fires, then names the
                // kind of origin account.
                string obs = "";
                // These are the destination choices when dest is null. An empty list makes
                // contasd[0] throw, and the dialog is then not shown.
                var contasd = Contexto.Ctx.AuthResp.ConfigsUsuario.ContasTesourariaHabilitadas;

                w = "b2a";
                contaOrigemId = contaso[0].ContaTesourariaId;
                tvde.Text = "De " + contaso[0].Nome;
                spinnercontaorigem.Visibility = ViewStates.Visible;
                spinnercontaorigem.Adapter = new ArrayAdapter<string>(act, Resource.Layout.telax_textview_centered_justified, contaso.Select(x => x.Nome).ToArray());

                spinnercontaorigem.ItemSelected += (object s, AdapterView.ItemSelectedEventArgs e) =>
                {
                    try
                    {
                        // For example, picking position 1 sets the linked account id, the label
                        // "De Conta Vinculada Leiturista" and the observation for a linked source.
                        contaOrigemId = contaso[e.Position].ContaTesourariaId;
                        tvde.Text = "De " + contaso[e.Position].Nome;
                        obs = e.Position == 1 ? "Saindo de Conta Vinculada" : "Saindo de Conta Normal";
                    }
                    catch (Exception ex)
                    {
                        GToast.Show("Err Cbo " + ex.Message);
                    }
                };
                w = "b3";
                // Shared with the OK handler in the same way as contaOrigemId.
                int contaDestinoId = 0;
                if (dest == null)
                {
                    // Defaults to the first enabled account, so a transfer can be sent without
                    // touching the spinner.
                    contaDestinoId = contasd[0].ContaTesourariaId;
                    tvpara.Text = "Para " + contasd[0].Nome;
                    spinnercontadestino.Visibility = ViewStates.Visible;
                    spinnercontadestino.Adapter = new ArrayAdapter<string>(act, Resource.Layout.telax_textview_centered_justified, contasd.Select(x => x.Nome).ToArray());



                    spinnercontadestino.ItemSelected += (object s, AdapterView.ItemSelectedEventArgs e) =>
                    {
                        try
                        {
                            contaDestinoId = contasd[e.Position].ContaTesourariaId;
                            tvpara.Text = "Para " + contasd[e.Position].Nome;
                        }
                        catch (Exception ex)
                        {
                            GToast.Show("Err Cbo " + ex.Message);
                        }
                    };
                }
                else
                {
                    // With a fixed destination the spinner is hidden and both labels show
                    // supervisor names instead of account names. The origin label shows orig.Nome
                    // until the origin spinner fires again.
                    spinnercontadestino.Visibility = ViewStates.Gone;
                    contaDestinoId = dest.ContaTesourariaId;
                    tvde.Text = "De " + orig.Nome;
                    tvpara.Text = "Para " + dest.Nome;
                }
                w = "b3";
                etvl.Text = "";
                etobs.Text = "";
                // OK appears only for a positive amount, through the TextChanged handler below.
                btok2.Visibility = ViewStates.Invisible;
                w = "b4";

                btmicr.Click += (s, e) =>
                {
                    etvl.Text = "";
                };
                w = "b5";

                etvl.SetFilters(new Android.Text.IInputFilter[] { new DecimalInputFilter(10, 2) });

                etvl.TextChanged += (s, e) =>
                {
                    btok2.Visibility = (etvl.Text.ToDecimal() > 0 ? ViewStates.Visible : ViewStates.Invisible);
                };

                // Send from either field clicks OK only while it is visible, so a zero amount
                // cannot be submitted from the keyboard.
                etvl.EditorAction += (sender, e2) =>
                {
                    if (e2.ActionId == Android.Views.InputMethods.ImeAction.Send)
                    {
                        if (btok2.Visibility == ViewStates.Visible)
                        {
                            btok2.PerformClick();
                        }
                    }
                };
                etobs.EditorAction += (sender, e2) =>
                {
                    if (e2.ActionId == Android.Views.InputMethods.ImeAction.Send)
                    {
                        if (btok2.Visibility == ViewStates.Visible)
                        {
                            btok2.PerformClick();
                        }
                    }
                };


                w = "b6";

                btok2.Click += async (s, e) =>
                {
                    try
                    {
                        // Cleared first so that a failed post leaves reprint refused, rather than
                        // reprinting an older document.
                        Contexto.Ctx.SaveTpUltDoc("");

                        var p = new TransferenciaReq();
                        p.UsuarioId = orig.SupervisorId;
                        // UsuarioDestinoId is set only when there is a fixed destination
                        // supervisor.
                        if (dest != null)
                        {
                            p.UsuarioDestinoId = dest.SupervisorId;
                        }
                        p.ContaTesourariaId = contaOrigemId;
                        p.ContaTesourariaDestinoId = contaDestinoId;
                        p.Historico = "TRF " + etobs.Text;
                        p.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                        // The amount is sent negated: typing 150.00 sends Valor -150.00.
                        p.Valor = Convert.ToDecimal(-1) * etvl.Text.ToDecimal();
                        p.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
                        p.FinalizadoraId = 1;
                        p.Observacao = obs;

                        act.ShowProgressDialog("", true);
                        // If the printer test throws, the catch runs before any transfer reaches
                        // the server.
                        await GPrinter.Criar().TesteConexaoz();

                        TransferenciaResp pr = await Contexto.Ctx.RestClient.Post<TransferenciaReq, TransferenciaResp>("/api/v1/root/transferencia", p);
                        act.HideProgressDialog();

                        // This lowercase value must match the comparison in SolicitarReimpressao
                        // exactly.
                        Contexto.Ctx.SaveTpUltDoc("transferencia");
                        Contexto.Ctx.ConfigApp.Save("ultimotransferenciaresp", Utils.SerializeToString(pr, Newtonsoft.Json.Formatting.None), true);
                        await act.ShowDetalhes(true);
                        // Shows the entry id for the user to note; its OK callback clears both
                        // fields.
                        GDialog.ShowOptions(act, "Transferência Criada Com Sucesso" + Environment.NewLine + "Anote o Número da Transferência:" +
                            pr.LancamentoTesourariaId, "Transferencia " + pr.LancamentoTesourariaId.ToString(), "OK", () => { etvl.Text = ""; etobs.Text = ""; });

                        // Print errors are handled inside ImprimirTransferencia with a retry
                        // dialog, so the entry dialog is dismissed either way.
                        await Transferencia.ImprimirTransferencia(pr.LancamentoTesourariaId, pr.Slip, false);

                        gd.Dismiss();
                    }
                    catch (Exception ex)
                    {
                        // Keeps the entry dialog open with its values so the user can try again.
                        act.HideProgressDialog();
                        GDialog.ShowErrorx(ex);
                    }
                };
                w = "b7";

                // Hiding the keyboard is left to the DismissEvent handler, which covers this
                // button, outside touches and the dismiss after success.
                btcancel2.Click += (s, e) =>
                {
                    gd.Dismiss();
                };
                w = "b8";
                gd.DismissEvent += (s, e) =>
                {
                    act.HideKeyBoard(etvl);
                };


                gd.SetContentView(dv);
                gd.SetCanceledOnTouchOutside(true);
                w = "b8";

                gd.Show(GravityFlags.Center, -1, 5, Utils.PxWidthTelax(90), -1);
                act.ShowKeyBoard(etvl);
                w = "b9";
                w = "b10";
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(act, ex);
            }
        }

        /// <summary>
        /// Refuses, in this order: when the last document was not a transfer, when no response is
        /// stored, or when more minutes than ReimpresaoLimiteMinutos have passed since the last
        /// document. For example, 45 minutes against a limit of 30 is refused.
        /// </summary>
        public static void SolicitarReimpressao()
        {
            try
            {
                if (Contexto.Ctx.LoadTpUltDoc() != "transferencia")
                {
                    throw new Exception("Último documento impresso não foi uma transferência.");
                }

                string ss = Contexto.Ctx.ConfigApp.Load("ultimotransferenciaresp", "", true);
                if (ss == "")
                {
                    throw new Exception("Última Transferencia Não Localizada");
                }

                if (DateTime.Now.Subtract(Contexto.Ctx.LoadHrUltDoc()).TotalMinutes > Contexto.Ctx.AuthResp.ConfigsComum.ReimpresaoLimiteMinutos)
                {
                    throw new Exception("Tempo para reimpressão excedido.");
                }
                var ultreq = Utils.DeserializeFromString<TransferenciaResp>(ss);

                // Printing starts only if the user picks Reimprimir, and is flagged as a reprint.
                GDialog.ShowOptions("Reimpressão da Última Transferencia", "", "Reimprimir", async () =>
                {
                    try
                    {
                        await ImprimirTransferencia(ultreq.LancamentoTesourariaId, ultreq.Slip, true);
                    }
                    catch (Exception ex)
                    {
                        GDialog.ShowErrorx(ex, "Erro Reimpressão de Transferencia");
                    }
                }, "Fechar", () => { });
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(ex, "Erro Reimpressão de Transferencia");
            }
        }



        /// <summary>
        /// Prints the slip script. On failure it logs and offers Repetir, which calls this method
        /// again as a reprint. Each new failure opens another dialog until Desistir is chosen.
        /// </summary>
        public static async Task ImprimirTransferencia(long id, Slip s, bool reimpressao)
        {
            try
            {
                EnviarLog(id, "Imprimindo Transferencia");
                await GPrinter.Criar().Imprimir(s.Script, false, reimpressao);
            }
            catch (Exception ex)
            {
                EnviarLog(id, "Erro Imprimindo Transferencia: " + ex.Message);
                GDialog.ShowOptions("Erro Imprimindo", "Contoso Games", "Repetir", async () => {
                    EnviarLog(id, "Repetir Impressão Transferencia");
                    await ImprimirTransferencia(id, s, true);
                }, "Desistir", () => { EnviarLog(id, "Desistiu de Reimpressão Transferencia"); });
            }
        }

        /// <summary>
        /// Tags each log line with the entry id, for example #Transferencia_7# for id 7.
        /// </summary>
        public static void EnviarLog(long supid, string log)
        {
            Contexto.Ctx.Logger.Enviarx(log, "#Transferencia_" + supid.ToString() + "#");
        }
    }
}
