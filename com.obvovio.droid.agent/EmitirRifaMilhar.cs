/*
 * Holds the four-digit raffle bet being composed on an Android screen: the chosen numbers, the
 * selected draws, the prize-position tokens and the cash value per number. Each selection method
 * changes these lists, refreshes the screen's adapters and then calls Calcular, which derives
 * commission, net value, quoted prize and total to pay, writes them to the views and raises
 * CalculoChanged. Sending runs through SolicitarConfirmacaox, then EnviarRequisicao, which builds,
 * validates and duplicate-checks the request, then EnviarRequisicaoCore, which posts it, persists
 * the result, marks the numbers unavailable, resets the screen and routes the slip. Several
 * methods read the static EmitirRifaMilharAct.Currentx, so that screen must exist before any of
 * them run. Shared state also lives in Contexto.Ctx and in the static Aposta.Ocupado flag.
 */
using Android.Content;
using Android.Graphics;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.Aposta;
using static BelroVan.Pcl.Dto.TipoAposta;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Android.App;
using static BelroVan.Pcl.Dto.Impressora;

namespace com.obvovio.droid.agent
{
    public class EmitirRifaMilhar
    {
        /// <summary>
        /// Screen whose views and adapters this class writes to; most writes check it for null
        /// first, but the constructor uses it directly.
        /// </summary>
        private EmitirRifaMilharAct RifaMilharAct;

        /// <summary>
        /// Copied unchanged into the request's Origem when sending.
        /// </summary>
        public ENOrigem Origem;
        /// <summary>
        /// Value per number entered by the agent; Calcular copies it into VlApostaBruta, and
        /// SetValorEspecie persists it under "rmvl".
        /// </summary>
        public decimal VlRecebido;

        /// <summary>
        /// The fields from here to VlAPagar are filled by Calcular and copied one to one into the
        /// request.
        /// </summary>
        public int QtJogo;
        public decimal VlApostaBruta;
        public decimal VlComissaoColocacao;
        /// <summary>
        /// Calcular never sets this; EnviarRequisicao loads it from the confirmation's service
        /// cost, and Calcular subtracts it from the net value.
        /// </summary>
        public decimal VlRepasse;
        public decimal VlApostaLiquida;
        public decimal TxPremioCotado;
        public decimal VlPremioCotado;
        public decimal VlPremioMaximo;
        public decimal VlAPagar;

        /// <summary>
        /// Reference loaded by Recuperar; a send whose reference still equals it skips the server
        /// check for an existing reference.
        /// </summary>
        private string referenciarecuperada = "";

        /// <summary>
        /// Prize-position tokens such as "1" or "1a5", the same strings placed in the buttons' Tag;
        /// SelecionarCorrida never removes the last one.
        /// </summary>
        public List<string> Corridas = new List<string>();
        /// <summary>
        /// May hold the same number more than once, through SelecionarMilharDouble or
        /// SetSurpresinhas; every adding method stops at 50 entries.
        /// </summary>
        public List<int> Milhares = new List<int>();//0->9999
        /// <summary>
        /// Selected draws, matched by EI rather than by reference; SelecionarExtracao never removes
        /// the last one.
        /// </summary>
        public List<ExtracaoWorkForceAux> Extracoes = new List<ExtracaoWorkForceAux>();
        /// <summary>
        /// Order matters: SelecionarExtracao runs while Corridas is still empty, so its corrida
        /// check has nothing to test, and "1" is added afterwards against the chosen draw. The
        /// first entry of ExtracoesRifaMilhar() must exist, and Currentx must already be set.
        /// </summary>
        public EmitirRifaMilhar(EmitirRifaMilharAct act)
        {
            RifaMilharAct = act;
            RifaMilharAct.tvcliente.Text = "";
            Milhares.Clear();
            SetValorEspecie(GetVlRecebidoDefault());
            SelecionarExtracao(Contexto.Ctx.ExtracoesRifaMilhar()[0]);
            Corridas.Clear();
            SelecionarCorrida("1");
            Calcular();
        }

        /// <summary>
        /// Restores only the numbers, the reference and the value; draws and corridas keep their
        /// current selection. The numbers pass through SelecionarMilharDouble, so repeats survive,
        /// and for agency groups that method ignores every call, so no numbers come back.
        /// </summary>
        public void Recuperar(RecuperarApostaReq r, RecuperarApostaRespDetalhe d)
        {
            // An empty reference leaves the client text as it is and keeps the earlier recovered
            // reference.
            if (r.Referencia != "")
            {
                RifaMilharAct.tvcliente.Text = r.Referencia;
                referenciarecuperada = r.Referencia;
            }
            Milhares.Clear();
            foreach (int v in d.RifaMilhar.Selecoes)
            {
                SelecionarMilharDouble(v);
            }
            RifaMilharAct.SurpresinhasAdp.NotifyDataSetChanged();
            SetValorEspecie(d.RifaMilhar.VlApostaBruta);
            Calcular();
        }

        /// <summary>
        /// Messages gathered while a send is failing; they reach the server only after at least one
        /// failure has been recorded since EnviarRequisicao cleared the list.
        /// </summary>
        private List<string> logsenvio = new List<string>();

        /// <summary>
        /// Toggles a token. Removing the only one is ignored. A newly added token is rolled back if
        /// any selected draw cannot take it. Buttons and totals are refreshed in every case except
        /// the ignored removal.
        /// </summary>
        public void SelecionarCorrida(string c)
        {
            if (Corridas.Contains(c))
            {
                if (Corridas.Count == 1)
                {
                    return;
                }
                Corridas.Remove(c);
            }
            else
            {
                Corridas.Add(c);
                if (!Contexto.Ctx.ValidarCorridaDisponivelEmTodasAsExtracoes(Extracoes, c))
                {
                    Corridas.Remove(c);
                }
            }
            RefreshCorridas();
            Calcular();
        }

        public void RefreshCorridas()
        {
            // mc is the highest Qtc over all raffle draws, not just the selected ones. Max throws
            // if that list is empty.
            int mc = Contexto.Ctx.ExtracoesRifaMilhar().Max(e => e.Qtc);
            RefreshCorridaButtom(EmitirRifaMilharAct.Currentx.bt1corridas, "1", "1º", true);
            // With mc = 5 the second button shows "1º ao 5º", and the third stays hidden because
            // it would repeat "1a5". With mc = 7 the third button shows token "1a7" and label "1º
            // ao 7º".
            RefreshCorridaButtom(EmitirRifaMilharAct.Currentx.bt1a5corridas, "1a5", "1º ao 5º", mc > 4);
            RefreshCorridaButtom(EmitirRifaMilharAct.Currentx.bt1axcorridas, $"1a{mc}", $"1º ao {mc}º", mc > 5);
        }

        public void RefreshCorridaButtom(Button b, string corrida, string label, bool visible)
        {
            // Invisible keeps the button's space in the layout; hidden buttons keep their old text
            // and tag.
            b.Visibility = visible ? ViewStates.Visible : ViewStates.Invisible;
            if (visible)
            {
                b.SetBackgroundResource(Corridas.Contains(corrida) ? Resource.Drawable.rounded_bt_corrida_selected : Resource.Drawable.rounded_bt_corrida);
                b.SetTextColor(Corridas.Contains(corrida) ? EmitirRifaMilharAct.CorForeSelecionada : EmitirRifaMilharAct.CorForeNaoSelecionada);
                b.Text = label;
                // The tag carries the token that matches the entries in Corridas.
                b.Tag = corrida;
            }
        }

        public void SetValorEspecie(decimal vl)
        {
            VlRecebido = vl;
            // Saved so that GetVlRecebidoDefault can restore it the next time the screen opens,
            // for agency groups.
            Contexto.Ctx.ConfigApp.Save($"rmvl", vl, true);
            Calcular();
        }
        /// <summary>
        /// Agency groups reuse the last value saved under "rmvl", which is 0 if nothing was saved;
        /// all others start at the table's minimum bet.
        /// </summary>
        public decimal GetVlRecebidoDefault()
        {
            if (Contexto.Ctx.isGrupoRifaAgencia)
            {
                return Contexto.Ctx.ConfigApp.Load("rmvl", decimal.Zero, true);
            }
            return Contexto.Ctx.PadraoAgenteLogado.TabelaRifaMilhar.VlApostaMinima;
        }

        /// <summary>
        /// Toggles a number. List.Remove drops only the first occurrence, so a number present twice
        /// needs two taps to clear. Adding requires fewer than 50 entries and availability in every
        /// selected draw; otherwise a toast explains the refusal.
        /// </summary>
        public void SelecionarMilhar(int d)
        {
            if (ContemMilhar(d))
            {
                Milhares.Remove(d);
            }
            else if (Milhares.Count < 50 && NumeroDisponivelEmTodasAsExtracoes(d))
            {
                Milhares.Add(d);
            }
            if (RifaMilharAct != null)
            { 
                RifaMilharAct.MilharesAdp.RefreshNumeros(true);
                RifaMilharAct.MilharesAdp.NotifyDataSetChanged();
            }
            Calcular();
        }

        public bool ContemMilhar(int d)
        {
            return Milhares.Contains(d);
        }

        /// <summary>
        /// Adds without checking whether the number is already present, so repeats are kept. For
        /// agency groups it returns at once, with no refresh and no recalculation.
        /// </summary>
        public void SelecionarMilharDouble(int d)
        {
            if (Contexto.Ctx.isGrupoRifaAgencia)
            {
                return;
            }
            if (Milhares.Count < 50 && NumeroDisponivelEmTodasAsExtracoes(d))
            {
                Milhares.Add(d);
            }
            if (RifaMilharAct != null)
            {
                RifaMilharAct.MilharesAdp.RefreshNumeros(true);
                RifaMilharAct.MilharesAdp.NotifyDataSetChanged();
            }
            Calcular();
        }

        /// <summary>
        /// Does not call Calcular, so the derived totals keep their old values until the next
        /// recalculation.
        /// </summary>
        public void ClearMilhares()
        {
            Milhares.Clear();
            if (RifaMilharAct != null)
            {
                RifaMilharAct.MilharesAdp.RefreshNumeros(true);
                RifaMilharAct.MilharesAdp.NotifyDataSetChanged();
            }
        }

        /// <summary>
        /// Stops at the first selected draw whose blocked list contains the number, shows a toast
        /// naming that draw's date and returns false. With no draws selected it returns true.
        /// </summary>
        public bool NumeroDisponivelEmTodasAsExtracoes(int numero)
        {
            foreach (ExtracaoWorkForceAux ex in Extracoes)
            {
                List<int> indisponiveis = Contexto.Ctx.GetRifaJBNumerosIndisponiveis(ENTipo.RM, ex.EI);
                if (indisponiveis.Contains(numero))
                {
                    GToast.Show($"Número {numero} - não disponível na extração {ex.DL.ToString("dd/MM HH:mm")}", true);
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Fills qtd random numbers from 1 to 9999. Zero is never drawn. For agency raffle groups
        /// each pick is redrawn until it is new and available in every selected draw; picking stops
        /// once no such number is left. Other groups may get duplicates or blocked numbers. Beyond
        /// 50, extra picks are dropped.
        /// </summary>
        public void SetSurpresinhas(int qtd)
        {
            Milhares.Clear();
            for (int i = 1; i <= qtd; i++)
            {
                int d = 0;
                if (Contexto.Ctx.isGrupoRifaAgencia)
                {
                    // Builds the pool of numbers 1..9999 not yet chosen and not blocked in any
                    // selected draw. If the pool is empty, picking stops, so the redraw loop below
                    // always has a number it can reach.
                    if (!Enumerable.Range(1, 9999).Except(Milhares).Except(Extracoes.SelectMany(ex => Contexto.Ctx.GetRifaJBNumerosIndisponiveis(ENTipo.RM, ex.EI))).Any())
                        break;
                    do
                    {
                        d = Contexto.Ctx.Rnd.Next(1, 10000);
                    }
                    while (ContemMilhar(d) || !NumeroDisponivelEmTodasAsExtracoes(d));
                }
                else
                {
                    d = Contexto.Ctx.Rnd.Next(1, 10000);
                }
                if (Milhares.Count < 50)
                {
                    Milhares.Add(d);
                }
            }
            // Uses the static current screen rather than RifaMilharAct, without a null check.
            EmitirRifaMilharAct.Currentx.SurpresinhasAdp.NotifyDataSetChanged();
            // The toast lists the numbers sorted ascending, without zero padding.
            GToast.Show("Milhares:" + string.Join(",", Milhares.OrderBy(e => e).ToList()), true, ToastLength.Long);
            if (RifaMilharAct != null)
            {
                RifaMilharAct.MilharesAdp.RefreshNumeros(true);
                RifaMilharAct.MilharesAdp.NotifyDataSetChanged();
            }
            Calcular();
        }

        /// <summary>
        /// Counts the occurrences of d; for example, with [12, 12, 7] it returns 2 for 12. This
        /// matters because repeats are allowed.
        /// </summary>
        public int QuantidadeMilhar(int d)
        {
            return Milhares.Where(x => x == d).Count();
        }

        /// <summary>
        /// Toggles a draw by EI. Removing the only one is ignored. A newly added draw is rolled
        /// back if any chosen number is blocked in it, or if any current token is unavailable
        /// there. If both checks fail, the second Remove finds nothing and just returns false.
        /// </summary>
        public void SelecionarExtracao(ExtracaoWorkForceAux e)
        {
            if (ContemExtracao(e))
            {
                if (Extracoes.Count == 1)
                {
                    return;
                }
                // The stored instance is found by EI because e may be a different object for the
                // same draw.
                Extracoes.Remove(Extracoes.FirstOrDefault(x => x.EI == e.EI));
                EmitirRifaMilharAct.Currentx.MilharesAdp.RefreshNumeros(true);
            }
            else
            {
                Extracoes.Add(e);
                if (!Contexto.Ctx.ValidarNumerosDisponiveisEmTodasAsExtracoes(ENTipo.RM, Extracoes, Milhares))
                {
                    Extracoes.Remove(e);
                }
                foreach (string c in Corridas)
                {
                    if (!Contexto.Ctx.ValidarCorridaDisponivelEmTodasAsExtracoes(Extracoes, c))
                    {
                        Extracoes.Remove(e);
                    }
                }
            }
            EmitirRifaMilharAct.Currentx.MilharesAdp.RefreshNumeros(true);
            if (RifaMilharAct != null)
            {
                RifaMilharAct.ExtracoesAdp.NotifyDataSetChanged();
            }
            Calcular();
        }

        public bool ContemExtracao(ExtracaoWorkForceAux e)
        {
            return Extracoes.FirstOrDefault(x => x.EI == e.EI) != null;
        }

        //****************************************************************************************** calcular
        public delegate void CalculoChangedEventHandler(Object sender, EventArgs v);

        /// <summary>
        /// Raised only at the end of a successful Calcular with an agent logged in; it is not
        /// raised when there is no agent or when an exception occurs.
        /// </summary>
        public event CalculoChangedEventHandler CalculoChanged;

        /// <summary>
        /// Per-number values and the total are derived here. Example: fixed commission 0.50, rate
        /// 10%, value 2.00, VlRepasse 0: commission = 0.50 + 0.20 = 0.70, net = 1.30. With FtPremio
        /// 1000, the prize is 1300.00 and the rate is 1000.00. For 2 draws, 3 numbers and 1 token,
        /// the total to pay is 2 × 2.00 × 3 × 1 = 12.00.
        /// </summary>
        public void Calcular()
        {
            // The stage marker is appended to any error toast in the catch below.
            string etapa = "a";
            try
            {
                if (RifaMilharAct != null)
                {
                    // Set before the agent check so that the finish button is hidden even on the
                    // early return; AtualizarUi later repeats this and also checks Aposta.Ocupado.
                    RifaMilharAct.ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Milhares.Count > 0 && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRRM_WF"));
                }
                // Without an agent, the derived fields keep their previous values and only the
                // views are rewritten.
                if (!Contexto.Ctx.HasAgente)
                {
                    AtualizarUi();
                    return;
                }
                PadraoAgenteWorkForce padrao = Contexto.Ctx.PadraoAgenteLogado;
                //** qt jogo
                QtJogo = Milhares.Count;
                if (RifaMilharAct != null)
                {
                    RifaMilharAct.tvfaixa.Text = Milhares.Count.ToString("00");//apenas visual
                }
                VlApostaBruta = VlRecebido;
                VlComissaoColocacao = padrao.VlComissaoColocacao + Math.Round(VlApostaBruta * padrao.TxComissaoColocacao / 100, 2);
                VlApostaLiquida = VlApostaBruta - VlComissaoColocacao - VlRepasse;
                VlPremioCotado = Math.Round(VlApostaLiquida * Convert.ToDecimal(Contexto.Ctx.PadraoAgenteLogado.TabelaRifaMilhar.FtPremio), 2);
                // The zero check avoids a division by zero when commission and transfer use up the
                // whole value.
                TxPremioCotado = VlApostaLiquida == 0 ? 0 : Math.Round(VlPremioCotado / VlApostaLiquida, 2);
                VlPremioMaximo = VlPremioCotado;
                VlAPagar = Extracoes.Count * VlApostaBruta * Milhares.Count * Corridas.Count;
                AtualizarUi();
                if (CalculoChanged != null)
                {
                    CalculoChanged(this, new EventArgs());
                }
            }
            catch (Exception er)
            {
                GToast.Show(er.Message + " " + etapa, true);
            }
        }

        /// <summary>
        /// Hides the delete and finish buttons while Aposta.Ocupado is set, so a bet being sent
        /// cannot be changed or sent a second time.
        /// </summary>
        private void AtualizarUi()
        {
            if (RifaMilharAct != null)
            {
                RifaMilharAct.tvvaloraposta.Text = "R$ " + VlApostaBruta.ToString("#,##0.00");
                RifaMilharAct.tvpremio.Text = "R$ " + VlPremioMaximo.ToString("#,##0.00");
                RifaMilharAct.tvvalorapagar.Text = "R$ " + VlAPagar.ToString("#,##0.00");

                RifaMilharAct.ivexcluir.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(QtJogo > 0 && !Aposta.Ocupado);
                RifaMilharAct.ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(!Aposta.Ocupado && Milhares.Count > 0 && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRRM_WF"));
                RifaMilharAct.gvmilhares.Visibility = ViewStates.Visible;
            }

        }

        //# validação da aposta ***
        public void Validar(EmitirRifaMilharReq r)
        {
            // The value comes from the request, but the number count comes from this instance's
            // list; the count must be 1 to 50.
            ValidarValor(r.VlApostaBruta, true);
            if (Milhares.Count == 0 || Milhares.Count > 50)
            {
                throw new Exception("Qtd Milhares Inválida !!!");
            }
        }

        /// <summary>
        /// Only the first failing rule is reported. Example: minimum 1.00, step 0.50. For 2.25 the
        /// gap is 1.25, which is 2.5 steps; Convert.ToInt32 rounds 2.5 to 2, the values differ, and
        /// the bet is invalid. For 2.50 the gap is exactly 3 steps, which is valid. A step of 0
        /// skips this check.
        /// </summary>
        public bool ValidarValor(decimal vl, bool throwError = false)
        {
            string erro = "";
            if (vl < Contexto.Ctx.PadraoAgenteLogado.TabelaRifaMilhar.VlApostaMinima)
            {
                erro = "Vl Aposta Mínima: " + Contexto.Ctx.PadraoAgenteLogado.TabelaRifaMilhar.VlApostaMinima.ToString("n2");
            }
            else if (vl > Contexto.Ctx.PadraoAgenteLogado.TabelaRifaMilhar.VlApostaMaxima)
            {
                erro = "Vl Aposta Máxima: " + Contexto.Ctx.PadraoAgenteLogado.TabelaRifaMilhar.VlApostaMaxima.ToString("n2");
            }
            else if (Contexto.Ctx.PadraoAgenteLogado.TabelaRifaMilhar.VlIncremento > 0)
            {
                decimal difmin = vl - Contexto.Ctx.PadraoAgenteLogado.TabelaRifaMilhar.VlApostaMinima;
                decimal multiplo_incremento = difmin / Contexto.Ctx.PadraoAgenteLogado.TabelaRifaMilhar.VlIncremento;
                if (multiplo_incremento != Convert.ToInt32(multiplo_incremento))
                {
                    erro = "Vl Aposta Inválido";
                }
            }
            if (erro == "")
            {
                return true;
            }
            else if (throwError)
            {
                throw new Exception(erro);
            }
            return false;
        }

        //********************************************************  Enviar Resquest
        public string GetResumo()
        {
            // The wording changes when more than one number is chosen, because the value then
            // applies to each number.
            string ret = "Valor " + (Milhares.Count > 1 ? "p/" : " da") + " Aposta: " + VlApostaBruta.ToString("n2");
            ret += Environment.NewLine + "Qtd Milhares: " + QtJogo.ToString("00");
            if (Corridas.Count > 1)
            {
                ret += Environment.NewLine + "Qtd Prêmios: " + Corridas.Count.ToString("00");
            }
            if (Extracoes.Count > 1)
            {
                ret += Environment.NewLine + "Qtd.Extrações: " + Extracoes.Count.ToString();
            }
            ret += Environment.NewLine + "VALOR A PAGAR: " + VlAPagar.ToString("#,##0.00") + Environment.NewLine;
            string txt = "Prêmios: " + string.Join(",", Corridas) + Environment.NewLine;
            // txt already holds the prize line, so it is never empty and every number gets a
            // leading space; numbers are zero padded, so 7 prints as "0007".
            foreach (int d in Milhares.OrderBy(X => X).ToList())
            {
                if (txt == "")
                {
                    txt += d.ToString("0000");
                }
                else
                {
                    txt += " " + d.ToString("0000");
                }
            }
            ret += Environment.NewLine + "Aposta: " + Environment.NewLine + txt + Environment.NewLine;
            return ret;
        }

        /// <summary>
        /// Passes the summary, the value and the table's confirmation threshold to the shared
        /// confirmation flow; once confirmed, the bet is sent with the duplicate flag false.
        /// </summary>
        public void SolicitarConfirmacaox(GActivity act)
        {
            Aposta.SolicitarConfirmacaox(ENTipo.RM, act, GetResumo(), VlApostaBruta, Contexto.Ctx.PadraoAgenteLogado.TabelaRifaMilhar.VlApostaAConfirmar, async (c) => {
                await EnviarRequisicao(act, c, false);
            }, "Enviando a Aposta");
        }

        public async Task EnviarRequisicao(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada)
        {
            try
            {
                // Recalculates when there is a service cost, or when a cost from an earlier
                // attempt must be cleared. For example, a previous 1.00 with a current cost of 0
                // resets VlRepasse to 0.
                if (cfgconf.GetCustoServicos() > decimal.Zero || VlRepasse != 0)
                {
                    VlRepasse = cfgconf.GetCustoServicos();
                    Calcular();
                }

                EmitirRifaMilharReq Req = new EmitirRifaMilharReq();
                Req.Origem = Origem;
                if (Contexto.Ctx.ModoOperacao == ENModoOperacao.Treinamento)
                {
                    GToast.Show("Aposta Em MODO TREINAMENTO", false);
                }
                if (cfgconf.DestinoSlip == ENDestinoSlip.Impressao)
                {
                    GToast.Show("Testando Impressora...", true);
                    // The printer connection is tested before contacting the server, so a printer
                    // failure ends in the catch before anything is posted.
                    await GPrinter.Criar("").TesteConexaoz();
                    Req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
                }
                else
                {
                    Req.ModeloImpressora = ENModelo.Nenhuma;
                }
                GToast.Show("Testando Internet...", true);
                if (!Utils.isOnline())
                {
                    throw new Exception("Internet Disponível?");
                }
                Req.Localizacao = Utils.CriarLocalizacao();
                Req.ClienteId = 0;

                Req.AgenciaId = Contexto.Ctx.AuthResp.ConfigsAgente.Agencia.AgenciaId;
                Req.AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                
                Req.Observacao = "";

                Req.ModoOperacao = Contexto.Ctx.ModoOperacao;
                Req.TipoApostaId = ENTipo.RM;
                Req.DestinoSlip = cfgconf.DestinoSlip;
                if (RifaMilharAct != null)
                {
                    Req.Referencia = RifaMilharAct.tvcliente.Text;
                }
                Req.VlRecebido = VlRecebido;
                Req.FinalizadoraId = Finalizadora.FinalizadoraIdEspecie;//aposta sempre paga em especie
                Req.Processamento = cfgconf.GetProcessamento();
                Req.VersaoJogo = "1";

                Req.QtJogo = QtJogo;
                Req.VlApostaBruta = VlApostaBruta;
                Req.VlComissaoColocacao = VlComissaoColocacao;
                Req.VlRepasse = VlRepasse;
                Req.VlApostaLiquida = VlApostaLiquida;
                Req.TxPremioCotado = TxPremioCotado;
                Req.VlPremioCotado = VlPremioCotado;
                Req.VlPremioMaximo = VlPremioMaximo;

                Req.Corridas = string.Join(",", Corridas);
                Req.Selecoes = Milhares.OrderBy(x => x).ToList();
                Req.Extracoes = new List<long>();
                Req.Extracoes.AddRange(Extracoes.Select((x) => x.EI));

                Req.Telefone = cfgconf.NumeroTelefone;

                // A new reference containing "..." is checked on the server, and the send stops if
                // that reference already exists.
                if (Req.Referencia.Contains("...") && referenciarecuperada != Req.Referencia)
                {
                    if (await Aposta.ReferenciaExiste(Req.Referencia, ENTipo.RM))
                    {
                        throw new Exception("Cliente...Perfil Já Existe!!!");
                    }
                }
                Validar(Req);
                // The request hash is compared with the hash of the last successful send, saved at
                // the end of EnviarRequisicaoCore. A match asks the agent to confirm. A confirmed
                // resend reruns this whole method with the flag true, which rebuilds the request
                // from the current state and tags Processamento.
                string hashaposta = Extensions.GetMD5DuplicidadeHash(Req);
                GToast.Show(hashaposta + "<>" + Contexto.Ctx.ConfigApp.Load("hashultimarm", "", true), true);
                if (Contexto.Ctx.ConfigApp.Load("hashultimarm", "", true) == hashaposta)
                {
                    if (apostaigualautorizada)
                    {
                        Req.Processamento += "#igualaut#";
                    }
                    else
                    {
                        // The busy flag and the progress dialog are cleared before asking, because
                        // this attempt ends here whatever the agent answers.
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
                // The last-document type is cleared before posting and set to "rm" only after
                // success. Nsu2 is taken once, and retries reuse the same request, so they carry
                // the same value.
                Contexto.Ctx.SaveTpUltDoc("");
                Req.Nsu2 = Contexto.Ctx.GetNsuNow();
                logsenvio.Clear();
                await EnviarRequisicaoCore(act, cfgconf, apostaigualautorizada, hashaposta, Req, false);
            }
            catch (Exception er)
            {
                act.HideProgressDialog();
                Aposta.Ocupado = false;
                GDialog.ShowErrorx(act, er, "Falha Enviando a Aposta");
            }
        }

        /// <summary>
        /// Sends the gathered messages newest first; with no response, the logs are sent against id
        /// 0.
        /// </summary>
        private void EnviarLogsEnvio(EmitirRifaMilharReq Req, EmitirRifaMilharResp resp)
        {
            for (int i = logsenvio.Count - 1; i >= 0; i--)
            {
                if (resp == null)
                {
                    Aposta.EnviarLog(0L, logsenvio[i], Req.Nsu2);
                }
                else
                {
                    Aposta.EnviarLog(resp, logsenvio[i], Req.Nsu2);
                }
            }
        }

        /// <summary>
        /// enviada separates failures that happen after the server has accepted the bet. Those only
        /// show a toast and offer no retry, so the bet is never posted twice from that path.
        /// </summary>
        private async Task EnviarRequisicaoCore(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada, string hashaposta, EmitirRifaMilharReq Req, bool retry)
        {
            bool enviada = false;
            try
            {
                // A retry reopens the progress dialog, which the failure path had closed.
                if (retry)
                {
                    act.ShowProgressDialog("Enviando a Aposta");
                }
                if (logsenvio.Count > 0)
                {
                    logsenvio.Add("Nova tentativa de envio da aposta para o servidor");
                }
                EmitirRifaMilharResp Resp = await Contexto.Ctx.RestClient.Post<EmitirRifaMilharReq, EmitirRifaMilharResp>("api/v1/root/aposta/emitir/RifaMilhar", Req, true);
                enviada = true;
                Aposta.Ocupado = false;
                if (logsenvio.Count > 0)
                {
                    logsenvio.Add("Resposta do servidor agora chegou no tablet ok");
                    EnviarLogsEnvio(Req, Resp);
                }
                // Confirmed duplicates are logged against both this response and the previous one;
                // a logging failure is only toasted.
                if (apostaigualautorizada)
                {
                    try
                    {
                        Aposta.EnviarLog(Resp, "Aposta igual a anterior confirmada p/agente [igualant:sim]");
                        // The previous response must be read before it is overwritten below with
                        // the current one.
                        EmitirRifaMilharResp ltima = Utils.DeserializeFromString<EmitirRifaMilharResp>(Contexto.Ctx.ConfigApp.Load("ultimarmresp", (string)null, true));
                        Aposta.EnviarLog(ltima, "Aposta igual a posterior confirmada p/agente [igualpost:sim]");
                    }
                    catch (Exception er)
                    {
                        GToast.Show(er, "Logando Igual Autorizada", true, true);
                    }
                }

                Contexto.Ctx.ConfigApp.Save("ultimarmresp", Utils.SerializeToString(Resp, Newtonsoft.Json.Formatting.None), true);
                Contexto.Ctx.SaveTpUltDoc("rm");
                Contexto.Ctx.ConfigApp.Save("hashultimarm", hashaposta, true);

                string strlocalziadores = "Localizadores:" + Environment.NewLine;
                foreach (EmitirRifaMilharRespDetalhe dd in Resp.Detalhes)
                {
                    // Marks the sent numbers as blocked in each draw of the response, so later
                    // selections on this device reject them.
                    Contexto.Ctx.AddRifaJBNumeroIndisponivel(ENTipo.RM, dd.ExtracaoId, Req.Selecoes);
                    strlocalziadores += Utils.GetMascaraLocalizador(dd.Localizador) + Environment.NewLine;
                }
                GToast.Show("Aposta: " + strlocalziadores + Environment.NewLine + "Sld Disp:" + Resp.SaldoLimite.ToString("n2"), true);
                // The screen is reset before routing the slip, so a printing or sharing failure
                // does not bring back the bet that was sent.
                ResetAposta(Req);
                await DirecionarSlip(act, Resp, false, "");
                act.HideProgressDialog();
                // Only the first detail's processing result is handled.
                Aposta.TratarRetornoProcessamento(Resp.Detalhes[0]);
            }
            catch (Exception er)
            {
                if (enviada)
                {
                    act.HideProgressDialog();
                    Aposta.Ocupado = false;
                    GToast.Show(er, "Aposta registrada no servidor", true);
                    return;
                }

                logsenvio.Add("Houve um erro enviando a aposta para os nosso servidores." + er.Message + " " + er.StackTrace);
                act.HideProgressDialog();
                Aposta.Ocupado = false;
                // "Repetir" resends the same request object, with the same hash and Nsu2.
                // "Desistir" sends the gathered logs and resets the screen.
                GDialog.ShowOptions(act, "Houve um erro enviando a aposta para os nosso servidores." + Environment.NewLine + Environment.NewLine + er.Message, "Atenção!!!", "Repetir", async () =>
                {
                    await EnviarRequisicaoCore(act, cfgconf, apostaigualautorizada, hashaposta, Req, true);
                }, "Desistir\nExcluir Jogo", () =>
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
        /// Delegates the reset to the screen's EmitirAposta.
        /// </summary>
        private void ResetAposta(EmitirRifaMilharReq Req)
        {
            if (RifaMilharAct != null)
            {
                RifaMilharAct.EmitirAposta();
            }
        }

        //************************* Direcionar Slip
        public static async Task DirecionarSlip(GActivity act, EmitirRifaMilharResp rs, bool reimprimindo, string motivo)
        {
            if (rs.Detalhes[0].DestinoSlip == ENDestinoSlip.Impressao)
            {
                await Imprimir(act, rs, reimprimindo, "");
            }
            else if (rs.Detalhes[0].DestinoSlip == ENDestinoSlip.CompartilhamentoImagem)
            {
                await CompartilharImagem(act, rs, reimprimindo, "");
            }
            else if (rs.Detalhes[0].DestinoSlip == ENDestinoSlip.CompartilhamentoLink)
            {
                // One message is built with the bet label and, for each draw, its date and lookup
                // URL.
                await Aposta.CompartilharLinkx(act, rs.Detalhes.Select(e => e.ApostaId).ToList(), Extensions.GetLabel(ENTipo.RM) + "\n" + string.Join("", rs.Detalhes.Select(e => "Extração em " + e.ExtracaoData.ToString("dd/MM HH:mm") + "\n " + e.UrlConsulta + "\n\n").ToList()), reimprimindo, "");
            }
        }

        /// <summary>
        /// One image per bet, keyed by ApostaId; a repeated id makes Dictionary.Add throw and go to
        /// the error dialog. A retry passes true, so the later log entries use the re-share label.
        /// </summary>
        private static async Task CompartilharImagem(GActivity act, EmitirRifaMilharResp rs, bool reimprimindo, string motivo)
        {
            string l = (reimprimindo ? "Recompartilhamento" : "Compartilhamento") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {
                GToast.Show("Baixando imagens...", true);
                Aposta.EnviarLog(rs, l + " [selecionou compartilhar imagem]");
                var imgurls = new Dictionary<string, string>();
                foreach (EmitirRifaMilharRespDetalhe d in rs.Detalhes)
                {
                    imgurls.Add(d.ApostaId.ToString(), $"api/v1/resources/apostas/{d.ApostaId}/png");
                }
                await Utils.ShareImagesx(act, imgurls, "Apostas", "");
                Aposta.EnviarLog(rs, l + " [fin:ok]");
                act.HideProgressDialog();
            }
            catch (Exception er)
            {
                Aposta.EnviarLog(rs, l + " [err:erro compartilhando]");
                act.HideProgressDialog();
                Utils.Nada(er);
                GDialog.ShowOptions(act, "Erro Compartilhando Aposta", "PLAY bet", "Repetir", async () =>
                {
                    act.ShowProgressDialog("Compartilhando a Aposta");
                    await CompartilharImagem(act, rs, true, motivo);
                }, "Desistir", () =>
                {
                    Aposta.EnviarLog(rs, l + " [fin:desistiu]");
                });
            }
        }

        /// <summary>
        /// The start and end arguments come from each detail's position by ExtracaoId. For draws A,
        /// B and C: A gets (-1, 0), B gets (1, 0), C gets (1, -1). A single detail gets (-1, -1).
        /// </summary>
        private static async Task Imprimir(GActivity act, EmitirRifaMilharResp rs, bool reimprimindo, string motivo)
        {
            string l = (reimprimindo ? "Reimpressão" : "Impressão") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {
                GToast.Show("Imprimindo...", true);
                foreach (EmitirRifaMilharRespDetalhe det in rs.Detalhes)
                {
                    int comecou = det.ExtracaoId == rs.Detalhes.First().ExtracaoId ? -1 : 1;
                    int terminou = det.ExtracaoId == rs.Detalhes.Last().ExtracaoId ? -1 : 0;
                    await GPrinter.Criar("").Imprimir(det.Slip.Script, false, reimprimindo, comecou, terminou);
                }
                Aposta.EnviarLog(rs, l + " [fin:ok]");
                act.HideProgressDialog();
            }
            catch (Exception er)
            {
                // On failure the error is logged and the dialog offers a retry as a reprint, or
                // giving up with a final log entry.
                Aposta.EnviarLog(rs, l + " [err:erro imp]");
                act.HideProgressDialog();
                Utils.Nada(er);
                GDialog.ShowOptions(act, "Erro Imprimindo Aposta", "PLAY bet", "Repetir", async () =>
                {
                    act.ShowProgressDialog("Imprimindo a Aposta");
                    await Imprimir(act, rs, true, motivo);
                }, "Desistir", () =>
                {
                    Aposta.EnviarLog(rs, l + " [fin:desistiu]");
                });
            }
        }

    }
}
