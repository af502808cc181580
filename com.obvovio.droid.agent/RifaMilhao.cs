/*
 * Shows a dialog for buying raffle shares, turns the chosen share count into an EmitirRifaReq,
 * posts it to the server and then routes the returned slip to a printer, an image share or a link
 * share. All state sits in static fields: the activity, the raffle, the share count and the views
 * of the last dialog. Show must therefore run before SetCotas, SolicitarConfirmacaox or
 * EnviarRequisicao touch them. A request whose duplicate hash matches the last successful one
 * needs an extra confirmation. Failed sends are collected in logsenvio and offered for retry with
 * the same request object.
 */
using Android.Views;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;
using static Android.Widget.ExpandableListView;
using static BelroVan.Pcl.Dto.Aposta;
using static Android.Location.GnssMeasurement;
using DT = BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    public class RifaMilhao
    {
        // RifaMilhao

        private static TextView tvvalorapagar;
        /// <summary>
        /// Views from the dialog built by the most recent Show; SetCotas writes to them directly,
        /// so calling it before any Show would fail on null.
        /// </summary>
        private static TextView tvcotas;
        /// <summary>
        /// Dialog opened by the latest Show, kept so a new Show or a successful send can dismiss
        /// it.
        /// </summary>
        private static GDialog lastgdbilhetes = null;
        private static RifaWorkForceAux Rifa;
        /// <summary>
        /// Share count for the open dialog. SetCotas caps it at 300, and the minus button is
        /// disabled at 0, which keeps it from going negative through the UI.
        /// </summary>
        private static int QtCotas = 0;
        private static ImageView ivexcluir;
        private static TextView tvcliente;
        private static ImageView ivfinalizar;
        private static FrameLayout flmais;
        private static FrameLayout flmenos;
        private static EmitirRifaAct Act;
        /// <summary>
        /// Rebuilds the whole dialog on each call and rebinds every static view field to the new
        /// layout, so handlers from an older dialog write into the new views.
        /// </summary>
        public static void Show(EmitirRifaAct act, RifaWorkForceAux rif)
        {
            Act = act;
            Rifa = rif;
            string ondel = "a";
            try
            {
                // A previous dialog is closed first; a failure to dismiss it is swallowed so it
                // cannot block opening the new one.
                if (lastgdbilhetes != null)
                {
                    try { lastgdbilhetes.Dismiss(); } catch (Exception ex) { }
                }
                ondel = "b";
                var gdbilhetes = new GDialog(act);
                lastgdbilhetes = gdbilhetes;
                View view = act.LayoutInflater.Inflate(Resource.Layout.rifamilhao, null);
                var mainHolder = view.FindViewById<Android.Widget.LinearLayout>(Resource.Id.mainHolder);
                ivexcluir = view.FindViewById<Android.Widget.ImageView>(Resource.Id.ivexcluir);
                ivfinalizar = view.FindViewById<Android.Widget.ImageView>(Resource.Id.ivfinalizar);
                var llcliente = view.FindViewById<Android.Widget.LinearLayout>(Resource.Id.llcliente);
                tvcliente = view.FindViewById<Android.Widget.TextView>(Resource.Id.tvcliente);
                tvcliente.Text = "";
                tvvalorapagar = view.FindViewById<Android.Widget.TextView>(Resource.Id.tvvalorapagar);
                tvvalorapagar.Text = "";
                tvcotas = view.FindViewById<Android.Widget.TextView>(Resource.Id.tvcotas);
                tvcotas.Text = "";
                var ivimgrifa = view.FindViewById<Android.Widget.ImageView>(Resource.Id.ivimgrifa);
                var fl10 = view.FindViewById<Android.Widget.FrameLayout>(Resource.Id.fl10);
                var fl20 = view.FindViewById<Android.Widget.FrameLayout>(Resource.Id.fl20);
                var fl50 = view.FindViewById<Android.Widget.FrameLayout>(Resource.Id.fl50);
                var fl100 = view.FindViewById<Android.Widget.FrameLayout>(Resource.Id.fl100);
                var fl200 = view.FindViewById<Android.Widget.FrameLayout>(Resource.Id.fl200);
                var fl300 = view.FindViewById<Android.Widget.FrameLayout>(Resource.Id.fl300);
                flmais = view.FindViewById<Android.Widget.FrameLayout>(Resource.Id.flmais);
                flmenos = view.FindViewById<Android.Widget.FrameLayout>(Resource.Id.flmenos);


                // actions
                mainHolder.Click += (s, e) =>
                {
                    if (ivfinalizar.Visibility == ViewStates.Visible)
                    {
                        ivfinalizar.PerformClick();
                    }
                };
                ivexcluir.Click += (s, e) =>
                {
                    SetCotas(0); // excluindo todos os bilhetes dessa tela
                };
                ivfinalizar.Click += (s, e) =>
                {
                    try
                    {
                        SolicitarConfirmacaox();
                    }
                    catch (Exception ex)
                    {
                        GDialog.ShowErrorx(ex, "Falha Enviando Rifa");
                    }
                };


                // The text typed here is sent later as Req.Referencia; the current text is passed
                // in as the starting value.
                llcliente.Click += (s, e) =>
                {
                    Utils.InformarCliente(x =>
                    {
                        tvcliente.Text = x;
                    }, act, tvcliente.Text);
                };
                // The image name comes from the raffle's Ic value plus ".png".
                Utils.ResolveAtualizarImageInImageView(ivimgrifa, "rifa", rif.Ic + ".png", 200);
                ivimgrifa.Click += async (s, e) =>
                {
                    await ShowDetalhes(rif.Ri, act);
                };
                // Preset buttons add to the current count instead of replacing it; for example 250
                // followed by +100 asks for 350, which SetCotas clamps to 300 with a toast.
                fl10.Click += async (s, e) =>
                {
                    SetCotas(QtCotas + 10);
                };
                fl20.Click += async (s, e) =>
                {
                    SetCotas(QtCotas + 20);
                };
                fl50.Click += async (s, e) =>
                {
                    SetCotas(QtCotas + 50);
                };
                fl100.Click += async (s, e) =>
                {
                    SetCotas(QtCotas + 100);
                };
                fl200.Click += async (s, e) =>
                {
                    SetCotas(QtCotas + 200);
                };
                fl300.Click += async (s, e) =>
                {
                    SetCotas(QtCotas + 300);
                };
                flmais.Click += async (s, e) =>
                {
                    SetCotas(QtCotas + 1);
                };
                flmenos.Click += async (s, e) =>
                {
                    SetCotas(QtCotas - 1);
                };


                // clear:
                SetCotas(0);

                gdbilhetes.SetContentView(view);

                gdbilhetes.SetCanceledOnTouchOutside(true);
                gdbilhetes.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(95));
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(ex, "Erro");
            }
        }

        /// <summary>
        /// Single place that changes QtCotas and refreshes every dependent view. Example: VlB 2.50
        /// and qt 20 show "20" shares and "50.00" to pay, with separators taken from the current
        /// culture.
        /// </summary>
        private static void SetCotas(int qt)
        {
            if (qt > 300)
            {
                GToast.Show("Qtd Máximao de cotas: 300", true);
                qt = 300;
            }
            QtCotas = qt;
            tvcotas.Text = QtCotas.ToString("##0");
            tvvalorapagar.Text = (Rifa.VlB * QtCotas).ToString("#,##0.00");
            // Delete and finalize share one visibility and appear only when the count is above
            // zero.
            ivexcluir.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(QtCotas > 0);
            ivfinalizar.Visibility = ivexcluir.Visibility;
            // Only plus and minus are disabled at the limits; the preset buttons stay enabled and
            // rely on the clamp above.
            flmais.Enabled = QtCotas < 300;
            flmenos.Enabled = QtCotas > 0;
        }

        /// <summary>
        /// Fetches the raffle details as a list of strings and shows them in a popup. The progress
        /// dialog on TopActivity is hidden on both the success and the error path.
        /// </summary>
        private static async Task ShowDetalhes(long rid, GActivity act)
        {
            try
            {
                if (Contexto.TopActivity != null)
                    Contexto.TopActivity.ShowProgressDialog("Carregando Detalhes da Rifa");

                var resp = await Contexto.Ctx.RestClient.Get<List<string>>($"api/v1/root/rifa/detalhes/{rid}");
                if (Contexto.TopActivity != null)
                    Contexto.TopActivity.HideProgressDialog();

                Utils.ShowPopup(act, "Detalhes da Rifa", resp);
            }
            catch (Exception ex)
            {
                if (Contexto.TopActivity != null)
                    Contexto.TopActivity.HideProgressDialog();

                GDialog.ShowErrorx(ex, "Erro Buscando Detalhes da Rifa");
            }
        }


        public static void SolicitarConfirmacaox()
        {
            // Total is unit value times shares, e.g. 2.50 × 20 = 50.00; the same product is sent
            // later as VlRecebido.
            decimal vlbruto = Rifa.VlB * QtCotas;


            string data = "Valor Total a Pagar: " + vlbruto.ToString("#,##0.00");
            data = data + Environment.NewLine + "Valor do Bilhete: " + ((decimal)Rifa.VlB).ToString("#,##0.00");

            data = data + Environment.NewLine + "Qtd de Cotas: " + QtCotas.ToString("##0");


            // The confirmation callback always starts the send with apostaigualautorizada false,
            // so the duplicate check runs on the first pass.
            Aposta.SolicitarConfirmacaox(DT.TipoAposta.ENTipo.RF, Act, data, decimal.Zero, decimal.Zero, async (c) =>
            {
                await EnviarRequisicao(c, false);
            });

        }

        /// <summary>
        /// Builds the request from the confirmation settings and the static raffle state, runs the
        /// duplicate check, then hands off to EnviarRequisicaoCore.
        /// </summary>
        public static async Task EnviarRequisicao(ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada)
        {
            try
            {

                var Req = new EmitirRifaReq();
                Req.Origem = DT.Aposta.ENOrigem.PORTALAPOSTAS;
                if (Contexto.Ctx.ModoOperacao == ENModoOperacao.Treinamento)
                {
                    GToast.Show("Aposta Em MODO TREINAMENTO");
                }
                // When the slip goes to the printer, the connection is tested first. A failure
                // throws into the catch below, so nothing is sent.
                if (cfgconf.DestinoSlip == ENDestinoSlip.Impressao)
                {
                    GToast.Show("Testando Impressora...", true);
                    await GPrinter.Criar("").TesteConexaoz();
                    Req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
                }
                else
                    Req.ModeloImpressora = DT.Impressora.ENModelo.Nenhuma;

                Req.Localizacao = Utils.CriarLocalizacao();

                // No client id is used; the client is identified only by the free text in
                // Referencia.
                Req.ClienteId = 0;
                Req.AgenciaId = Contexto.Ctx.AuthResp.ConfigsAgente.Agencia.AgenciaId;
                Req.AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.UsuarioId = Req.AgenteId;
                Req.Observacao = "";
                Req.ModoOperacao = Contexto.Ctx.ModoOperacao;
                Req.TipoApostaId = DT.TipoAposta.ENTipo.RF;
                Req.DestinoSlip = cfgconf.DestinoSlip;
                Req.Referencia = tvcliente.Text;
                // Commission, transfer and prize fields are zero, so gross, net and received
                // amounts all equal VlB × QtCotas.
                Req.VlRecebido = Rifa.VlB * QtCotas;
                Req.FinalizadoraId = DT.Finalizadora.FinalizadoraIdEspecie;
                Req.QtJogo = QtCotas;
                Req.VlApostaBruta = Req.VlRecebido;
                Req.VlComissaoColocacao = decimal.Zero;
                Req.VlRepasse = decimal.Zero;
                Req.VlApostaLiquida = Req.VlApostaBruta;
                Req.VlPremioMaximo = decimal.Zero;
                Req.TxPremioCotado = decimal.Zero;
                Req.VlPremioCotado = decimal.Zero;
                Req.RifaId = Rifa.Ri;
                Req.Selecao = new List<string>();
                Req.Telefone = cfgconf.NumeroTelefone;
                Req.Processamento = cfgconf.GetProcessamento();
                Req.VersaoJogo = "2";

                // Names containing an ellipsis are rejected before hashing, so such a request
                // never reaches the duplicate check or the server.
                if (Req.Referencia.Contains("..."))
                {
                    throw new Exception("Tipo de Aposta Não Permite Gravação de Perfil.\nRetire as reticências do nome do cliente");
                }

                // The stored hash is written only after a successful send, so only the immediately
                // previous raffle counts as a duplicate.
                string hashaposta = Req.GetMD5DuplicidadeHash();
                if (Contexto.Ctx.ConfigApp.Load("hashultimarf", "") == hashaposta) // apenas ultimaposta
                {
                    if (apostaigualautorizada)
                    {
                        // On the second pass the marker is added to Processamento after the hash
                        // was taken, so the hash saved later is the same as the first one.
                        Req.Processamento += "#igualaut#"; // chegando aqui, aposta ja autorizada antes, entao passa aut igual                            
                    }
                    else
                    {
                        // solicita que o usuario inclua um pequeno nr aleatorio
                        Aposta.Ocupado = false;

                        // Ocupado is cleared while the prompt is open. Accepting sets it again and
                        // re-enters with authorization; declining does nothing. The return skips
                        // sending in both cases.
                        Aposta.SolicitarConfirmacaoApostaIgual(Act, async (c) =>
                         {
                             Aposta.Ocupado = true;
                             await EnviarRequisicao(cfgconf, true);
                         }
                         , async (c) =>
                         {

                         });
                        return;
                    }
                }

                if (Contexto.Ctx.ModoOperacao == ENModoOperacao.Treinamento)
                {
                    GToast.Show("Aposta Em MODO TREINAMENTO");
                }

                Contexto.Ctx.SaveTpUltDoc(""); // somente quando se consegue receber corretamente a resposta da ultima aposta nova
                // Nsu2 is fixed here once. Retries from EnviarRequisicaoCore reuse the same Req
                // and so send the same Nsu2.
                Req.Nsu2 = Contexto.Ctx.GetNsuNow();
                // Error logs are reset for each new request, so they describe only this request
                // and its retries.
                logsenvio.Clear();
                await EnviarRequisicaoCore(Req, hashaposta);

                // Reached also when the core method only opened its retry dialog; any retry then
                // runs outside this try.
                Aposta.Ocupado = false;
            }
            catch (Exception ex)
            {
                Aposta.Ocupado = false;
                GDialog.ShowErrorx(Act, ex, "Falha Enviando a Aposta");
                Act.HideProgressDialog();
            }

        }
        /// <summary>
        /// Failure messages from send attempts, sent to the server only once a response arrives or
        /// the user gives up.
        /// </summary>
        private static List<string> logsenvio = new List<string>();

        /// <summary>
        /// Sends the entries newest first. The ApostaId is 0 when there is no server response.
        /// </summary>
        private static void EnviarLogsEnvio(EmitirRifaReq Req, EmitirRifaResp resp)
        {
            for (int i = logsenvio.Count - 1; i >= 0; i--)
            {
                if (resp == null)
                    Aposta.EnviarLog(0, logsenvio[i], Req.Nsu2);
                else
                    Aposta.EnviarLog(resp.ApostaId, logsenvio[i], Req.Nsu2);
            }
        }

        /// <summary>
        /// Posts the request and, on success, saves the response, type and hash, resets the screen
        /// and routes the slip. On failure it offers to repeat with the same Req and hash or to
        /// give up.
        /// </summary>
        private static async Task EnviarRequisicaoCore(EmitirRifaReq Req, string hashaposta)
        {
            string ondel = "1";
            bool enviada = false;
            try
            {

                Act.ShowProgressDialog("Enviando a Rifa");

                var Resp = await Contexto.Ctx.RestClient.Post<EmitirRifaReq, EmitirRifaResp>($"api/v1/root/aposta/emitir/rifa", Req, compress: RestClient.ENCompress.Default);

                // A non-empty SelecaoAjustada stops the flow after showing the server message. The
                // hash is not saved and the dialog and count stay as they are.
                if (Resp.SelecaoAjustada != null && Resp.SelecaoAjustada.Count > 0)
                {
                    Act.HideProgressDialog();

                    GDialog.ShowOptions(Resp.MensagemServidor, "ALERTA", "OK", () =>
                    {
                    });
                    return;
                }

                // From here the server has accepted the request. Later exceptions, such as saving
                // or slip routing, are reported as already registered rather than offered for
                // resend.
                enviada = true;
                if (logsenvio.Count > 0)
                {
                    logsenvio.Add("Resposta do servidor agora chegou no tablet ok");
                    EnviarLogsEnvio(Req, Resp);
                }

                // The response is saved first, then the document type, then the duplicate hash.
                Contexto.Ctx.ConfigApp.Save("ultimarfresp", Resp.SerializeToString());
                Contexto.Ctx.SaveTpUltDoc("rf");
                Contexto.Ctx.ConfigApp.Save("hashultimarf", hashaposta);

                string locFormatada = "Localizador:" + Utils.GetMascaraLocalizador(Resp.Localizador);


                GToast.Show("Aposta: " + locFormatada + Environment.NewLine + "Sld Disp:" + Resp.SaldoLimite.ToString("n2"), true);


                // The dialog is dismissed before SetCotas(0), which still updates the now hidden
                // views.
                if (lastgdbilhetes != null)
                {
                    lastgdbilhetes.Dismiss();
                }
                SetCotas(0);
                await DirecionarSlip(Act, Resp, false, "");
                Aposta.TratarRetornoProcessamento(Resp);

            }
            catch (Exception ex)
            {
                if (enviada)
                {
                    Act.HideProgressDialog();
                    GToast.Show(ex, "Aposta registrada no servidor", true);
                    return;
                }

                // The message and stack trace are kept so they reach the server once a later
                // attempt succeeds or the user gives up.
                logsenvio.Add("Houve um erro enviando a aposta para os nosso servidores." + ex.Message + " " + (ex.StackTrace).ToString());
                Act.HideProgressDialog();

                // Repeat re-enters this method recursively with the same request. Give up flushes
                // the logs with no response and clears the count.
                GDialog.ShowOptions(Contexto.TopActivity,
                        "Houve um erro enviando a aposta para os nosso servidores." + Environment.NewLine + Environment.NewLine + ex.Message,
                        "Atenção!!!",
                        "Repetir", async () =>
                        {
                            await EnviarRequisicaoCore(Req, hashaposta);
                        },
                        "Desistir\nExcluir Jogo", () =>
                        {
                            if (logsenvio.Count > 0)
                            {
                                logsenvio.Add("Usuario desistiu de enviar aposta ao servidor[cancnsu:ok]");
                                EnviarLogsEnvio(Req, null);
                            }
                            SetCotas(0);
                        });
            }

        }

        /// <summary>
        /// Picks the output from rs.DestinoSlip; any other destination value produces no slip
        /// output.
        /// </summary>
        public static async Task DirecionarSlip(GActivity act, EmitirRifaResp rs, bool reimprimindo, string motivo)
        {

            if (rs.DestinoSlip == ENDestinoSlip.Impressao)
            {
                await Imprimir(act, rs.ApostaId, rs.Slip, reimprimindo, "");
            }
            else if (rs.DestinoSlip == ENDestinoSlip.CompartilhamentoImagem)
            {
                await CompartilharImagem(act, rs, reimprimindo, "");
            }
            else if (rs.DestinoSlip == ENDestinoSlip.CompartilhamentoLink)
            {
                await Aposta.CompartilharLinkx(act, new List<long>() { rs.ApostaId }, "Rifa\n" + rs.UrlConsulta + "\n\n", reimprimindo, "");
            }

        }

        /// <summary>
        /// Downloads the raffle's PNG from a single-entry map keyed by ApostaId and shares it. The
        /// log label becomes, for example, "Recompartilhamento [mot:x]" when reimprimindo is true
        /// and motivo is "x".
        /// </summary>
        private static async Task CompartilharImagem(GActivity act, EmitirRifaResp rs, bool reimprimindo, string motivo)
        {
            string tipo = (reimprimindo ? "Recompartilhamento" : "Compartilhamento") + (motivo == "" ? "" : $" [mot:{motivo}]");

            try
            {
                GToast.Show("Baixando imagens...", true);
                Aposta.EnviarLog(rs, tipo + " [selecionou compartilhar imagem]");

                Dictionary<string, string> urls = new Dictionary<string, string>();
                urls.Add(rs.ApostaId.ToString(), $"api/v1/resources/apostas/{rs.ApostaId}/png");

                await Utils.ShareImagesx(act, urls, "Apostas");

                Aposta.EnviarLog(rs, tipo + " [fin:ok]");
                act.HideProgressDialog();
            }
            catch (Exception ex)
            {
                Aposta.EnviarLog(rs, tipo + " [err:erro compartilhando]");
                act.HideProgressDialog();

                Utils.Nada(ex);

                GDialog.ShowOptions(act, "Erro Compartilhando Aposta", "Sorte Certa", "Repetir", async () =>
                {
                    act.ShowProgressDialog("Compartilhando a Aposta");
                    // Repeats are marked as re-shares, so every attempt after the first is logged
                    // as Recompartilhamento.
                    await CompartilharImagem(act, rs, true, motivo);
                },
                  "Desistir", () =>
                  {
                      Aposta.EnviarLog(rs, tipo + " [fin:desistiu]");
                  });
            }
        }

        /// <summary>
        /// Empties the given numbers adapter.
        /// </summary>
        private static void ResetAposta(EmitirRifaNumerosAdpOutras seladp)
        {
            seladp.Clear();
        }

        /// <summary>
        /// Prints the slip script and logs the outcome against the bet id. On error it offers to
        /// repeat, marking the repeat as a reprint, or to give up, which is also logged.
        /// </summary>
        private static async Task Imprimir(GActivity act, long id, Slip s, bool reimprimindo, string motivo)
        {
            string tipo = (reimprimindo ? "Reimpressão" : "Impressão") + (motivo == "" ? "" : $" [mot:{motivo}]");

            try
            {
                GToast.Show("Imprimindo...", true);
                await GPrinter.Criar("").Imprimir(s.Script, false, reimprimindo, -1, -1);
                Aposta.EnviarLog(id, tipo + " [fin:ok]");
                act.HideProgressDialog();
            }
            catch (Exception ex)
            {
                Aposta.EnviarLog(id, tipo + " [err:erro imp]");
                act.HideProgressDialog();

                Utils.Nada(ex);

                GDialog.ShowOptions(act, "Erro Imprimindo", "Sorte Certa", "Repetir", async () =>
                {
                    act.ShowProgressDialog("Imprimindo a Rifa");
                    await Imprimir(act, id, s, true, motivo);
                },
                 "Desistir", () =>
                 {
                     Aposta.EnviarLog(id, tipo + " [fin:desistiu]");
                 });
            }
        }
    }

    /// <summary>
    /// Subclass that adds no members; it is the type Show takes for the raffle whose Ic, Ri and VlB
    /// are read throughout.
    /// </summary>
    public class RifaWorkForceAux : RifaWorkForce
    {

    }
}
