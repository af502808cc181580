/*
 * Holds the state and arithmetic of one Super Rifa bet being built on an Android screen and sends
 * it to the server. The selected numbers and draws live in two lists. Every method that changes
 * them, or the received amount, ends by calling Calcular, which derives the bet, commission, prize
 * and amount-to-pay values, pushes them to the screen's views and raises CalculoChanged. Sending
 * runs in order: SolicitarConfirmacaox, then EnviarRequisicao (repass, duplicate check, request
 * build), then EnviarRequisicaoCore (post with a retry dialog). DirecionarSlip then prints, shares
 * images or shares links of the result.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelroVan.Pcl;
using BelroVan.Pcl.Dto;
using System.Threading.Tasks;
using Android.Views;
using Android.Widget;

namespace com.obvovio.droid.agent
{
    public class EmitirSuperRifa
    {
        /// <summary>
        /// Raised at the end of Calcular, only when an agent is present and no exception occurred.
        /// </summary>
        public event CalculoChangedEventHandler CalculoChanged;
        public delegate void CalculoChangedEventHandler(object sender, EventArgs v);

        EmitirSuperRifaAct SuperRifaAct;
        /// <summary>
        /// Selected numbers, capped at 50 by every adding method. The list can hold the same number
        /// more than once, because SelecionarMilharDouble and SetSurpresinhas add without checking.
        /// </summary>
        public List<int> Milhares = new List<int>();
        /// <summary>
        /// Selected draws, matched by their EI value. After the constructor it is kept at one or
        /// more entries, since SelecionarExtracao refuses to remove the last one.
        /// </summary>
        public List<ExtracaoWorkForceAux> Extracoes = new List<ExtracaoWorkForceAux>();
        public BelroVan.Pcl.Dto.Aposta.ENOrigem Origem;
        public decimal VlRecebido;
        public int QtJogo;
        public decimal VlApostaBruta;
        public decimal VlComissaoColocacao;
        public decimal VlRepasse;
        public decimal VlApostaLiquida;
        public decimal TxPremioCotado;
        public decimal VlPremioCotado;
        public decimal VlPremioMaximo;
        public decimal VlAPagar;
        /// <summary>
        /// Reference text loaded by Recuperar. EnviarRequisicao skips the "reference already
        /// exists" server check when the reference still equals this value.
        /// </summary>
        string referenciarecuperada = "";
        /// <summary>
        /// Starts with an empty client reference, the table's default bet value and the first Super
        /// Rifa draw, so that list needs at least one entry. SetValorEspecie runs Calcular before
        /// any draw is selected, so the final Calcular call refreshes the totals with the draw
        /// included.
        /// </summary>
        public EmitirSuperRifa(EmitirSuperRifaAct act)
        {
            SuperRifaAct = act;
            SuperRifaAct.tvcliente.Text = "";
            Milhares.Clear();
            SetValorEspecie(Contexto.Ctx.PadraoAgenteLogado.TabelaSuperRifa.VlAposta);            
            SelecionarExtracao(Contexto.Ctx.ExtracoesSuperRifa[0]);
            Calcular();
        }
        /// <summary>
        /// Refills the screen from a recovered bet. The reference is copied only when it is
        /// non-empty. Numbers are added through SelecionarMilharDouble, so repeated numbers in the
        /// recovered selection are kept, up to the cap of 50.
        /// </summary>
        public void Recuperar(RecuperarApostaReq r, RecuperarApostaRespDetalhe d)
        {
            if (r.Referencia != "")
            {
                SuperRifaAct.tvcliente.Text = r.Referencia;
                referenciarecuperada = r.Referencia;
            }                
            Milhares.Clear();
            foreach (int milhar in d.SuperRifa.Selecoes)
            {
                SelecionarMilharDouble(milhar);
            }
            SuperRifaAct.SurpresinhasAdp.NotifyDataSetChanged();
            SetValorEspecie(Contexto.Ctx.PadraoAgenteLogado.TabelaSuperRifa.VlAposta);
            Calcular();
        }
        public void SetValorEspecie(decimal vl)
        {
            VlRecebido = vl;
            Calcular();
        }
        /// <summary>
        /// Toggles a number. When it is already present, List.Remove drops only its first
        /// occurrence. When it is new, it is added only while fewer than 50 numbers are selected;
        /// otherwise the call changes nothing but still refreshes and recalculates.
        /// </summary>
        public void SelecionarMilhar(int d)
        {
            if (ContemMilhar(d))
            {
                Milhares.Remove(d);
            }
            else if (Milhares.Count < 50)
                Milhares.Add(d);
            if (SuperRifaAct != null)
            {
                SuperRifaAct.MilharesAdp.RefreshNumeros();
                SuperRifaAct.MilharesAdp.NotifyDataSetChanged();
            }
            Calcular();
        }
        public bool ContemMilhar(int d)
        {
            return Milhares.Contains(d);
        }
        /// <summary>
        /// Adds a number even if it is already selected, which lets the same number count twice
        /// (see QuantidadeMilhar).
        /// </summary>
        public void SelecionarMilharDouble(int d)
        {
            if (Milhares.Count < 50)
                Milhares.Add(d);
            if (SuperRifaAct != null)
            {
                SuperRifaAct.MilharesAdp.RefreshNumeros();
                SuperRifaAct.MilharesAdp.NotifyDataSetChanged();
            }
            Calcular();
        }
        /// <summary>
        /// Unlike the other mutators, this does not call Calcular, so totals keep their old values
        /// until the next recalculation.
        /// </summary>
        public void ClearMilhares()
        {
            Milhares.Clear();
            if (SuperRifaAct != null)
            {
                SuperRifaAct.MilharesAdp.RefreshNumeros();
                SuperRifaAct.MilharesAdp.NotifyDataSetChanged();
            }
        }
        /// <summary>
        /// Draws qtd random numbers, each from 1 to 99999 (Random.Next excludes the upper bound).
        /// Repeats are not rejected, and anything past 50 is discarded. For example, qtd 60 yields
        /// 50 entries.
        /// </summary>
        public void SetSurpresinhas(int qtd)
        {
            Milhares.Clear();
            for (int i = 1; i <= qtd; i++)
            {
                int r = Contexto.Ctx.Rnd.Next(1, 100000);

                if (Milhares.Count < 50)
                    Milhares.Add(r);
            }
            EmitirSuperRifaAct.Currentx.SurpresinhasAdp.NotifyDataSetChanged();
            GToast.Show("Números:" + string.Join(",", Milhares.OrderBy(e => e).ToList()), true, ToastLength.Long);
            if (SuperRifaAct != null)
            {
                SuperRifaAct.MilharesAdp.RefreshNumeros();
                SuperRifaAct.MilharesAdp.NotifyDataSetChanged();
            }
            Calcular();
        }
        /// <summary>
        /// Counts occurrences rather than testing presence, so a number added twice returns 2.
        /// </summary>
        public int QuantidadeMilhar(int d)
        {
            return Milhares.Where(x => x == d).Count();
        }
        /// <summary>
        /// Toggles a draw by its EI. When it is the only selected draw, the method returns early
        /// without refreshing or recalculating.
        /// </summary>
        public void SelecionarExtracao(ExtracaoWorkForceAux e)
        {
            if (ContemExtracao(e))
            {
                if (Extracoes.Count == 1)
                    return;
                Extracoes.Remove(Extracoes.FirstOrDefault(x => x.EI == e.EI));
                EmitirSuperRifaAct.Currentx.MilharesAdp.RefreshNumeros();    
            }
            else
            {
                Extracoes.Add(e);
            }
            EmitirSuperRifaAct.Currentx.MilharesAdp.RefreshNumeros();    
            if (SuperRifaAct != null)
                SuperRifaAct.ExtracoesAdp.NotifyDataSetChanged();
            Calcular();
        }
        public bool ContemExtracao(ExtracaoWorkForceAux e)
        {
            return Extracoes.FirstOrDefault(x => x.EI == e.EI) != null;
        }
        /// <summary>
        /// Derives all monetary values from VlRecebido and the logged agent's table. Example: gross
        /// 10.00, fixed commission 0, commission rate 20 gives commission 2.00. With repass 0, net
        /// is 8.00. With prize factor 500, the quoted prize is 4000.00 and the rate is 500. With 2
        /// draws and 3 numbers, the amount to pay is 2 × 10.00 × 3 = 60.00. Any exception is only
        /// shown as a toast.
        /// </summary>
        public void Calcular()
        {
            var onde="a";
            try
            {
                // Set before the agent check so the finish button is correct even on the early
                // return. AtualizarUi then re-sets it, adding the Aposta.Ocupado condition.
                if (SuperRifaAct != null)
                    SuperRifaAct.ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Milhares.Count > 0 && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRSUPERRIFA_WF"));

                if (!Contexto.Ctx.HasAgente)
                {
                    AtualizarUi();
                    return;
                }

                var p = Contexto.Ctx.PadraoAgenteLogado;

                QtJogo = Milhares.Count;
                if(SuperRifaAct!=null)
                SuperRifaAct.tvfaixa.Text = Milhares.Count.ToString("00");
                VlApostaBruta = VlRecebido;

                // Commission is a fixed amount plus a percentage of the gross, rounded to cents.
                VlComissaoColocacao = p.VlComissaoColocacao + Math.Round((VlApostaBruta * p.TxComissaoColocacao / 100), 2);

                // VlRepasse is not computed here. EnviarRequisicao sets it from the confirmation's
                // service cost before recalculating.
                VlApostaLiquida = VlApostaBruta - VlComissaoColocacao - VlRepasse;

                VlPremioCotado = Math.Round((VlApostaLiquida * (Decimal)Contexto.Ctx.PadraoAgenteLogado.TabelaSuperRifa.FtPremio), 2);
                // Guarded so a zero net value gives a rate of 0 instead of a division by zero.
                TxPremioCotado = VlApostaLiquida == 0 ? 0 : Math.Round(VlPremioCotado / VlApostaLiquida, 2);
                VlPremioMaximo = VlPremioCotado;

                // The gross value applies to each number in each draw, so the total grows with
                // both counts.
                VlAPagar = Extracoes.Count * VlApostaBruta * Milhares.Count;

                AtualizarUi();

                if (CalculoChanged != null)
                    CalculoChanged(this, new EventArgs());
            }
            catch (Exception e)
            {
                GToast.Show(e.Message + " " + onde);
            }

        }
        /// <summary>
        /// Does nothing when no screen is attached. Amounts are shown with a "R$ " prefix and two
        /// decimals.
        /// </summary>
        void AtualizarUi()
        {
            if (SuperRifaAct != null)
            {
                SuperRifaAct.tvvaloraposta.Text = "R$ " + VlApostaBruta.ToString("#,##0.00");
                SuperRifaAct.tvpremio.Text = "R$ " + VlPremioMaximo.ToString("#,##0.00");
                SuperRifaAct.tvvalorapagar.Text = "R$ " + VlAPagar.ToString("#,##0.00");
                SuperRifaAct.ivexcluir.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(QtJogo > 0 && !Aposta.Ocupado);
                SuperRifaAct.ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(!Aposta.Ocupado && Milhares.Count > 0 && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRSUPERRIFA_WF"));
                SuperRifaAct.gvmilhares.Visibility = Android.Views.ViewStates.Visible;
            }
        }
        /// <summary>
        /// Rejects the request unless it has between 1 and 50 numbers, matching the cap kept by the
        /// adding methods.
        /// </summary>
        public void Validar(EmitirSuperRifaReq r)
        {
            ValidarValor(r.VlApostaBruta, true);
            if (Milhares.Count == 0 || Milhares.Count > 50)
            {
                throw new Exception("Qtd Números Inválida !!!");
            }
        }
        public bool ValidarValor(Decimal vl, Boolean throwError)
        {
            string erro = "";
            if (erro == "")
                return true;
            if (throwError)
                throw new Exception(erro);
            return false;
        }

        /// <summary>
        /// Builds the confirmation text. The wording switches to "p/" when there is more than one
        /// number, and the draw count appears only when there is more than one draw. Numbers are
        /// sorted and zero-padded to five digits, for example 42 becomes 00042.
        /// </summary>
        public string GetResumo()
        {
            string msg = "Valor " + (Milhares.Count > 1 ? "p/" : " da") + " Aposta: " + VlApostaBruta.ToString("n2");
            msg += Environment.NewLine + "Qtd Números: " + QtJogo.ToString("00");
            msg += Environment.NewLine + "Prêmio Máximo " + (Milhares.Count > 1 ? "p/" : " da") + " Aposta: " + VlPremioMaximo.ToString("#,##0.00");
            if (Extracoes.Count > 1)
            {
                msg += Environment.NewLine + "Qtd.Extrações: " + Extracoes.Count;
            }
            msg += Environment.NewLine + "VALOR A PAGAR: " + VlAPagar.ToString("#,##0.00") + Environment.NewLine;
            string numbers = "";
            foreach (var v in Milhares.OrderBy(X => X).ToList())
            {
                if (numbers == "")
                    numbers += v.ToString("00000");
                else
                    numbers += " " + v.ToString("00000");
            }
            msg += Environment.NewLine + "Aposta: " + numbers + Environment.NewLine;
            return msg;
        }
        
        /// <summary>
        /// The confirmation callback always starts with the duplicate-bet authorization off.
        /// EnviarRequisicao turns it on itself if the user accepts a repeated bet.
        /// </summary>
        public void SolicitarConfirmacaox(GActivity act)
        {
            Aposta.SolicitarConfirmacaox(TipoAposta.ENTipo.SR, act, GetResumo(), VlApostaBruta, 0, async (c) =>
            {
                await EnviarRequisicao(act, c, false);
            }, "Enviando a Aposta");
        }
        /// <summary>
        /// Builds and validates the request, checks it against the last sent bet, then hands off to
        /// EnviarRequisicaoCore. Any failure before that hand-off hides the progress dialog, clears
        /// Aposta.Ocupado and shows an error.
        /// </summary>
        public async Task EnviarRequisicao(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada)
        {
            try
            {
                // Also runs when the previous repass was non-zero and the new cost is zero. This
                // resets VlRepasse to 0 and recalculates, so an old cost does not stay in the
                // totals.
                if (cfgconf.GetCustoServicos() > 0 || VlRepasse != 0)
                {
                    VlRepasse = cfgconf.GetCustoServicos();
                    Calcular();
                }
                EmitirSuperRifaReq Req = new EmitirSuperRifaReq();
                Req.Origem = Origem;
                if(Contexto.Ctx.ModoOperacao ==ENModoOperacao.Treinamento)
                    GToast.Show("Aposta Em MODO TREINAMENTO",false);
                if (cfgconf.DestinoSlip == BelroVan.Pcl.Dto.Aposta.ENDestinoSlip.Impressao)
                {
                    GToast.Show("Testando Impressora...");
                    // The printer connection test runs before anything is sent, so a printer
                    // failure stops the bet from going out.
                    await GPrinter.Criar("").TesteConexaoz();
                    Req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
                }
                else 
                {
                    Req.ModeloImpressora = BelroVan.Pcl.Dto.Impressora.ENModelo.Nenhuma;
                }
                GToast.Show("Testando Internet...");
                if (!Utils.isOnline())
                    throw new Exception("Internet Disponível?");
                Req.Localizacao = Utils.CriarLocalizacao();
                Req.ClienteId = 0;
                Req.AgenciaId = Contexto.Ctx.AuthResp.ConfigsAgente.Agencia.AgenciaId;
                Req.AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.Observacao = "";
                Req.ModoOperacao = Contexto.Ctx.ModoOperacao;
                Req.TipoApostaId = TipoAposta.ENTipo.SR;
                Req.DestinoSlip = cfgconf.DestinoSlip;
                if (SuperRifaAct != null)
                    Req.Referencia = SuperRifaAct.tvcliente.Text;
                Req.VlRecebido = VlRecebido;
                Req.FinalizadoraId = Finalizadora.FinalizadoraIdEspecie;
                Req.QtJogo = QtJogo;
                Req.VlApostaBruta = VlApostaBruta;
                Req.VlComissaoColocacao = VlComissaoColocacao;
                Req.VlRepasse = VlRepasse;
                Req.VlApostaLiquida = VlApostaLiquida;
                Req.TxPremioCotado = TxPremioCotado;
                Req.VlPremioCotado = VlPremioCotado;
                Req.VlPremioMaximo = VlPremioMaximo;
                Req.Selecoes = Milhares.OrderBy(x => x).ToList();
                Req.Extracoes = new List<long>();
                Req.Extracoes.AddRange(from x in Extracoes select x.EI);
                Req.Telefone = cfgconf.NumeroTelefone;
                Req.Processamento = cfgconf.GetProcessamento();
                Req.VersaoJogo = "1";
                // The existence check runs only for references containing "..." that differ from a
                // recovered reference. Re-sending a recovered bet under its own reference
                // therefore skips it.
                if (Req.Referencia.Contains("...") && referenciarecuperada != Req.Referencia)
                {
                    if (await Aposta.ReferenciaExiste(Req.Referencia, TipoAposta.ENTipo.SR))
                        throw new Exception("Cliente...Perfil Já Existe!!!");
                }

                Validar(Req);

                // The hash is taken before "#igualaut#" may be appended to Processamento, so an
                // authorized repeat yields the same hash as the original.
                var hashaposta = Req.GetMD5DuplicidadeHash();
                GToast.Show(hashaposta + "<>" + Contexto.Ctx.ConfigApp.Load("hashultimasr", ""));
                // "hashultimasr" is written only after a successful send. A matching hash means
                // this bet equals the last one sent, and the user must confirm it. Accepting
                // re-enters this method with the authorization flag set.
                if (Contexto.Ctx.ConfigApp.Load("hashultimasr", "") == hashaposta)
                {
                    if (apostaigualautorizada)
                    {
                        Req.Processamento += "#igualaut#";
                    }
                    else
                    {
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

                // Clears the last document type before sending. It is set back to "sr" only when
                // the server response arrives.
                Contexto.Ctx.SaveTpUltDoc("");
                // NSU and hash are fixed here once, so every retry from EnviarRequisicaoCore
                // resends the same NSU and request.
                Req.Nsu2 = Contexto.Ctx.GetNsuNow();
                logsenvio.Clear();
                await EnviarRequisicaoCore(act, cfgconf, apostaigualautorizada, hashaposta, Req, false);
            }
            catch (Exception e)
            {
                act.HideProgressDialog();
                Aposta.Ocupado = false;
                GDialog.ShowErrorx(act, e, "Falha Enviando a Aposta");
            }
        }
        /// <summary>
        /// Send log. It stays empty on a first attempt that succeeds, and gets entries only after a
        /// failure, so later retries and the final outcome are logged too.
        /// </summary>
        List<string> logsenvio = new List<string>();
        /// <summary>
        /// Sends entries newest first. Without a server response, it uses the overload that takes 0
        /// instead of a response.
        /// </summary>
        void EnviarLogsEnvio(EmitirSuperRifaReq Req, EmitirSuperRifaResp resp)
        {
            for (int i = logsenvio.Count - 1; i >= 0; i--)
            {
                if (resp == null)
                    Aposta.EnviarLog(0,logsenvio[i],Req.Nsu2);
                else
                    Aposta.EnviarLog(resp, logsenvio[i], Req.Nsu2);
            }
        }
        /// <summary>
        /// Posts the request. When the call fails before a response, it offers to retry with the
        /// same request or to give up, which logs and resets the bet. When it fails after a
        /// response, no retry is offered, because the bet is already registered.
        /// </summary>
        async Task EnviarRequisicaoCore(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada, string hashaposta, EmitirSuperRifaReq Req, bool retry)
        {
            // Becomes true as soon as the server answers. It separates "not sent" from failures in
            // the later printing or storage steps.
            bool enviada = false;
            try
            {
                if (retry)
                    act.ShowProgressDialog("Enviando a Aposta",true);
                if (logsenvio.Count>0)
                {
                    logsenvio.Add("Nova tentativa de envio da aposta para o servidor");
                }
                EmitirSuperRifaResp Resp = await (Contexto.Ctx.RestClient.Post<EmitirSuperRifaReq, EmitirSuperRifaResp>("api/v1/root/aposta/emitir/SuperRifa", Req, true));
                enviada = true;
                Aposta.Ocupado = false;
                if (logsenvio.Count>0)
                {
                    logsenvio.Add("Resposta do servidor agora chegou no tablet ok");
                    EnviarLogsEnvio(Req, Resp);
                }
                // For an authorized repeat, logs against the new response and against a previously
                // stored response. Failures here only raise a toast and do not stop the flow.
                if (apostaigualautorizada)
                {
                    try
                    {
                        Aposta.EnviarLog(Resp, "Aposta igual a anterior confirmada p/agente [igualant:sim]");
                        var uimar = Utils.DeserializeFromString<EmitirSuperRifaResp>(Contexto.Ctx.ConfigApp.Load("ultimarmresp", null));
                        Aposta.EnviarLog(uimar, "Aposta igual a posterior confirmada p/agente [igualpost:sim]");
                    }
                    catch (Exception e) { GToast.Show(e, "Logando Igual Autorizada", true); }
                }
                Contexto.Ctx.ConfigApp.Save("ultimasrresp", Resp.SerializeToString());
                Contexto.Ctx.SaveTpUltDoc("sr");
                // Stored only on success, so the next send with identical content triggers the
                // duplicate confirmation.
                Contexto.Ctx.ConfigApp.Save("hashultimasr", hashaposta);
                var locs = "Localizadores:" + Environment.NewLine;
                foreach (var det in Resp.Detalhes)
                {
                    locs += (det.Localizador.GetMascaraLocalizador()) + Environment.NewLine;
                }
                GToast.Show("Aposta: " + locs + Environment.NewLine + "Sld Disp:" + Resp.SaldoLimite.ToString("n2"), true);
                // The screen is reset before the slip is routed. Rs holds everything
                // DirecionarSlip needs.
                ResetAposta(Req);
                await DirecionarSlip(act, Resp, false, "");
                act.HideProgressDialog();
                // Uses the first detail, so the response must have at least one.
                Aposta.TratarRetornoProcessamento(Resp.Detalhes[0]);
            }
            catch (Exception e)
            {
                if (enviada)
                {
                    act.HideProgressDialog();
                    Aposta.Ocupado = false;
                    GToast.Show(e, "Aposta registrada no servidor", true);
                    return;
                }

                logsenvio.Add("Houve um erro enviando a aposta para os nosso servidores." + e.Message + " " + e.StackTrace);
                act.HideProgressDialog();
                Aposta.Ocupado = false;
                GDialog.ShowOptions(act, "Houve um erro enviando a aposta para os nosso servidores." + Environment.NewLine+ Environment.NewLine+e.Message,
                    "Atenção!!!",
                    "Repetir", async () =>
                    {
                        await EnviarRequisicaoCore(act, cfgconf, apostaigualautorizada, hashaposta, Req, true);
                    },
                    "Desistir\nExcluir Jogo", () =>
                    {
                        if (logsenvio.Count > 0)
                        {
                            logsenvio.Add("Usuario desistiu de enviar aposta ao servidor[cancnsu:ok]");
                            EnviarLogsEnvio(Req, null);
                        }
                        ResetAposta(Req);
                    });
            }
        }
        /// <summary>
        /// Resets only through the attached screen. Without one, the current selection remains.
        /// </summary>
        void ResetAposta(EmitirSuperRifaReq Req)
        {
            if (SuperRifaAct != null)
            {
                SuperRifaAct.EmitirAposta();
            }
        }
        /// <summary>
        /// Chooses the output from the first detail's destination and does nothing for other
        /// values. Static, so it can be called with any stored response, for example to reprint.
        /// </summary>
        public static async Task DirecionarSlip(GActivity act, EmitirSuperRifaResp rs, Boolean reimprimindo, string motivo)
        {
            if (rs.Detalhes[0].DestinoSlip == BelroVan.Pcl.Dto.Aposta.ENDestinoSlip.Impressao)
            {
                await Imprimir(act, rs, reimprimindo, "");
            }
            else if (rs.Detalhes[0].DestinoSlip == BelroVan.Pcl.Dto.Aposta.ENDestinoSlip.CompartilhamentoImagem)
            {
                await CompartilharImagem(act, rs, reimprimindo, "");
            }
            else if (rs.Detalhes[0].DestinoSlip == BelroVan.Pcl.Dto.Aposta.ENDestinoSlip.CompartilhamentoLink)
            {
                // Shares all bet IDs along with one text block per detail: the draw date as dd/MM
                // HH:mm, then its query URL.
                await Aposta.CompartilharLinkx(act, rs.Detalhes.Select(e => e.ApostaId).ToList(),"Super Show\n"+string.Join("",rs.Detalhes.Select(e=>"Extração em " + e.ExtracaoData.ToString("dd/MM HH:mm")+"\n "+e.UrlConsulta+"\n\n").ToList()),reimprimindo,"");
            }
        }
        /// <summary>
        /// Each retry passes reimprimindo true, so later log entries say "Recompartilhamento".
        /// </summary>
        static async Task CompartilharImagem(GActivity act, EmitirSuperRifaResp rs, Boolean reimprimindo, string motivo)
        {
            string log = (reimprimindo ? "Recompartilhamento" : "Compartilhamento") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {
                GToast.Show("Baixando imagens...");
                Aposta.EnviarLog(rs, log + " [selecionou compartilhar imagem]");
                // Keyed by bet ID. Dictionary.Add throws on a repeated ID, which lands in the
                // error dialog.
                var lurls = new Dictionary<string, string>();
                foreach (var r in rs.Detalhes)
                {
                    lurls.Add(r.ApostaId.ToString(), "api/v1/resources/apostas/" + r.ApostaId + "/png");
                }
                await Utils.ShareImagesx(act, lurls, "Apostas");

                Aposta.EnviarLog(rs, log + " [fin:ok]");
                act.HideProgressDialog();
            }
            catch (Exception e)
            {
                Aposta.EnviarLog(rs, log + " [err:erro compartilhando]");
                act.HideProgressDialog();
                Utils.Nada(e);
                GDialog.ShowOptions(act, "Erro Compartilhando Aposta","PLAY bet",
                    "Repetir", async () =>
                    {
                        act.ShowProgressDialog("Compartilhando a Aposta",true);
                        await CompartilharImagem(act,rs, true, motivo);
                    },
                    "Desistir",()=>
                    {
                        Aposta.EnviarLog(rs, log + " [fin:desistiu]");
                    });
            }
        }
        /// <summary>
        /// Prints every detail's slip in order. A failure anywhere logs the error and offers to
        /// retry the whole print as a reprint.
        /// </summary>
        static async Task Imprimir(GActivity act, EmitirSuperRifaResp rs, Boolean reimprimindo, string motivo)
        {
            string log = (reimprimindo ? "Reimpressão" : "Impressão") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {                
                GToast.Show("Imprimindo...");
                foreach (var r in rs.Detalhes)
                {
                    // Feed values depend on whether a detail shares the first or last detail's
                    // draw. For draws A, B, C the pairs are A (-1, 0), B (1, 0) and C (1, -1).
                    // Details of one draw get the same pair.
                    int linfeed = (r.ExtracaoId == rs.Detalhes.First().ExtracaoId) ? -1 : 1;
                    int lfeed = (r.ExtracaoId == rs.Detalhes.Last().ExtracaoId) ? -1 : 0;
                    await GPrinter.Criar("").Imprimir(r.Slip.Script ,false,reimprimindo,linfeed,lfeed);
                }
                Aposta.EnviarLog(rs, log + " [fin:ok]");
                act.HideProgressDialog();
            }
            catch (Exception e)
            {
                Aposta.EnviarLog(rs, log + " [err:erro imp]");
                act.HideProgressDialog();
                Utils.Nada(e);
                GDialog.ShowOptions(act, "Erro Imprimindo Aposta", "PLAY bet", "Repetir", async () =>{
                    act.ShowProgressDialog("Imprimindo a Aposta",true);
                    await Imprimir(act,rs, true, motivo);
                 },
                "Desistir",()=>{ Aposta.EnviarLog(rs, log + " [fin:desistiu]"); });
            }
        }

    }
}
