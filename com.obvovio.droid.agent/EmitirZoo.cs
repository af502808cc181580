/*
 * Holds a zoo ticket being built on the EmitirZooAct screen (its plays, the chosen draws and the
 * totals) and sends it to the server. Every change to the plays goes through Atualizar, which
 * refreshes both adapters and then runs Calcular to recompute the totals and set the delete and
 * finish buttons. Sending starts at SolicitarConfirmacaox, whose callback runs EnviarRequisicao.
 * That method may test the printer, builds an EmitirZooReq and checks the reference and the
 * duplicate hash. EnviarRequisicaoCore then posts the request, saves the response and the hash,
 * calls Act.CriarAposta and passes the response to DirecionarSlip. The shared Aposta.Ocupado flag
 * is cleared on the paths that end a send.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.Aposta;
using static BelroVan.Pcl.Dto.Impressora;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// The zoo ticket of EmitirZooAct: its plays (Detalhes, each with its own value), the draws
    /// chosen for all of them, and the voucher being filled (ValeAtivoIdx, the Id of the play the
    /// next ones copy their numbers from, 0 for none).
    /// </summary>
    public class EmitirZoo
    {
        /// <summary>
        /// Set from EmitirZooAct.Current in the constructor; every screen update and text field
        /// read goes through it.
        /// </summary>
        EmitirZooAct Act;
        /// <summary>
        /// Reference of a recovered bet; EnviarRequisicao skips the existence check while the
        /// reference field still equals it.
        /// </summary>
        string referenciarecuperada = "";
        /// <summary>
        /// Messages about failed send attempts. They are written only after a failure and sent by
        /// EnviarLogsEnvio once the server answers or the user gives up.
        /// </summary>
        List<string> logsenvio = new List<string>();

        public List<EmitirZooDetalheAux> Detalhes = new List<EmitirZooDetalheAux>();
        public List<ExtracaoWorkForceAux> Extracoes = new List<ExtracaoWorkForceAux>();
        public int ValeAtivoIdx = 0;

        public int QtJogo;
        /// <summary>
        /// Value of one draw: the sum of the plays' ValorTotal, recomputed by Calcular.
        /// </summary>
        public decimal VlApostaBruta;
        public decimal VlComissaoColocacao;
        /// <summary>
        /// Set only in EnviarRequisicao from the confirmation's service cost; Calcular subtracts it
        /// from the gross value.
        /// </summary>
        public decimal VlRepasse;
        public decimal VlApostaLiquida;
        public decimal VlAPagar;

        public EmitirZoo()
        {
            Act = EmitirZooAct.Current;
            // The adapters read the ticket through the activity, so it is this one from the start.
            Act.Aposta = this;
            Act.tvcliente.Text = "";
            Atualizar();
        }

        /// <summary>
        /// Replaces the plays with those of a recovered bet and resets the active voucher; the
        /// selected draws in Extracoes are left as they are.
        /// </summary>
        public void Recuperar(RecuperarApostaReq r, RecuperarApostaRespDetalhe d)
        {
            // An empty reference leaves both the text field and referenciarecuperada unchanged.
            if (r.Referencia != "")
            {
                Act.tvcliente.Text = r.Referencia;
                referenciarecuperada = r.Referencia;
            }
            Detalhes.Clear();
            ValeAtivoIdx = 0;
            var modalidades = ModalidadeZooAux.LoadModalidades();
            foreach (var det in d.Zoo.Detalhes)
            {
                // Plays of a type the agent may no longer sell are left out.
                var m = modalidades.FirstOrDefault(x => x.ModalidadeZooId == (int)det.ModalidadeZooId);
                if (m == null)
                    continue;
                // A serialize/deserialize round trip copies the recovered detail into the aux
                // type, so later changes do not touch the response object.
                var x2 = Utils.DeserializeFromString<EmitirZooDetalheAux>(Utils.SerializeToString(det));
                // The static counter gives each recovered play a fresh Id that cannot clash with
                // plays added in this session; for example, a counter at 7 makes this play Id 8.
                EmitirZooDetalheAux.IdCtd++;
                x2.Id = EmitirZooDetalheAux.IdCtd;
                x2.Modalidade = m;
                // FaixaZoo comes from the logged agent's table before ResolveFracao and
                // ResolveValor run on the copy.
                x2.FaixaZoo = Contexto.Ctx.PadraoAgenteLogado.TabelaZoo.GetFaixa(x2.ModalidadeZooId);
                x2.ResolveFracao();
                x2.ResolveValor();
                Detalhes.Add(x2);
            }
            Atualizar();
        }

        public EmitirZooDetalheAux GetDetalheById(int id)
        {
            return Detalhes.FirstOrDefault(x => x.Id == id);
        }

        public void AddDetalhe(EmitirZooDetalheAux det)
        {
            Detalhes.Add(det);
            Atualizar();
        }

        public void UpdateDetalhe(EmitirZooDetalheAux det)
        {
            // A play whose Id is not found is ignored, but the screen is still refreshed.
            var i = Detalhes.FindIndex(x => x.Id == det.Id);
            if (i >= 0)
                Detalhes[i] = det;
            Atualizar();
        }

        public void RemoveDetalhe(EmitirZooDetalheAux det)
        {
            Detalhes.RemoveAll(x => x.Id == det.Id);
            // Removing the play that is the active voucher resets it to 0, so the plays added next
            // copy no numbers from it.
            if (ValeAtivoIdx == det.Id)
                ValeAtivoIdx = 0;
            Atualizar();
        }

        public void SelecionarExtracao(ExtracaoWorkForceAux e)
        {
            // Draws are matched by EI rather than by reference, so a different instance of the
            // same draw toggles it off.
            if (ContemExtracao(e))
                Extracoes.Remove(Extracoes.FirstOrDefault(x => x.EI == e.EI));
            else
                Extracoes.Add(e);
            if (Act.adpextracoes != null)
                Act.adpextracoes.NotifyDataSetChanged();
            // Only Calcular runs here, not Atualizar, so the list of offered draws is not rebuilt
            // when a draw is picked.
            Calcular();
        }

        public bool ContemExtracao(ExtracaoWorkForceAux e)
        {
            return Extracoes.FirstOrDefault(x => x.EI == e.EI) != null;
        }

        /// <summary>
        /// Redraws the plays and the draws; the draws offered depend on the plays.
        /// </summary>
        void Atualizar()
        {
            // Either adapter may be null; then only its refresh is skipped, and Calcular still
            // runs.
            if (Act.adpdetalhes != null)
                Act.adpdetalhes.NotifyDataSetChanged();
            if (Act.adpextracoes != null)
            {
                Act.adpextracoes.RefreshExtracoes();
                Act.adpextracoes.NotifyDataSetChanged();
            }
            Calcular();
        }

        public void Calcular()
        {
            try
            {
                // Worked example: plays of 2.00 and 3.00 give a gross value of 5.00. A fixed
                // commission of 0.50 plus 10% (0.50) gives 1.00, so with VlRepasse 0 the net value
                // is 4.00, and 3 draws give VlAPagar 15.00.
                QtJogo = Detalhes.Count;
                // The stake of one draw is the sum of the plays; it is paid once per draw.
                VlApostaBruta = Detalhes.Sum(x => x.ValorTotal);
                if (Contexto.Ctx.HasAgente)
                {
                    var p = Contexto.Ctx.PadraoAgenteLogado;
                    // The percentage part is rounded to 2 places before the fixed part is added;
                    // without an agent, the previous commission value is kept.
                    VlComissaoColocacao = p.VlComissaoColocacao + Math.Round(VlApostaBruta * p.TxComissaoColocacao / 100, 2);
                }
                VlApostaLiquida = VlApostaBruta - VlComissaoColocacao - VlRepasse;
                VlAPagar = VlApostaBruta * Extracoes.Count;

                Act.tvqtjogos.Text = QtJogo.ToString();
                Act.tvqtextracoes.Text = Extracoes.Count.ToString();
                Act.tvvalorapagar.Text = "R$ " + VlAPagar.ToString("#,##0.00");
                // Both buttons stay invisible while Aposta.Ocupado is set. Finishing also needs at
                // least one draw and a logged agent.
                Act.ivexcluir.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(QtJogo > 0 && !Aposta.Ocupado);
                Act.ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(QtJogo > 0 && Extracoes.Count > 0 && !Aposta.Ocupado && Contexto.Ctx.HasAgente);
            }
            catch (Exception ex)
            {
                // Any exception becomes a toast, so the totals may be left partly updated.
                GToast.Show(ex.Message, true);
            }
        }

        /// <summary>
        /// Builds the summary text shown in the confirmation: each play with its value, then the
        /// draws with date and time, the value per draw and the total to pay.
        /// </summary>
        string GetResumo()
        {
            var txt = "";
            foreach (var det in Detalhes)
                txt += det.GetLabelJogoVale() + " " + det.GetLabel() + Environment.NewLine + "Valor: " + det.ValorTotal.ToString("#,##0.00") + Environment.NewLine + Environment.NewLine;
            txt += "Extrações: " + string.Join(", ", Extracoes.Select(x => x.No + " " + x.DL.ToString("dd/MM HH:mm"))) + Environment.NewLine;
            txt += "Valor p/ Extração: " + VlApostaBruta.ToString("#,##0.00") + Environment.NewLine;
            txt += "VALOR A PAGAR: " + VlAPagar.ToString("#,##0.00");
            return txt;
        }

        /// <summary>
        /// Throws on the first rule that fails; the message reaches the user through
        /// EnviarRequisicao's catch.
        /// </summary>
        void Validar(EmitirZooReq r)
        {
            if (r.Detalhes.Count == 0)
                throw new Exception("Informe ao menos 1 número.");
            if (r.Extracoes.Count == 0)
                throw new Exception("Informe ao menos 1 extração.");
            if (r.VlApostaBruta <= 0)
                throw new Exception("Vl Aposta Inválido: " + r.VlApostaBruta.ToString("n2"));
        }

        public void SolicitarConfirmacaox(GActivity act)
        {
            // The value passed is the per-draw value, not VlAPagar. The callback receives the
            // chosen confirmation settings and starts sending without duplicate authorization.
            Aposta.SolicitarConfirmacaox(TipoAposta.ENTipo.JB, act, GetResumo(), VlApostaBruta, 0, async (c) =>
            {
                await EnviarRequisicao(act, c, false);
            }, "Enviando a Aposta");
        }

        async Task EnviarRequisicao(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada)
        {
            try
            {
                // The check also runs when VlRepasse is already nonzero, so a cost from an earlier
                // attempt is reset. For example, 1.50 before and 0 now gives VlRepasse 0 and
                // recomputed totals.
                if (cfgconf.GetCustoServicos() > 0 || VlRepasse != 0)
                {
                    VlRepasse = cfgconf.GetCustoServicos();
                    Calcular();
                }
                var Req = new EmitirZooReq();
                if (cfgconf.DestinoSlip == ENDestinoSlip.Impressao)
                {
                    // A failing printer test throws into the catch before any request is built.
                    GToast.Show("Testando Impressora...", true);
                    // The printer is tested first, so no bet is registered whose slip cannot print.
                    await GPrinter.Criar("").TesteConexaoz();
                    Req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
                }
                else
                {
                    Req.ModeloImpressora = ENModelo.IDesconhecida;
                }
                // The connection is checked only after the printer test.
                if (!Utils.isOnline())
                    throw new Exception("Internet Disponível?");

                Req.Localizacao = Utils.CriarLocalizacao();
                Req.ClienteId = 0;
                Req.AgenciaId = Contexto.Ctx.AuthResp.ConfigsAgente.Agencia.AgenciaId;
                Req.AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.Observacao = "";
                Req.ModoOperacao = Contexto.Ctx.ModoOperacao;
                Req.TipoApostaId = TipoAposta.ENTipo.JB;
                Req.DestinoSlip = cfgconf.DestinoSlip;
                // The reference sent is whatever the text field holds, whether typed or recovered.
                Req.Referencia = Act.tvcliente.Text;
                Req.VlRecebido = VlApostaBruta;
                Req.FinalizadoraId = Finalizadora.FinalizadoraIdEspecie;
                Req.QtJogo = QtJogo;
                Req.VlApostaBruta = VlApostaBruta;
                Req.VlComissaoColocacao = VlComissaoColocacao;
                Req.VlRepasse = VlRepasse;
                Req.VlApostaLiquida = VlApostaLiquida;
                Req.VlTotal = VlApostaBruta;
                Req.Detalhes = Detalhes.Cast<EmitirZooDetalhe>().ToList();
                // Only each draw's EI is sent.
                Req.Extracoes = Extracoes.Select(x => x.EI).ToList();
                Req.ToleranciaExtracaoMinutos = Contexto.Ctx.ToleranciaExtracaoMinutosx();
                Req.Telefone = cfgconf.NumeroTelefone;
                Req.Processamento = cfgconf.GetProcessamento();
                Req.VersaoJogo = "1";

                // A reference containing "..." that differs from the recovered one must not
                // already exist for this bet type.
                if (Req.Referencia.Contains("...") && referenciarecuperada != Req.Referencia)
                {
                    if (await Aposta.ReferenciaExiste(Req.Referencia, TipoAposta.ENTipo.JB))
                        throw new Exception("Cliente...Perfil Já Existe!!!");
                }
                Validar(Req);
                // A bet equal to the last one sent needs the agent's confirmation.
                var hashaposta = Req.GetMD5DuplicidadeHash();
                if (Contexto.Ctx.ConfigApp.Load("hashultimazoo", "") == hashaposta)
                {
                    if (apostaigualautorizada)
                    {
                        // The marker appended to Processamento goes to the server with an
                        // authorized repeat.
                        Req.Processamento += "#igualaut#";
                    }
                    else
                    {
                        // The busy flag and progress dialog are cleared before asking. Confirming
                        // re-runs the whole EnviarRequisicao with authorization, including the
                        // printer test; declining does nothing.
                        Aposta.Ocupado = false;
                        act.HideProgressDialog();
                        Aposta.SolicitarConfirmacaoApostaIgual(act, async (c) =>
                        {
                            await EnviarRequisicao(act, cfgconf, true);
                        }, async (c) =>
                        {
                        });
                        return;
                    }
                }
                if (Contexto.Ctx.ModoOperacao == ENModoOperacao.Treinamento)
                    GToast.Show("Aposta Em MODO TREINAMENTO", false);

                // The last document type is cleared before posting and set to "jb" only after the
                // server answers.
                Contexto.Ctx.SaveTpUltDoc("");
                // Nsu2 is set once here; retries reuse the same Req, so every attempt carries the
                // same Nsu2.
                Req.Nsu2 = Contexto.Ctx.GetNsuNow();
                // The log is cleared for each new send, but not for retries, which go straight to
                // EnviarRequisicaoCore.
                logsenvio.Clear();
                await EnviarRequisicaoCore(act, apostaigualautorizada, hashaposta, Req, false);
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(act, ex, "Falha Enviando a Aposta");
                act.HideProgressDialog();
                Aposta.Ocupado = false;
                Calcular();
            }
        }

        /// <summary>
        /// Sends the logs newest first; without a response, the overload taking 0 is used.
        /// </summary>
        void EnviarLogsEnvio(EmitirZooReq Req, EmitirZooResp resp)
        {
            for (int i = logsenvio.Count - 1; i >= 0; i--)
            {
                if (resp == null)
                    Aposta.EnviarLog(0, logsenvio[i], Req.Nsu2);
                else
                    Aposta.EnviarLog(resp, logsenvio[i], Req.Nsu2);
            }
        }

        /// <summary>
        /// Posts the request. enviada separates failures before the server answered (offer to
        /// retry) from failures afterwards (the bet exists, so only a toast is shown).
        /// </summary>
        async Task EnviarRequisicaoCore(GActivity act, bool apostaigualautorizada, string hashaposta, EmitirZooReq Req, bool retry)
        {
            bool enviada = false;
            try
            {
                if (retry)
                    act.ShowProgressDialog("Enviando a Aposta", true);
                // A non-empty log means an earlier attempt failed, so this attempt is recorded as
                // a retry.
                if (logsenvio.Count > 0)
                    logsenvio.Add("Nova tentativa de envio da aposta para o servidor");
                var Resp = await Contexto.Ctx.RestClient.Post<EmitirZooReq, EmitirZooResp>("api/v1/root/aposta/emitir/Zoo", Req);
                enviada = true;
                Aposta.Ocupado = false;
                if (logsenvio.Count > 0)
                {
                    logsenvio.Add("Resposta do servidor agora chegou no tablet ok");
                    EnviarLogsEnvio(Req, Resp);
                }
                if (apostaigualautorizada)
                {
                    try
                    {
                        Aposta.EnviarLog(Resp, "Aposta igual a anterior confirmada p/agente [igualant:sim]", "");
                        // The previous response saved under "ultimazooresp" is logged as well, so
                        // both bets of the repeated pair carry a log; a failure here only raises a
                        // toast.
                        var anterior = Utils.DeserializeFromString<EmitirZooResp>(Contexto.Ctx.ConfigApp.Load("ultimazooresp", ""));
                        Aposta.EnviarLog(anterior, "Aposta igual a posterior confirmada p/agente [igualpost:sim]", "");
                    }
                    catch (Exception exg)
                    {
                        GToast.Show(exg, "Logando Igual Autorizada");
                    }
                }
                // These three saves feed the next send's duplicate check and the repeat logging.
                Contexto.Ctx.ConfigApp.Save("ultimazooresp", Utils.SerializeToString(Resp));
                Contexto.Ctx.SaveTpUltDoc("jb");
                Contexto.Ctx.ConfigApp.Save("hashultimazoo", hashaposta);
                var locs = "Localizadores:" + Environment.NewLine;
                foreach (var ar in Resp.Detalhes)
                    locs += Utils.GetMascaraLocalizador(ar.Localizador) + Environment.NewLine;
                GToast.Show("Aposta: " + locs + Environment.NewLine + "Sld Disp:" + Resp.SaldoLimite.ToString("n2"), true);
                // Act.CriarAposta runs before the slip is handled; the slip works only from Resp.
                Act.CriarAposta();
                await DirecionarSlip(act, Resp, false, "");
                act.HideProgressDialog();
                // Only the first detail's result is handled.
                Aposta.TratarRetornoProcessamento(Resp.Detalhes[0]);
            }
            catch (Exception ex)
            {
                if (enviada)
                {
                    act.HideProgressDialog();
                    Aposta.Ocupado = false;
                    // The bet exists on the server, so no retry is offered and the user is told it
                    // was registered.
                    GToast.Show(ex, "Aposta registrada no servidor", true);
                    return;
                }

                logsenvio.Add("Houve um erro enviando a aposta para os nosso servidores." + ex.Message + " " + ex.StackTrace);
                act.HideProgressDialog();
                Aposta.Ocupado = false;
                // Repetir reposts the same Req with retry true, which shows the progress dialog
                // again. The second option sends the accumulated logs without a response and calls
                // Act.CriarAposta.
                GDialog.ShowOptions(act, "Houve um erro enviando a aposta para os nosso servidores." + Environment.NewLine + Environment.NewLine + ex.Message, "Atenção!!!",
                    "Repetir", async () =>
                    {
                        await EnviarRequisicaoCore(act, apostaigualautorizada, hashaposta, Req, true);
                    }, "Desistir\nExcluir Jogo", () =>
                    {
                        if (logsenvio.Count > 0)
                        {
                            logsenvio.Add("Usuario desistiu de enviar aposta ao servidor[cancnsu:ok]");
                            EnviarLogsEnvio(Req, null);
                        }
                        Act.CriarAposta();
                    });
            }
        }

        /// <summary>
        /// Prints the lot's slip, shares the bets' images or their links, as the bet's destination
        /// says; a failure offers to repeat, which goes out as a reprint.
        /// </summary>
        public static async Task DirecionarSlip(GActivity act, EmitirZooResp rs, bool reimprimindo, string motivo)
        {
            // The destination is read from the first detail and applies to the whole lot.
            var destino = rs.Detalhes[0].DestinoSlip;
            if (destino == ENDestinoSlip.CompartilhamentoLink)
            {
                // Sharing by link returns here, without the logkey entries or the retry dialog
                // below.
                await Aposta.CompartilharLinkx(act, rs.Detalhes.Select(e => e.ApostaId).ToList(), Contexto.Ctx.TituloProdutoJB() + "\n" + string.Join("", rs.Detalhes.Select(e => "Extração " + e.ExtracaoNome + " em " + e.ExtracaoData.ToString("dd/MM HH:mm") + "\n " + e.UrlConsulta + "\n\n")), reimprimindo, motivo);
                return;
            }
            var imprimir = destino == ENDestinoSlip.Impressao;
            // For example, a reprint with motivo "x" gives "Reimpressão [mot:x]"; an empty motivo
            // adds nothing.
            var logkey = (imprimir ? (reimprimindo ? "Reimpressão" : "Impressão") : (reimprimindo ? "Recompartilhamento" : "Compartilhamento")) + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {
                if (imprimir)
                {
                    GToast.Show("Imprimindo...", true);
                    Aposta.EnviarLog(rs, logkey + " [selecionou imprimir]", "");
                    await GPrinter.Criar("").Imprimir(rs.Slip.Script, false, reimprimindo);
                }
                else
                {
                    GToast.Show("Baixando imagens...", true);
                    Aposta.EnviarLog(rs, logkey + " [selecionou compartilhar imagem]", "");
                    // One image is shared per bet, keyed by ApostaId, with a resource path built
                    // from that Id.
                    await Utils.ShareImagesx(act, rs.Detalhes.ToDictionary(r => r.ApostaId.ToString(), r => $"api/v1/resources/apostas/{r.ApostaId}/png"), "Apostas");
                }
                Aposta.EnviarLog(rs, logkey + " [fin:ok]", "");
                act.HideProgressDialog();
            }
            catch (Exception ex)
            {
                Aposta.EnviarLog(rs, logkey + (imprimir ? " [err:erro imp]" : " [err:erro compartilhando]"), "");
                act.HideProgressDialog();
                Utils.Nada(ex);
                // Repetir calls this again with reimprimindo true, so the logs then say reprint or
                // reshare; motivo is passed on unchanged.
                GDialog.ShowOptions(act, imprimir ? "Erro Imprimindo Aposta" : "Erro Compartilhando Aposta", "PLAY bet", "Repetir", async () =>
                {
                    act.ShowProgressDialog(imprimir ? "Imprimindo a Aposta" : "Compartilhando a Aposta", true);
                    await DirecionarSlip(act, rs, true, motivo);
                }, "Desistir", () =>
                {
                    Aposta.EnviarLog(rs, logkey + " [fin:desistiu]", "");
                });
            }
        }
    }
}
