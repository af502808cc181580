/*
 * Builds a bingo bet from per-round card counts, totals its values, posts it to the server and
 * then routes the returned slip to printing, image sharing or link sharing. Cards collect in
 * Rodadas, one entry per extraction id, and every add or remove ends in Calcular, which recomputes
 * the totals and refreshes the attached screen. Sending runs SolicitarConfirmacaox, then
 * EnviarRequisicao (builds, validates and checks the request against the last sent hash), then
 * EnviarRequisicaoCore (posts, stores the hash and response, resets the screen, dispatches the
 * slip). The static Aposta.Ocupado flag is set false on the send flow's success, error and
 * duplicate paths, and logsenvio collects retry messages that are sent once an outcome is known.
 */
using Android.App;
using Android.Widget;
using Newtonsoft.Json.Linq;
using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.Aposta;
using static BelroVan.Pcl.Dto.TipoAposta;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// Classe auxiliar referente a aposta da extração Bingo
    /// </summary>
    public class EmitirBingo
    {
        /// <summary>
        /// Informa a tela que esta usando esta classe
        /// </summary>
        private EmitirBingoAct BingoAct;

        /// <summary>
        /// Informa onde a aposta foi originada
        /// </summary>
        public ENOrigem Origem;

        /// <summary>
        /// Holds at most one entry per extraction EI, because AddCartela adds to an existing entry
        /// instead of creating a second one.
        /// </summary>
        public List<Rodada> Rodadas = new List<Rodada>();

        // Representa a quatidade de cartelas da aposta
        public int QtJogo;
        /// <summary>
        /// Representa o valor da aposta sem descontar o repasse e a comissao de colocação
        /// </summary>
        public decimal VlApostaBruta;
        /// <summary>
        /// Representa o valor da comissao de colocação
        /// </summary>
        public decimal VlComissaoColocacao;
        /// <summary>
        /// Representa o valor a ser repassado aos outros agentes
        /// </summary>
        public decimal VlRepasse;
        /// <summary>
        /// Representa o valor da aposta liquida, apos descontar o valor de repasse e a comissao de colocação
        /// </summary>
        public decimal VlApostaLiquida;
        /// <summary>
        /// Representa a taxa do premio de acordo com o VlApostaliquida.
        /// </summary>
        public decimal TxPremioCotadoz;
        /// <summary>
        /// Representa o valor do premio de acordo com o VlApostaLiquida e a taxa da propriedade TxPremioCotado
        /// </summary>
        public decimal VlPremioCotadoz;
        /// <summary>
        /// Representa o valor maximo a ser pago caso o cliente acerte todos os jogos em todas os jogos seja em modo gestor ou agente
        /// </summary>
        public decimal VlPremioMaximoz;
        /// <summary>
        /// Representa o valor a ser recebido do cliente.Este valor sempre é igual ou menor que o VlApostaBruta pois o agente pode dar desconto no valor da aposta para o cliente.
        /// </summary>
        public decimal VlAPagar;

        /// <summary>
        /// Delegate usado para controle de alteração do cálculo da aposta origem:negocioW->Index
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="v"></param>
        public delegate void CalculoChangedEventHandler(object sender, EventArgs v);

        /// <summary>
        /// Evento quando os calculo da aposta tem alguma alteração
        /// </summary>
        public event CalculoChangedEventHandler CalculoChanged;

        /// <summary>
        /// Clears the client reference text and runs Calcular so the totals and buttons start from
        /// an empty list; act is dereferenced here, so it cannot be null, even though the other
        /// methods check BingoAct for null.
        /// </summary>
        public EmitirBingo(EmitirBingoAct act)
        {
            BingoAct = act;
            BingoAct.tvcliente.Text = "";

            Calcular();
        }

        public void AddCartela(ExtracaoWorkForceAux e, int qt)
        {
           // Looks the round up by extraction EI; only the first add for an extraction parses its
           // bingo data.
           var r=  Rodadas.FirstOrDefault(x => x.Extracao.EI == e.EI);
            if (r == null)
            {
                // e.Bg must be JSON with a "rodada" object that holds numValorPremiacaoInicial,
                // numValorCartela, salaId and rodadaId; if one is missing, the conversion throws
                // and nothing is added.
                var aux = JObject.Parse(e.Bg);

                r = new Rodada()
                {
                    Extracao = Utils.Clone<ExtracaoWorkForceAux>(e),
                    QtCartelas = 0,
                    VlPremioMaximoUnitario = aux["rodada"]["numValorPremiacaoInicial"].ToObject<decimal>(),
                    VlCartela = aux["rodada"]["numValorCartela"].ToObject<decimal>(),
                    SalaId = aux["rodada"]["salaId"].ToObject<long>(),
                    RodadaId = aux["rodada"]["rodadaId"].ToObject<long>()
                };
                Rodadas.Add(r);
            }

            // Quantities add up: adding 2 and then 3 cards to the same extraction leaves
            // QtCartelas at 5.
            r.QtCartelas += qt;

            if (BingoAct != null)
            {
                // The list adapter is refreshed before Calcular, so the rows show the new count
                // even when Calcular takes its no-agent early return.
                BingoAct.ExtracoesAdp.NotifyDataSetChanged();
            }
            Calcular();
        }

        public bool ContemRodada(ExtracaoWorkForceAux e)
        {
            // True when a round with the same extraction EI is already in the bet.
            return Rodadas.FindIndex(x =>x.Extracao.EI == e.EI) >= 0;
        }

        public Rodada GetRodada(ExtracaoWorkForceAux e)
        {
            return Rodadas.FirstOrDefault(x => x.Extracao.EI == e.EI);
        }

        public void RemoveCartela(ExtracaoWorkForceAux e)
        {
            // Drops the whole round for this extraction, whatever its card count, then refreshes
            // the list and totals.
            Rodadas.RemoveAll(x=> x.Extracao.EI == e.EI);            

            if (BingoAct != null)
            {
                BingoAct.ExtracoesAdp.NotifyDataSetChanged();
            }
            Calcular();
        }

        public void RemoveCartelasInvalidas()
        {
            // Drops rounds whose DL is already past; a round whose DL equals the current instant
            // survives here but still fails Validar, which uses <=.
            Rodadas.RemoveAll(x =>x.Extracao.DL < DateTime.Now);
            Calcular();
        }

        public void Calcular()
        {
            // Appended to the error toast as a location tag; it stays "a".
            string onde = "a";
            try
            {
                foreach (var r in Rodadas)
                {
                    // Per-round value is card price times count, for example 0.50 × 4 = 2.00; this
                    // runs even when no agent is logged in.
                    r.VlAposta = r.VlCartela * r.QtCartelas;
                }

                // Without an agent the totals keep their previous values, no CalculoChanged is
                // raised and the finalize button is left as AtualizarUi set it.
                if (!Contexto.Ctx.HasAgente)
                {
                    AtualizarUi();
                    return;
                }
                PadraoAgenteWorkForce Padrao = Contexto.Ctx.PadraoAgenteLogado;

                // Totals with two rounds of 4 cards at 0.50 and 2 cards at 1.00 give QtJogo 6,
                // VlApostaBruta 4.00, VlApostaLiquida 4.00 and VlAPagar 4.00, because commission
                // is zero and VlRepasse is not subtracted here.
                QtJogo = Rodadas.Sum(e => e.QtCartelas);
                VlApostaBruta =Rodadas.Sum(e => e.VlAposta);
                VlComissaoColocacao =0;
                VlApostaLiquida = VlApostaBruta;
                // The quoted prize is the sum of each round's initial prize, whatever the card
                // count; with prizes 100 and 200 it is 300, and against 4.00 liquid the rate is
                // 75.00.
                VlPremioCotadoz = Rodadas.Sum(e => e.VlPremioMaximoUnitario);
                // An empty bet has zero liquid value, so the rate is set to 0 instead of dividing
                // by zero.
                TxPremioCotadoz = VlApostaLiquida == 0 ? 0 : Math.Round(VlPremioCotadoz / VlApostaLiquida, 2);
                VlPremioMaximoz = VlPremioCotadoz;
                VlAPagar = VlApostaBruta;

                AtualizarUi();

                // Listeners are notified after the screen has the new values.
                if (CalculoChanged != null) 
                {
                    CalculoChanged(this, new EventArgs());
                }

                if (BingoAct != null)
                {
                    // This assignment replaces the one made in AtualizarUi, so on this path the
                    // finalize button's visibility does not depend on Aposta.Ocupado.
                    BingoAct.ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Rodadas.Count>0 && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRBINGO_WF"));
                    BingoAct.tvcartela.Text = QtJogo.ToString();
                }
            }
            catch (Exception ex)
            {
                // Errors are only shown as a short toast and not rethrown, so callers continue
                // after a failed recalculation.
                GToast.Show(ex.Message + " " + onde, true, ToastLength.Short);
            }
        }
        /// <summary>
        /// Writes the amount to pay and the delete and finalize visibility to the screen; it does
        /// nothing when no screen is attached.
        /// </summary>
        private void AtualizarUi()
        {
            if (BingoAct != null)
            {
                // The "#,##0.00" format uses the current culture's separators and always shows two
                // decimals.
                BingoAct.tvvalorapagar.Text = "R$ " + VlAPagar.ToString("#,##0.00");
                // Delete is shown only when there are cards and no send is in progress.
                BingoAct.ivexcluir.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(QtJogo > 0 && !Aposta.Ocupado);
                BingoAct.ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(!Aposta.Ocupado &&  Rodadas.Count > 0 && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRBINGO_WF"));
            }
        }

        /// <summary>
        /// Rejects the bet if any round's DL is at or before now, reporting the first such round
        /// with its day and time.
        /// </summary>
        public void Validar(EmitirBingoReq r)
        {
            foreach(var ra in Rodadas)
            {
                if(ra.Extracao.DL <= DateTime.Now)
                {
                    throw new Exception("Corrida " + ra.Extracao.DL.ToString("dd/MM HH:mm") + " não disponível");
                }
            }            
        }

        /// <summary>
        /// Text shown in the confirmation dialog: card count, maximum prize and amount to pay, then
        /// one line per round in list order, not in the date order used by the request.
        /// </summary>
        public string GetResumo()
        {
            string Resumo = "";
            Resumo += Environment.NewLine + "Qtd Cartelas: " + Rodadas.Sum(e => e.QtCartelas).ToString();            
            Resumo += Environment.NewLine + "Prêmio Máximo: " + VlPremioMaximoz.ToString("#,##0.00");            
            Resumo += Environment.NewLine + "VALOR A PAGAR: " + VlAPagar.ToString("#,##0.00") + Environment.NewLine;

            foreach(var r in Rodadas)
            {
                Resumo += "Rodada: " + r.Extracao.D.ToString("dd/MM") + " " + r.Extracao.DL.ToString("HH:mm") +" Cartelas: "+ r.QtCartelas.ToString() + Environment.NewLine;
            }

            return Resumo;
        }

        public void SolicitarConfirmacaox(GActivity act)
        {
            // Confirmation shows the gross value and zero as the second amount; the callback
            // starts a send that is not yet authorised as a duplicate.
            Aposta.SolicitarConfirmacaox(ENTipo.BI, act, GetResumo(), VlApostaBruta, 0, async (ConfigConfirmacaoAposta c) => { await this.EnviarRequisicao(act, c, false); }, "Enviando a Aposta");
        }

        /// <summary>
        /// Messages about failed and retried sends; cleared before each new send and sent to the
        /// server once a response arrives or the user gives up.
        /// </summary>
        private List<string> logsenvio = new List<string>();
        public async Task EnviarRequisicao(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada)
        {
            try
            {
                // A positive service cost becomes VlRepasse, and a previous nonzero repasse is
                // overwritten even by zero; Calcular ignores VlRepasse, so only the request field
                // changes.
                if(cfgconf.GetCustoServicos() > 0 || VlRepasse != 0)
                {
                    this.VlRepasse = cfgconf.GetCustoServicos();
                    this.Calcular();
                }

                var Req = new EmitirBingoReq();

                Req.Origem = this.Origem;//Correto usar this.Origem

                if(cfgconf.DestinoSlip == ENDestinoSlip.Impressao)
                {
                    GToast.Show("Testando Impressora...", true, ToastLength.Short);
                    // The printer is tested before anything is posted; if the test throws, the
                    // catch below shows the error and no bet is sent.
                    await GPrinter.Criar("").TesteConexaoz();
                    Req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
                }
                else
                {
                    Req.ModeloImpressora = BelroVan.Pcl.Dto.Impressora.ENModelo.Nenhuma;
                }
                Req.Localizacao = Utils.CriarLocalizacao();
                Req.ClienteId = 0;
                Req.AgenciaId = Contexto.Ctx.AuthResp.ConfigsAgente.Agencia.AgenciaId;
                Req.AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.Observacao = "";
                Req.ModoOperacao = Contexto.Ctx.ModoOperacao;
                Req.TipoApostaId = ENTipo.BI;
                Req.DestinoSlip = cfgconf.DestinoSlip;
                if(BingoAct !=null)
                {
                    Req.Referencia = BingoAct.tvcliente.Text;
                }
                // Received amount equals the gross value, so no discount is applied here.
                Req.VlRecebido = this.VlApostaBruta;
                Req.FinalizadoraId = Finalizadora.FinalizadoraIdEspecie;
                Req.QtJogo = QtJogo;
                Req.VlApostaBruta = VlApostaBruta;
                Req.VlComissaoColocacao = VlComissaoColocacao;
                Req.VlRepasse = VlRepasse;
                Req.VlApostaLiquida = VlApostaLiquida;
                Req.TxPremioCotado = TxPremioCotadoz;
                Req.VlPremioCotado = VlPremioCotadoz;
                Req.VlPremioMaximo = VlPremioMaximoz;
                Req.Rodadas = new List<EmitirBingoReqRodada>();


                // Rounds go to the server sorted by extraction date D, with each round's value
                // recomputed as price times count.
                foreach(var r in Rodadas.OrderBy(e => e.Extracao.D))
                {
                    Req.Rodadas.Add(new EmitirBingoReqRodada()
                    {
                        RodadaId = r.RodadaId,
                        SalaId = r.SalaId,
                        VlAposta = r.VlCartela * r.QtCartelas,
                        ExtracaoId = r.Extracao.EI,
                        QtCartelas = r.QtCartelas,
                        VlCartela = r.VlCartela,
                        VlPremioMaximo = r.VlPremioMaximoUnitario
                    });
                }

                Req.Telefone = cfgconf.NumeroTelefone;
                Req.Processamento = cfgconf.GetProcessamento();
                Req.VersaoJogo = "1";

                // Validation runs on the finished request; a past round throws into the catch
                // below, which clears the busy flag.
                Validar(Req);

                // Hash of the request, compared with the hash stored after the last successful
                // bingo send.
                var hashaposta = Req.GetMD5DuplicidadeHash();

                if (Contexto.Ctx.ConfigApp.Load("hashultimabi", "", true) == hashaposta)
                {
                    if (!apostaigualautorizada)
                    {
                        // Matching hash and not yet authorised: free the busy flag and ask the
                        // user; confirming re-enters with authorisation true, declining does
                        // nothing.
                        Aposta.Ocupado = false;

                        act.HideProgressDialog();

                        Aposta.SolicitarConfirmacaoApostaIgual(act, async (int c) => { await this.EnviarRequisicao(act, cfgconf, true); }, async (int c) => { });

                        return;
                    }
                    else
                    {
                        // The marker is added after the hash was computed, so it does not change
                        // the hash saved after success.
                        Req.Processamento += "#igualaut#";
                    }
                }

                // Last document type is cleared before sending and set to "bi" only after the
                // server answers.
                Contexto.Ctx.SaveTpUltDoc("");

                // NSU is taken once; every retry reuses this same request object, so retries keep
                // the same Nsu2 and hash.
                Req.Nsu2 = Contexto.Ctx.GetNsuNow();
                logsenvio.Clear();
                await EnviarRequisicaoCore(act, cfgconf, apostaigualautorizada, hashaposta, Req, false);
            }
            catch (Exception ex)
            {
                act.HideProgressDialog();
                Aposta.Ocupado = false;
                GDialog.ShowErrorx(act, ex, "Falha Enviando a Aposta");
            }
        }

        private void EnviarLogsEnvio(EmitirBingoReq Req, EmitirBingoResp resp)
        {
            // Sends the collected messages newest first, using the response when there is one and
            // the zero overload when the user gave up.
            for (int i = logsenvio.Count - 1; i >= 0; i--)
            {
                if (resp == null)
                {
                    Aposta.EnviarLog(0, logsenvio[i], Req.Nsu2);
                }
                else
                {
                    Aposta.EnviarLog(resp, logsenvio[i], Req.Nsu2);
                }
            }
        }

        private async Task EnviarRequisicaoCore(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada, string hashaposta, EmitirBingoReq Req, bool retry)
        {
            // Separates failures before the server answered from failures after, which must not
            // offer a resend.
            bool enviada = false;
            try
            {
                // The previous failure path hid the progress dialog, so a retry shows it again.
                if (retry)
                {
                    act.ShowProgressDialog("Enviando a Aposta", true);
                }               

                // The list is empty on the first attempt, so this message marks only real retries.
                if (logsenvio.Count > 0)
                {
                    logsenvio.Add("Nova tentativa de envio da aposta para o servidor");
                }

                var Resp = await Contexto.Ctx.RestClient.Post<EmitirBingoReq, EmitirBingoResp>("api/v1/root/aposta/emitir/Bingo", Req);
                enviada = true;

                Aposta.Ocupado = false;

                // Logs are flushed only when at least one failure was recorded.
                if (logsenvio.Count > 0)
                {
                    logsenvio.Add("Resposta do servidor agora chegou no tablet ok");
                    EnviarLogsEnvio(Req, Resp);
                }

                // For an authorised duplicate, both this response and the stored previous one are
                // logged; errors while logging are only toasted.
                if (apostaigualautorizada)
                {
                    try
                    {
                        Aposta.EnviarLog(Resp, "Aposta igual a anterior confirmada p/agente [igualant:sim]");

                        var ultimabiresp = Contexto.Ctx.ConfigApp.Load("ultimabiresp", null, true);
                        EmitirBingoResp anterior = Utils.DeserializeFromString<EmitirBingoResp>(ultimabiresp);

                        Aposta.EnviarLog(anterior, "Aposta igual a posterior confirmada p/agente [igualpost:sim]");
                    }
                    catch (Exception ex)
                    {
                        GToast.Show(ex, "Logando Igual Autorizada", true, true);
                    }

                }
                // These three saves feed the duplicate check of the next send and record the last
                // bingo response.
                Contexto.Ctx.ConfigApp.Save("ultimabiresp", Utils.SerializeToString(Resp, Newtonsoft.Json.Formatting.None), true);
                Contexto.Ctx.SaveTpUltDoc("bi");
                Contexto.Ctx.ConfigApp.Save("hashultimabi", hashaposta, true);

                var locs = "Localizadores:" + Environment.NewLine;
                foreach (var det in Resp.Detalhes)
                {
                    locs += Utils.GetMascaraLocalizador(det.Localizador) + Environment.NewLine;
                }
                GToast.Show("Aposta: " + locs + Environment.NewLine + "Sld Disp:" + Resp.SaldoLimite.ToString("n2"), true, ToastLength.Short);

                // The screen is reset before the slip is handled, so a slip failure does not leave
                // the bet on screen.
                ResetAposta(Req);

                await EmitirBingo.DirecionarSlip(act, Resp, false, "");

                act.HideProgressDialog();

                // Detalhes is indexed at 0 here and in DirecionarSlip, so an empty list throws and
                // lands in the catch as an already-sent bet.
                Aposta.TratarRetornoProcessamento(Resp.Detalhes[0]);
            }
            catch (Exception e)
            {
                // Once the post succeeded, any later error is only reported as a registered bet,
                // with no resend offered.
                if (enviada)
                {
                    act.HideProgressDialog();
                    Aposta.Ocupado = false;
                    GToast.Show(e, "Aposta registrada no servidor", true);
                    return;
                }

                // The error and stack trace are recorded so they reach the server with the next
                // response or the give-up log.
                logsenvio.Add("Houve um erro enviando a aposta para os nosso servidores." + e.Message + " " + e.StackTrace);

                act.HideProgressDialog();
                Aposta.Ocupado = false;

                // Repeat re-enters with the same request and retry true; give up flushes the logs
                // with no response and resets the screen.
                GDialog.ShowOptions(act, "Houve um erro enviando a aposta para os nosso servidores. " + Environment.NewLine + Environment.NewLine + e.Message, "Atenção!!!",
                    "Repetir", async () =>
                    {
                        await this.EnviarRequisicaoCore(act, cfgconf, apostaigualautorizada, hashaposta, Req, true);
                    },
                    "Desistir\nExcluir Jogo", () =>
                    {
                        if (logsenvio.Count > 0)
                        {
                            logsenvio.Add("Usuario desistiu de enviar aposta ao servidor[cancnsu:ok]");
                            EnviarLogsEnvio(Req, null);
                        }
                        ResetAposta(Req);
                    }, "");
            }
        }

        /// <summary>
        /// Asks the screen to start a new bet; with no screen attached it does nothing.
        /// </summary>
        private void ResetAposta(EmitirBingoReq Req)
        {
            if (this.BingoAct != null)
            {
                BingoAct.EmitirAposta();
            }
        }

        /// <summary>
        /// The destination is read from the first detail only; a value other than the three handled
        /// leaves the slip unsent, and an empty reason is passed on.
        /// </summary>
        public static async Task DirecionarSlip(GActivity act, EmitirBingoResp rs, bool reimprimindo, string motivo)
        {
            if(rs.Detalhes[0].DestinoSlip == ENDestinoSlip.Impressao)
            {
                await Imprimir(act, rs, reimprimindo, "");
            }
            else if (rs.Detalhes[0].DestinoSlip == ENDestinoSlip.CompartilhamentoImagem)
            {
                await CompartilharImagem(act, rs, reimprimindo, "");
            }
            else if (rs.Detalhes[0].DestinoSlip == ENDestinoSlip.CompartilhamentoLink)
            {
                // The shared text holds one block per detail with extraction date, locator and
                // query URL, after a "Bingo" header.
                await Aposta.CompartilharLinkx(act, rs.Detalhes.Select(e => e.ApostaId).ToList(), "Bingo\n" + string.Join("", rs.Detalhes.Select(e => string.Format("Extração em {0}\nLocalizador:{1}\n {2}\n\n", e.ExtracaoData.ToString("dd/MM HH:mm"), e.Localizador, e.UrlConsulta)).ToList()), reimprimindo, "");
            }
        }

        private static async Task CompartilharImagem(GActivity act, EmitirBingoResp rs, bool reimprimindo, string motivo)
        {
            // Label for the logs, for example reimprimindo true and motivo "x" give
            // "Recompartilhamento [mot:x]".
            string Tipo = (reimprimindo ? "Recompartilhamento" : "Compartilhamento") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {
                GToast.Show("Baixando imagens...", true, ToastLength.Short);

                Aposta.EnviarLog(rs, Tipo + " [selecionou compartilhar imagem]");

                var imagens = new Dictionary<string, string>();

                foreach (var det in rs.Detalhes)
                {
                    // Keyed by bet id; a repeated ApostaId makes Add throw, which lands in the
                    // catch below.
                    imagens.Add(det.ApostaId.ToString(), "api/v1/resources/apostas/" + det.ApostaId + "/png");
                }

                await Utils.ShareImagesx(act, imagens, "Apostas");

                Aposta.EnviarLog(rs, Tipo + " [fin:ok]");

                act.HideProgressDialog();
            }
            catch (Exception ex)
            {
                Aposta.EnviarLog(rs, Tipo + " [err:erro compartilhando]");

                act.HideProgressDialog();
                Utils.Nada(ex);
                // Repeat shows progress and shares again as a reshare; give up only logs the
                // outcome.
                GDialog.ShowOptions(act, "Erro Compartilhando Aposta", "PLAY bet", "Repetir", async () => { act.ShowProgressDialog("Compartilhando a Aposta", true);  await EmitirBingo.CompartilharImagem(act, rs, true, motivo); }, "Desistir", () => { Aposta.EnviarLog(rs, Tipo + " [fin:desistiu]"); }, "");
            }

        }

        private static async Task Imprimir(GActivity act, EmitirBingoResp rs, bool reimprimindo, string motivo)
        {
            // Same labelling as sharing, with "Reimpressão" or "Impressão" as the prefix.
            string Tipo = (reimprimindo ? "Reimpressão" : "Impressão") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {
                GToast.Show("Imprimindo...", true, ToastLength.Short);

                foreach(var det in rs.Detalhes)
                {
                    // Flags compare extraction ids with the first and last details: for three
                    // details A, B, C, A gets (-1, 0), B gets (1, 0), C gets (1, -1); a single
                    // detail gets (-1, -1).
                    int FirstSlip = det.ExtracaoId == rs.Detalhes.First().ExtracaoId ? -1 : 1;
                    int LastSlip = det.ExtracaoId == rs.Detalhes.Last().ExtracaoId ? -1 : 0;

                    await GPrinter.Criar("").Imprimir(det.Slip.Script, false, reimprimindo, FirstSlip, LastSlip);
                }                

                Aposta.EnviarLog(rs, Tipo + " [fin:ok]");

                act.HideProgressDialog();
            }
            catch (Exception ex)
            {
                Aposta.EnviarLog(rs, Tipo + " [err:erro imp]");

                act.HideProgressDialog();
                Utils.Nada(ex);
                // Repeat shows progress and prints again as a reprint; give up only logs the
                // outcome.
                GDialog.ShowOptions(act, "Erro Imprimindo Aposta", "PLAY bet", "Repetir", async () => { act.ShowProgressDialog("Imprimindo a Aposta", true); await EmitirBingo.Imprimir(act, rs, true, motivo); }, "Desistir", () => { Aposta.EnviarLog(rs, Tipo + " [fin:desistiu]"); }, "");
            }
        }
    }



    /// Classe referente a rodada(data/hora) do bingo
    public class Rodada
    {
        /// <summary>
        /// Extração referente a rodada (data/hora)
        /// </summary>
        public ExtracaoWorkForceAux Extracao { get; set; }

        /// <summary>
        /// Identificador da sala referente a rodada
        /// </summary>
        public long SalaId { get; set; }

        /// <summary>
        /// Identificador da rodada
        /// </summary>
        public long RodadaId { get; set; }

        /// <summary>
        /// Quantidade de cartelas
        /// </summary>
        public int QtCartelas { get; set; }

        /// <summary>
        /// Valor do premio maximo unitario    
        /// </summary>
        public decimal VlPremioMaximoUnitario { get; set; }

        /// <summary>
        /// Valor da cartela
        /// </summary>
        public decimal VlCartela { get; set; }

        /// <summary>
        /// Valor da aposta
        /// </summary>
        public decimal VlAposta { get; set; }
    }
}
