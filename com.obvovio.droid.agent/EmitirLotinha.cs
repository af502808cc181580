/*
 * Holds the state and pricing of a numbers-bet entry form and sends it to the server as one
 * request. The activity calls the selection methods, each of which edits the shared lists and then
 * calls Calcular, which derives every amount and refreshes the screen. Dezenasx holds one number
 * list per bet; selection methods act only on its last list, so it must never be empty while they
 * run. To send, call SolicitarConfirmacaox, which leads to EnviarRequisicao. That method builds
 * and validates the request, blocks a repeat of the last sent bet unless the agent confirms it,
 * and hands off to EnviarRequisicaoCore for posting, retrying and slip output.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Util;
using Android.Views;
using Android.Widget;
using Newtonsoft.Json;
using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.Aposta;
using static BelroVan.Pcl.Dto.Impressora;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// Form model bound to one EmitirLotinhaAct; most UI work is skipped when that reference is
    /// null, so the pricing logic still runs without a screen.
    /// </summary>
    public class EmitirLotinha
    {
        /// <summary>
        /// Every UI update below checks this for null before touching views.
        /// </summary>
        private EmitirLotinhaAct LotinhaAct;
        public ENOrigem Origem;

        public decimal VlRecebido;
        /// <summary>
        /// One inner list per bet. Last() is the bet being edited, and QtJogo and VlAPagar count
        /// every inner list.
        /// </summary>
        public List<List<int>> Dezenasx = new List<List<int>>();
        /// <summary>
        /// Supplies QtDezenas (how many numbers make a complete bet), FtPremio (the prize
        /// multiplier) and VlApostaMaxima.
        /// </summary>
        public FaixaLotinha Faixa;
        /// <summary>
        /// Numbers the user marks as preferred; GerarAleatorio places them first.
        /// SelecionarPreferida adds a number only if it is not already in the current bet.
        /// </summary>
        public List<int> Preferidas = new List<int>();
        /// <summary>
        /// Selected draws, matched by EI. SelecionarExtracao keeps at least one in the list.
        /// </summary>
        public List<ExtracaoWorkForceAux> Extracoes = new List<ExtracaoWorkForceAux>();

        /// <summary>
        /// Set by Calcular to Dezenasx.Count, the number of bets.
        /// </summary>
        public int QtJogo;    
        public decimal VlApostaBruta;
        public decimal VlComissaoColocacao;
        public decimal VlRepasse;
        public decimal VlApostaLiquida;

        public decimal TxPremioCotado;
        public decimal VlPremioCotado;
        public decimal VlPremioMaximo;

        /// <summary>
        /// Total due: draws × amount per bet × bets.
        /// </summary>
        public decimal VlAPagar;

        /// <summary>
        /// Reference loaded by Recuperar. A request reusing this same reference skips the server
        /// check for an existing reference.
        /// </summary>
        private string referenciarecuperada = "";
        /// <summary>
        /// Send-trace messages gathered from the first failed send onward; they are posted only
        /// after a retry succeeds or the user gives up.
        /// </summary>
        private List<string> logsenvio = new List<string>();

        public EmitirLotinha(EmitirLotinhaAct act)
        {
            // The empty bet list is added before SelecionarFaixa runs, because SelecionarFaixa
            // calls ClearDezenas, which reads Dezenasx.Last() and would throw on an empty list.
            LotinhaAct = act;
            LotinhaAct.tvcliente.Text = "";
            //dezenas
            this.Dezenasx.Add(new List<int>());
            //preferidas         
            this.Preferidas.Clear();
            //faixa
            this.SelecionarFaixa(Contexto.Ctx.PadraoAgenteLogado.TabelaLotinha.Faixas[0]);
            // Uses the first tier and the first draw, so Faixas and ExtracoesLotinhax must not be
            // empty.
            this.SelecionarExtracao(Contexto.Ctx.ExtracoesLotinhax[0]);
            this.Calcular();
        }

        /// <summary>
        /// Loads an earlier bet back into the form. It sets the tier, rebuilds every bet list from
        /// d.Lotinha.Selecoes and restores the amount. Any exception shows a toast with the current
        /// ind marker, which tells how far the load got.
        /// </summary>
        public void Recuperar(RecuperarApostaReq r, RecuperarApostaRespDetalhe d)
        {
            string ind = "a";
            try
            {
                // An empty reference leaves the customer field and referenciarecuperada untouched.
                if (r.Referencia != "")
                {
                    LotinhaAct.tvcliente.Text = r.Referencia;
                    this.referenciarecuperada = r.Referencia;
                }
                ind = "1";

                // If no tier has the stored FaixaSelecao, the current tier stays, and
                // SelecionarDezena then caps each rebuilt bet at that tier's size.
                var fx = Contexto.Ctx.PadraoAgenteLogado.TabelaLotinha.Faixas.FirstOrDefault(x => x.QtDezenas == d.Lotinha.FaixaSelecao);

                ind = "2";
                if (fx != null)
                {
                    this.SelecionarFaixa(fx);
                }

                ind = "3";
                // ClearDezenas must run before Dezenasx.Clear, because it needs a last list to
                // clear.
                this.ClearDezenas();
                ind = "4";
                this.Dezenasx.Clear();
                // Each stored bet gets a fresh list, and its numbers are fed through
                // SelecionarDezena. That method toggles, so a number repeated in the stored data
                // is added and then removed.
                foreach (var x in d.Lotinha.Selecoes)
                {
                    Dezenasx.Add(new List<int>());
                    foreach (var y in x)
                    {
                        this.SelecionarDezena(y);
                    }
                }
                ind = "5";


 
                // Refreshes the random-bets panel, since the bet lists were replaced without
                // SetSurpresinhas.
                this.LotinhaAct.SurpresinhasAdp.NotifyDataSetChanged();
                // SetValorEspecie recalculates as well, so the Calcular after it runs a second
                // pass over the same state.
                this.SetValorEspecie(d.Lotinha.VlApostaBruta);
                Calcular();
                ind = "6";
            }
            catch (Exception jx)
            {
                GToast.Show(jx.Message + " " + ind, true, ToastLength.Short);
            }
        }

        /// <summary>
        /// Sets the amount paid per bet (VlRecebido becomes VlApostaBruta in Calcular) and
        /// recalculates.
        /// </summary>
        public void SetValorEspecie(decimal vl)
        {
            VlRecebido = vl;
            this.Calcular();
        }

        /// <summary>
        /// Switching the tier clears the current bet, since its size may no longer fit.
        /// </summary>
        public void SelecionarFaixa(FaixaLotinha fx)
        {
            Faixa = fx;
            this.Calcular();
            // The bet count is taken before clearing. When the random-bets panel is visible, that
            // many bets are regenerated at the new tier's size.
            var antigaqtd = Dezenasx.Count;
            this.ClearDezenas();
            if (this.LotinhaAct != null)
            {
                this.LotinhaAct.FaixasAdp.NotifyDataSetChanged();              
                if (this.LotinhaAct.llsurpresinhas.Visibility == ViewStates.Visible)
                    SetSurpresinhas(antigaqtd);
            }
            this.Calcular();
        } 

        /// <summary>
        /// True when the current bet is full and d sits at its last index, which is the most
        /// recently appended number. For example, with QtDezenas 3 and [4, 9, 17], only 17 returns
        /// true. An exception, such as a null Faixa, gives false.
        /// </summary>
        public bool UltimaDezena(int d)
        {
            try
            {
            // When QtDezenas is 0 the index is -1 and throws, which the catch turns into false.
            return Dezenasx.Last().Count == Faixa.QtDezenas && Dezenasx.Last()[Faixa.QtDezenas - 1] == d;
            }
            catch (Exception)
            {
            }
            return false;
        }

        public void SelecionarPreferida(int d)
        {
            // Toggle: a preferred number is removed. A new one is added only if the current bet
            // does not already hold it.
            if (Preferidas.Contains(d))
            {
                Preferidas.Remove(d);
            } else if (!this.ContemDezena(d))
            {
                Preferidas.Add(d);
            }
            if (this.LotinhaAct != null)
            {
                LotinhaAct.DezenasAdp.NotifyDataSetChanged();
            }
        }

        /// <summary>
        /// Toggles d in the current bet only. An add is ignored once the bet holds Faixa.QtDezenas
        /// numbers, so a full bet has to lose a number before it can take another.
        /// </summary>
        public void SelecionarDezena(int d)
        {
           

            if (this.ContemDezena(d))
            {
                this.Dezenasx.Last().Remove(d);
            }
            else
            {
                if (this.Dezenasx.Last().Count < Faixa.QtDezenas)
                {
                    this.Dezenasx.Last().Add(d);
                }
            }
            if (this.LotinhaAct != null)
            {
                LotinhaAct.DezenasAdp.NotifyDataSetChanged();
            }
            this.Calcular();
        }

        /// <summary>
        /// Empties only the current bet; earlier bets in Dezenasx are kept.
        /// </summary>
        public void ClearDezenas()
        {
            this.Dezenasx.Last().Clear();
            if (this.LotinhaAct != null)
            {
                LotinhaAct.DezenasAdp.NotifyDataSetChanged();
            }
        }

        /// <summary>
        /// Fills the current bet: first with up to QtDezenas preferred numbers, then with distinct
        /// random numbers until it is full.
        /// </summary>
        public void GerarAleatorio()
        {
            this.ClearDezenas();
            // Take caps the preferred numbers at the tier size. For example, 5 preferred numbers
            // with QtDezenas 3 keeps the first 3 and draws none.
            this.Dezenasx.Last().AddRange(
                 Preferidas.Take(Faixa.QtDezenas)
                );
            // The loop ends only when the bet is full. The draw range holds 25 distinct values, so
            // completion depends on QtDezenas being at most that.
            while (true)
            {
                if (this.Dezenasx.Last().Count >= Faixa.QtDezenas)
                {
                    break;
                }
                // Random.Next's upper bound is exclusive, so r falls in 1..25.
                int r = Contexto.Ctx.Rnd.Next(1, 26);
                if (!this.ContemDezena(r))
                {
                    this.SelecionarDezena(r);
                }      
            }
            if (this.LotinhaAct != null)
            {
                LotinhaAct.DezenasAdp.NotifyDataSetChanged();
            }
            this.Calcular();
        }




        /// <summary>
        /// Rebuilds the bets of the static Currentx activity's form, not necessarily this instance.
        /// It makes qtd bets, each a new empty list filled by GerarAleatorio. With qtd 0 the list
        /// is left empty and no recalculation runs.
        /// </summary>
        public void SetSurpresinhas(int qtd)
        {
            // Clears all bets before regenerating, so the count afterwards equals qtd.
            EmitirLotinhaAct.Currentx.Aposta.Dezenasx.Clear();
            for (int i = 1; i <= qtd;i++)
            {
                EmitirLotinhaAct.Currentx.Aposta.Dezenasx.Add(new List<int>());
                EmitirLotinhaAct.Currentx.Aposta.GerarAleatorio();
            }
            EmitirLotinhaAct.Currentx.SurpresinhasAdp.NotifyDataSetChanged(); 
            EmitirLotinhaAct.Currentx.ApostasAdp.NotifyDataSetChanged();
        }

        /// <summary>
        /// Looks only at the current bet, not at earlier bets.
        /// </summary>
        public bool ContemDezena(int d)
        {
            return this.Dezenasx.Last().Contains(d);
        }

        /// <summary>
        /// Toggles a draw by EI. Deselecting the only selected draw is ignored.
        /// </summary>
        public void SelecionarExtracao(ExtracaoWorkForceAux e)
        {
            if (this.ContemExtracao(e))
            {
                if (Extracoes.Count == 1)
                {
                    return; //Deve haver pelo menos uma selecao!
                }
                // Removes the stored entry with the same EI rather than e itself, since the
                // argument can be a different object for the same draw.
                this.Extracoes.Remove(this.Extracoes.FirstOrDefault(x => x.EI == e.EI));
            }
            else
            {
                this.Extracoes.Add(e);
            }
            if (this.LotinhaAct != null)
              LotinhaAct.ExtracoesAdp.NotifyDataSetChanged();
            this.Calcular();
        }


        public bool ContemExtracao(ExtracaoWorkForceAux e)
        {
            return Extracoes.FirstOrDefault(x => x.EI == e.EI) != null;
        }



        /// <summary>
        /// Derives every amount from VlRecebido, the agent's commission settings, VlRepasse, the
        /// tier, the draw count and the bet count. It then refreshes the screen and raises
        /// CalculoChanged. Errors are shown as a toast and are not rethrown.
        /// </summary>
        public void Calcular()
        {
            string ind = "a";
            try
            {
                if (this.LotinhaAct != null)
                {
                    // The finish button needs a selected tier, a complete current bet, a logged
                    // agent and the EMITIRLOTINHA_WF permission. AtualizarUi sets it again and
                    // also requires that no send is in progress.
                    LotinhaAct.ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Faixa != null && Dezenasx.Last().Count == Faixa.QtDezenas && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRLOTINHA_WF"));
                }
                // Without an agent no amounts are recomputed; the fields keep their previous
                // values and only the UI is refreshed.
                if (!Contexto.Ctx.HasAgente)
                {
                    this.AtualizarUi();
                    return;
                }
            

                PadraoAgenteWorkForce padrao = Contexto.Ctx.PadraoAgenteLogado;

                // Counts bets rather than numbers; the label below shows the current bet's
                // progress, e.g. "03/05".
                this.QtJogo = Dezenasx.Count;
                if (LotinhaAct != null)
                  LotinhaAct.tvfaixa.Text = Dezenasx.Last().Count.ToString("00")+"/"+this.Faixa.QtDezenas.ToString("00");

                this.VlApostaBruta = this.VlRecebido;
               
                // Commission is a fixed part plus a percentage of the gross, rounded to 2 places.
                // For example, gross 10.00 with fixed 0 and rate 20 gives 2.00.
                this.VlComissaoColocacao = padrao.VlComissaoColocacao + Math.Round(this.VlApostaBruta * padrao.TxComissaoColocacao / 100, 2);                
                // Continuing the example: net = 10.00 − 2.00 − repasse 0 = 8.00.
                this.VlApostaLiquida = this.VlApostaBruta - this.VlComissaoColocacao - VlRepasse;

                // Quoted prize = net × the tier's multiplier; a multiplier of 50 gives 400.00.
                this.VlPremioCotado = Math.Round(this.VlApostaLiquida * ((decimal) this.Faixa.FtPremio), 2);
                // The rate is the prize back over net (400 / 8 = 50). A zero net gives 0, which
                // avoids dividing by zero.
                this.TxPremioCotado = this.VlApostaLiquida == 0 ? 0 : Math.Round(this.VlPremioCotado / this.VlApostaLiquida, 2);
                this.VlPremioMaximo = this.VlPremioCotado;

                // For example, 2 draws × 10.00 × 3 bets = 60.00 to pay.
                this.VlAPagar = ((decimal) this.Extracoes.Count) * this.VlApostaBruta * ((decimal) this.Dezenasx.Count);

                this.AtualizarUi();

                // Listeners run only after the UI has been updated with the new values.
                if (CalculoChanged != null)
                {
                    CalculoChanged(this, new EventArgs());
                }

            
            }
            catch (Exception jx)
            {
                GToast.Show(jx.Message + " " + ind, true, ToastLength.Short);
            }
        }

        /// <summary>
        /// Minimum from the agent's lotinha table; 0 when no agent is logged.
        /// </summary>
        public decimal VlApostaMinima()
        {
            if (!Contexto.Ctx.HasAgente)
                return 0;
            return Contexto.Ctx.PadraoAgenteLogado.TabelaLotinha.VlApostaMinima;
        }

        /// <summary>
        /// Maximum from the selected tier. It returns 0 without an agent or a tier, and then
        /// Validar rejects any positive amount.
        /// </summary>
        public decimal VlApostaMaxima()
        {
            if (!Contexto.Ctx.HasAgente)
                return 0;
            if (Faixa == null)
                return 0;
            return Faixa.VlApostaMaxima;
        }

        /// <summary>
        /// Writes the computed amounts and button and grid visibility to the activity. It does
        /// nothing without an activity.
        /// </summary>
        private void AtualizarUi()
        {
            if (LotinhaAct != null)
            {
                this.LotinhaAct.tvvaloraposta.Text = "R$ " + this.VlApostaBruta.ToString("#,##0.00");

                this.LotinhaAct.tvvalorpremio.Text = "R$ " + this.VlPremioMaximo.ToString("#,##0.00");

                this.LotinhaAct.tvvalorapagar.Text = "R$ " + this.VlAPagar.ToString("#,##0.00");

                // Aposta.Ocupado is a shared busy flag: the send flow clears it when it finishes
                // or fails, and while it is set both buttons stay hidden.
                this.LotinhaAct.ivexcluir.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(QtJogo > 0 && !Aposta.Ocupado);
                this.LotinhaAct.ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(!Aposta.Ocupado && Faixa != null && Dezenasx.Last().Count == Faixa.QtDezenas && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRLOTINHA_WF"));
             
                // A single bet shows the number grid; several bets show the bet list instead.
                LotinhaAct.gvdezenas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Dezenasx.Count == 1);
                LotinhaAct.gvapostas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Dezenasx.Count > 1);
            }
        }

        public delegate void CalculoChangedEventHandler(object sender, EventArgs v);

        public event CalculoChangedEventHandler CalculoChanged;

        /// <summary>
        /// Builds the confirmation text: amount, tier size, maximum prize, draw and bet counts when
        /// above one, total due, and each bet's numbers sorted and zero-padded.
        /// </summary>
        public string GetResumo()
        {
            // With several bets the amount is labelled per bet, since VlApostaBruta applies to
            // each one.
            string info = "Valor " + (Dezenasx.Count > 1 ? "p/" : " da") + " Aposta: " + this.VlApostaBruta.ToString("n2");
            info += Environment.NewLine + "Qtd Dezenas: " + Faixa.QtDezenas.ToString("00");
            info += Environment.NewLine + "Prêmio Máximo: " + this.VlPremioMaximo.ToString("#,##0.00");
            if (Extracoes.Count > 1)
            {
                info += Environment.NewLine + "Qtd.Extrações: " + Extracoes.Count.ToString();
            }
            if (Dezenasx.Count > 1 || Extracoes.Count > 1)
            {
                // Bets × draws. For example, 3 bets over 2 draws gives 6.
                info += Environment.NewLine + "Qtd.Apostas: " + ((Dezenasx.Count)*Extracoes.Count).ToString();
            }
            info += Environment.NewLine + "VALOR A PAGAR: " + this.VlAPagar.ToString("#,##0.00");


           
            foreach (var r in Dezenasx)
            {
                var den = "";

                // Numbers are sorted ascending and space-separated, e.g. "04 09 17".
                foreach (var n in r.OrderBy(x => x))
                {
                    if (den == "")
                    {
                        den += n.ToString("00");
                    }
                    else
                    {
                        den += " " + n.ToString("00");
                    }
                }
                info += Environment.NewLine+"Aposta: " + den + Environment.NewLine;
            }



            return info;
        }

        /// <summary>
        /// Throws an Exception with a user-facing message on the first rule the request breaks;
        /// EnviarRequisicao's catch shows it in a dialog.
        /// </summary>
        public void Validar(EmitirLotinhaReq r)
        {
            // Recalculates first so that the limits and the request are judged against the current
            // tier and agent.
            this.Calcular();
            if (r.VlApostaBruta < this.VlApostaMinima())
            {
                throw new Exception("Vl Aposta Mínima: " + this.VlApostaMinima().ToString("n2"));
            }
            if (r.VlApostaBruta > this.VlApostaMaxima())
            {
                throw new Exception("Vl Aposta Máxima: " + this.VlApostaMaxima().ToString("n2"));
            }
            // Caps the prize and the rate at 999999999999999.
            if (r.VlPremioCotado > 999999999999999)
            {
                throw new Exception("Vl Prm Máx Excedido-Reduza A Qtd de Odds");
            }
            if (r.TxPremioCotado > 999999999999999)
            {
                throw new Exception("Tx Prm Máx Excedida-Reduza A Qtd de Odds");
            }
           

            //Verificar se todas as palpites da matriz estão preenchidas!
            foreach (var p in Dezenasx)
            {
                // Every bet, not only the current one, must have exactly the tier's count of
                // numbers.
                if (p.Count != r.FaixaSelecao)
                {
                    throw new Exception("Qtd Dezenas Inválida !!! Fx:"+r.FaixaSelecao.ToString()+"+ Dez:"+p.Count.ToString());
                }
            }
        }


        /// <summary>
        /// Opens the shared confirmation flow with this bet's summary and amount.
        /// VlApostaAConfirmar is passed as the amount threshold. The confirmed configuration is
        /// then sent as a first attempt with a repeat not yet authorized.
        /// </summary>
        public void SolicitarConfirmacaox(GActivity act)
        {
            Aposta.SolicitarConfirmacaox(TipoAposta.ENTipo.LT, act, GetResumo(), this.VlApostaBruta, Contexto.Ctx.PadraoAgenteLogado.TabelaLotinha.VlApostaAConfirmar, async (c) =>
            {
                await this.EnviarRequisicao(act, c, false);
            }, "Enviando a Aposta");

        }



        /// <summary>
        /// Builds, checks and sends the request. Errors raised here, before the post, show a
        /// dialog, clear the busy flag and refresh the buttons. A bet identical to the last one
        /// sent stops here until the agent confirms it, and then this method runs again with
        /// apostaigualautorizada true.
        /// </summary>
        public async Task EnviarRequisicao(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada)
        {
            try
            {
                // Applies the service cost as repasse and recalculates. The second condition also
                // resets a repasse left over from an earlier send when the new cost is 0.
                if (cfgconf.GetCustoServicos() > 0 || VlRepasse != 0)
                {
                    VlRepasse = cfgconf.GetCustoServicos();
                    this.Calcular();
                }

                EmitirLotinhaReq Req = new EmitirLotinhaReq();

                //Confs de Envio
                Req.Origem = this.Origem;

                //Confs de Instalacoes Usuario
                if (Contexto.Ctx.ModoOperacao == ENModoOperacao.Treinamento)
                {
                    GToast.Show("Aposta Em MODO TREINAMENTO", false, ToastLength.Short);
                }

                // When a slip will be printed, the printer connection is tested first; a failure
                // aborts before anything is sent.
                if (cfgconf.DestinoSlip == ENDestinoSlip.Impressao)
                {
                    GToast.Show("Testando Impressora...", true, ToastLength.Short);
                    var tipo = GPrinter.Criar("");
                    await tipo.TesteConexaoz();
                    Req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
                }
                else
                {
                    Req.ModeloImpressora = ENModelo.Nenhuma;
                }


                Req.Localizacao = Utils.CriarLocalizacao();
                Req.ClienteId = 0; //Nao Identificado
                Req.AgenciaId = Contexto.Ctx.AuthResp.ConfigsAgente.Agencia.AgenciaId;
                Req.AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.Observacao = "";
                Req.ModoOperacao = Contexto.Ctx.ModoOperacao;


                Req.TipoApostaId = TipoAposta.ENTipo.LT;
                Req.DestinoSlip = cfgconf.DestinoSlip;

                // Without an activity, Referencia is never assigned here and keeps the request's
                // default value.
                if (this.LotinhaAct != null)
                {
                    Req.Referencia = this.LotinhaAct.tvcliente.Text;
                }

                Req.VlRecebido = this.VlRecebido;

                Req.FinalizadoraId = Finalizadora.FinalizadoraIdEspecie;
                
                Req.QtJogo = this.QtJogo;
                Req.VlApostaBruta = this.VlApostaBruta;
                Req.VlComissaoColocacao = this.VlComissaoColocacao;
                Req.VlRepasse = VlRepasse;
                Req.VlApostaLiquida = this.VlApostaLiquida;
                Req.TxPremioCotado = this.TxPremioCotado;
                Req.VlPremioCotado = this.VlPremioCotado;
                Req.VlPremioMaximo = this.VlPremioMaximo;
               

                Req.FaixaSelecao = this.Faixa.QtDezenas;
                Req.Selecoes = new List<List<int>>();

                // Each bet is sent sorted ascending; the form's own lists keep their entry order.
                foreach (var dz in Dezenasx)
                {
                    Req.Selecoes.Add(dz.OrderBy(x => x).ToList());
                }

                Req.Extracoes = new List<long>();
                Req.Extracoes.AddRange(
                    Extracoes.Select(x => x.EI)
                    );

                Req.Telefone = cfgconf.NumeroTelefone;

                Req.Processamento = cfgconf.GetProcessamento();
                Req.VersaoJogo = "1";

                // A reference containing "..." is checked on the server unless it is the same
                // reference that Recuperar loaded.
                if (Req.Referencia.Contains("...") && this.referenciarecuperada != Req.Referencia)
                {
                    if (await Aposta.ReferenciaExiste(Req.Referencia, TipoAposta.ENTipo.LT))
                        throw new Exception("Cliente...Perfil Já Existe!!!");
                }              
    
             
                Validar(Req);


                // The hash is taken before Nsu2 is assigned and before the "#igualaut#" marker is
                // appended.
                var hashaposta = Extensions.GetMD5DuplicidadeHash(Req);

                // The stored hash of the last lotinha that was sent successfully is compared with
                // this one to catch an accidental resend.
                if (Contexto.Ctx.ConfigApp.Load("hashultimalt", "", true) == hashaposta)
                {
                    if (apostaigualautorizada)
                    {
                        // Marks the request as a repeat the agent has confirmed.
                        Req.Processamento += "#igualaut#";
                    }
                    else
                    {
                        // Clears the busy state and the progress dialog before asking. Confirming
                        // reruns this method with the flag set, so it asks only once; declining
                        // does nothing.
                        Aposta.Ocupado = false;
                        act.HideProgressDialog();
                        Aposta.SolicitarConfirmacaoApostaIgual(act, async (c) =>
                        {
                            //unica vez vai nao perguntar !
                            await this.EnviarRequisicao(act, cfgconf, true);
                        }, async (c) =>
                        {
                            return;
                        });
                        return;
                    }
                }


                // The last-document type is blanked before sending; EnviarRequisicaoCore sets it
                // to "lt" only after a successful response.
                Contexto.Ctx.SaveTpUltDoc("");



                // The NSU is set once per bet. Retries reuse this Req, so every attempt carries
                // the same Nsu2.
                Req.Nsu2 = Contexto.Ctx.GetNsuNow();


                // Starts a fresh trace for this bet; retries of the same bet keep adding to it.
                this.logsenvio.Clear();


                await EnviarRequisicaoCore(act, cfgconf, apostaigualautorizada, hashaposta, Req, false);

            }
            catch (Exception jx2)
            {
                GDialog.ShowErrorx(act, jx2, "Falha Enviando a Aposta", "", false);

                act.HideProgressDialog();
    
                Aposta.Ocupado = false;

                this.AtualizarUi();
            }
        }

        /// <summary>
        /// Posts the collected trace messages from newest to oldest. Without a response they are
        /// posted with id 0.
        /// </summary>
        private void EnviarLogsEnvio(EmitirLotinhaReq Req, EmitirLotinhaResp resp)
        {
            for (int i = this.logsenvio.Count - 1; i >= 0; i--)
            {
                if (resp == null)
                {
                    Aposta.EnviarLog(0L, this.logsenvio[i], Req.Nsu2);
                } else
                Aposta.EnviarLog(resp, this.logsenvio[i], Req.Nsu2);
            }
        }

        /// <summary>
        /// Posts the request and handles the outcome. On success it stores the response and hash,
        /// shows the locators and balance, resets the form and outputs the slips. A failure before
        /// the server answers offers Repetir, which calls this again with the same Req, or
        /// Desistir, which resets the form.
        /// </summary>
        private async Task EnviarRequisicaoCore(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada, string hashaposta, EmitirLotinhaReq Req, bool retry)
        {
            // Marks that the server has accepted the bet, so later errors are not treated as send
            // failures and cannot trigger a second post.
            bool enviada = false;
            try
            {

                // The failure path hid the progress dialog, so it is shown again on a retry.
                if (retry)
                {
                    act.ShowProgressDialog("Enviando a Aposta", true);
                }

                // The trace is empty on a first attempt, so it starts only after a failure.
                if (this.logsenvio.Count > 0)
                {
                    this.logsenvio.Add("Nova tentativa de envio da aposta para o servidor");
                }

                EmitirLotinhaResp Resp = await Contexto.Ctx.RestClient.Post<EmitirLotinhaReq, EmitirLotinhaResp>("api/v1/root/aposta/emitir/lotinha", Req, true, null, RestClient.ENCompress.Default);
                enviada = true;

                Aposta.Ocupado = false;

                if (this.logsenvio.Count > 0)
                {
                    this.logsenvio.Add("Resposta do servidor agora chegou no tablet ok");
                    this.EnviarLogsEnvio(Req, Resp);
                }


                // For a confirmed repeat, both the new response and the previously stored one are
                // logged.
                if (apostaigualautorizada)
                {
                    try
                    {
                        Aposta.EnviarLog(Resp, "Aposta igual a anterior confirmada p/agente [igualant:sim]", "");

                        // This read must come before the Save below, which overwrites
                        // "ultimaltresp" with the new response.
                        var aposta1 = Utils.DeserializeFromString<EmitirLotinhaResp>(Contexto.Ctx.ConfigApp.Load("ultimaltresp", null, true));
                        Aposta.EnviarLog(aposta1, "Aposta igual a posterior confirmada p/agente [igualpost:sim]", "");
                    }
                    catch (Exception ex)
                    {
                        GToast.Show(ex, "Logando Igual Autorizada", true, true);
                    }
                }


                // These saved values feed the next send's duplicate check and the "ultimaltresp"
                // read above.
                Contexto.Ctx.ConfigApp.Save("ultimaltresp", Utils.SerializeToString(Resp, Formatting.None), true);
                Contexto.Ctx.SaveTpUltDoc("lt");
                Contexto.Ctx.ConfigApp.Save("hashultimalt", hashaposta, true);
                var locs = "Localizadores:" + Environment.NewLine;

                foreach (var x in Resp.Detalhes)
                {
                    locs += Utils.GetMascaraLocalizador(x.Localizador) + Environment.NewLine;
                }

                GToast.Show("Aposta: " + locs + Environment.NewLine + "Sld Disp:" + Resp.SaldoLimite.ToString("n2"), true, ToastLength.Short);

                // The form is reset before slip output, so a print or share failure does not leave
                // the sent bet on screen.
                this.ResetAposta(Req);

                //pode ter 2 tickets !
                await EmitirLotinha.DirecionarSlip(act, Resp, false, "");

                act.HideProgressDialog();

                Aposta.TratarRetornoProcessamento(Resp.Detalhes[0]);
            }
            catch (Exception vx11)
            {
                // After the server has accepted the bet, errors only show a notice and return,
                // with no retry offered.
                if (enviada)
                {
                    act.HideProgressDialog();
                    Aposta.Ocupado = false;
                    GToast.Show(vx11, "Aposta registrada no servidor", true);
                    return;
                }

                // The error is written to the trace, which is posted once a later attempt succeeds
                // or the user gives up.
                this.logsenvio.Add("Houve um erro enviando a aposta para os nosso servidores." +  vx11.Message +" "+vx11.StackTrace);
                act.HideProgressDialog();
                Aposta.Ocupado = false;
    
                GDialog.ShowOptions(act, "Houve um erro enviando a aposta para os nosso servidores." +Environment.NewLine+Environment.NewLine+ vx11.Message, "Atenção!!!", "Repetir", async () =>
                {
                    await EnviarRequisicaoCore(act, cfgconf, apostaigualautorizada, hashaposta, Req, true);
                }, "Desistir\nExcluir Jogo", () =>
                {
                    // Posts the trace with no response and then resets the form.
                    if (this.logsenvio.Count > 0)
                    {
                        this.logsenvio.Add("Usuario desistiu de enviar aposta ao servidor[cancnsu:ok]");
                        EnviarLogsEnvio(Req, null);
                    }
                    this.ResetAposta(Req);
                });

            }
        }

        /// <summary>
        /// Outputs the slips by the first detail's destination: print, image sharing, or a link
        /// message listing each draw's date and consult URL. Any other destination does nothing.
        /// The reimprimindo flag is passed on and only changes the log wording.
        /// </summary>
        public static async Task DirecionarSlip(GActivity act, EmitirLotinhaResp rs, bool reimprimindo, string motivo)
        {
            if (rs.Detalhes[0].DestinoSlip == ENDestinoSlip.Impressao)
            {
                await EmitirLotinha.Imprimir(act, rs, reimprimindo, "");
            } else if (rs.Detalhes[0].DestinoSlip == ENDestinoSlip.CompartilhamentoImagem)
            {
                await EmitirLotinha.CompartilharImagem(act, rs, reimprimindo, "");
            } else if (rs.Detalhes[0].DestinoSlip == ENDestinoSlip.CompartilhamentoLink)
            {
                // The message joins one block per detail, "Extração em dd/MM HH:mm" followed by
                // its URL.
                await Aposta.CompartilharLinkx(act, rs.Detalhes.Select(e => e.ApostaId).ToList(),
                        "Lotinha\n" + string.Join("", rs.Detalhes.Select(e => "Extração em "+e.ExtracaoData.ToString("dd/MM HH:mm") +"\n "+e.UrlConsulta + "\n\n").ToList())
                    , reimprimindo, "");
            }
        }

        /// <summary>
        /// Downloads and shares one PNG per bet ID and logs the start and the outcome. On failure
        /// it offers Repetir, which shows progress and calls itself as a reshare, or Desistir,
        /// which only logs.
        /// </summary>
        private static async Task CompartilharImagem(GActivity act,  EmitirLotinhaResp rs, bool reimprimindo, string motivo)
        {
            // Log prefix: "Compartilhamento" or "Recompartilhamento", plus " [mot:…]" when a
            // reason is given.
            var motlog = (reimprimindo ? "Recompartilhamento" : "Compartilhamento") + (motivo == "" ? "" : " [mot:" + motivo + "]");

            try
            {
                GToast.Show("Baixando imagens...", true, ToastLength.Short);

                Aposta.EnviarLog(rs,  motlog + " [selecionou compartilhar imagem]", "");

                // Keyed by ApostaId. A repeated ID makes Dictionary.Add throw, and that leads to
                // the error dialog.
                Dictionary<string, string> data = new Dictionary<string, string>();
                foreach (var e in rs.Detalhes)
                {
                    data.Add(e.ApostaId.ToString(), $"api/v1/resources/apostas/{e.ApostaId}/png");
                }

                await Utils.ShareImagesx(act, data, "Apostas", "");

                Aposta.EnviarLog(rs,  motlog + " [fin:ok]", "");

                act.HideProgressDialog();
            }
            catch (Exception jx2)
            {
                Aposta.EnviarLog(rs,  motlog + " [err:erro compartilhando]", "");
                act.HideProgressDialog();

                Utils.Nada(jx2);

                GDialog.ShowOptions(act, "Erro Compartilhando Aposta", "Sorte Facil", "Repetir", async () =>
                {
                    act.ShowProgressDialog("Compartilhando a Aposta", true);
                    await EmitirLotinha.CompartilharImagem(act, rs, true, motivo);
                }, "Desistir", () =>
                {
                    Aposta.EnviarLog(rs,  motlog + " [fin:desistiu]", "");
                });
            }
        }

        /// <summary>
        /// Only calls the activity's EmitirAposta; Req is not read.
        /// </summary>
        private void ResetAposta(EmitirLotinhaReq Req)
        {
            if (this.LotinhaAct != null)
            {
                this.LotinhaAct.EmitirAposta();
            }
        }

        /// <summary>
        /// Prints each detail's slip script in order and logs the result. On failure it offers
        /// Repetir, which prints again as a reprint, or Desistir, which only logs.
        /// </summary>
        private static async Task Imprimir(GActivity act,  EmitirLotinhaResp rs, bool reimprimindo, string motivo)
        {
            var motlog = (reimprimindo ? "Reimpressão" : "Impressão") + (motivo == "" ? "" : " [mot:" + motivo + "]");

            try
            {
                GToast.Show("Imprimindo...", true, ToastLength.Short);

                foreach (var e in rs.Detalhes)
                {
                    // The two flags come from comparing each detail's ExtracaoId with the first
                    // and last details. One detail gets (-1, -1). Two details with different draws
                    // get (-1, 0) and then (1, -1).
                    var primeiro = e.ExtracaoId == rs.Detalhes.First().ExtracaoId ? -1 : 1;
                    var ultimo = e.ExtracaoId == rs.Detalhes.Last().ExtracaoId ? -1 : 0;
                    await GPrinter.Criar("").Imprimir(e.Slip.Script, false, reimprimindo, primeiro, ultimo);
                }

                Aposta.EnviarLog(rs,  motlog + " [fin:ok]", "");

                act.HideProgressDialog();
            }
            catch (Exception jx2)
            {
                Aposta.EnviarLog(rs,  motlog + " [err:erro imp]", "");
                act.HideProgressDialog();

                Utils.Nada(jx2);


                // Printing is retried through the same dialog until it succeeds or the user gives
                // up.
                GDialog.ShowOptions(act, "Erro Imprimindo", "Sorte Facil", "Repetir", async () =>
                {
                    act.ShowProgressDialog("Imprimindo a Aposta", true);
                    await EmitirLotinha.Imprimir(act, rs, true, motivo);
                }, "Desistir", () =>
                {
                    Aposta.EnviarLog(rs,  motlog + " [fin:desistiu]", "");
                });
            }
        }
    }
}
