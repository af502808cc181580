/*
 * Builds one lotinha bet on screen and sends it to the server. It keeps the chosen faixa, the
 * selected extractions and one or more games of numbers in Dezenasx; the last game there is the
 * one being edited. Each change to the faixa, a number, an extraction or the cash value calls
 * Calcular, which derives the money and prize values, updates the activity's views and raises
 * CalculoChanged. Sending runs SolicitarConfirmacaox, then EnviarRequisicao, which builds,
 * validates and checks the request for duplicates, then EnviarRequisicaoCore, which posts it,
 * stores the response and hash, resets the screen and routes the slip to print, image or link
 * sharing. The static Aposta.Ocupado flag is cleared once a send ends.
 */
using Android.Graphics;
using Android.Text;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.Aposta;
using static BelroVan.Pcl.Dto.Impressora;
using static BelroVan.Pcl.Dto.TipoAposta;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// Representação de uma aposta
    /// </summary>
    public class EmitirLotinhaZenvivik
    {
        /// <summary>
        /// Seleções Preferidas
        /// </summary>
        public List<int> Preferidas = new List<int>();

        /// <summary>
        /// Extrações selecionadas
        /// </summary>
        public List<ExtracaoWorkForceAux> Extracoes = new List<ExtracaoWorkForceAux>();

        /// <summary>
        /// Faixas selecionada
        /// </summary>
        public FaixaLotinhaZenvivik Faixa;

        #region VALORES FINAIS DA APOSTA

        //Vl recebido ao pagar
        public decimal VlRecebido;

        /// <summary>
        /// Origem nota/contingencia!!!
        /// </summary>
        public ENOrigem Origem;

        /// <summary>
        /// Qtd Jogos
        /// </summary>
        public int QtJogo;

        /// <summary>
        /// Valor da aposta Bruta!!!
        /// </summary>
        public decimal VlApostaBruta;

        /// <summary>
        /// Vl Comissão Colocação
        /// </summary>
        public decimal VlComissaoColocacao;

        /// <summary>
        /// Vl Repasse
        /// </summary>
        public decimal VlRepasse;

        /// <summary>
        /// Vl Aposta Liquida
        /// </summary>
        public decimal VlApostaLiquida;

        /// <summary>
        /// Tx Prêmio
        /// </summary>
        public decimal TxPremioCotado;

        /// <summary>
        /// Vl Prêmio
        /// </summary>
        public decimal VlPremioCotado;

        /// <summary>
        /// Vl Prêmio Máximo
        /// </summary>
        public decimal VlPremioMaximo;

        /// <summary>
        /// Valor a pagar
        /// </summary>
        public decimal VlAPagar;

        #endregion


        #region CONTRUCTOR

        /// <summary>
        /// Activity whose text views, icons and adapters are refreshed after each change; most
        /// methods check it for null before touching views.
        /// </summary>
        EmitirLotinhaZenvivikAct LotinhaZenvivikAct;
        /// <summary>
        /// Reference loaded by Recuperar; EnviarRequisicao skips its existence check while the
        /// reference text still equals this value.
        /// </summary>
        private string referenciarecuperada = "";
        /// <summary>
        /// Each inner list is one game's numbers. SelecionarDezena, ClearDezenas, ContemDezena,
        /// GerarAleatorio and Calcular all work on Last(), so the list must hold at least one game
        /// whenever they run.
        /// </summary>
        public List<List<int>> Dezenasx = new List<List<int>>();

        public EmitirLotinhaZenvivik(EmitirLotinhaZenvivikAct act)
        {
            // Later methods write to this activity's views, so it must be stored before the first
            // selection below.
            LotinhaZenvivikAct = act;
            LotinhaZenvivikAct.tvcliente.Text = "";
            // This must come before SelecionarFaixa, because ClearDezenas and Calcular call
            // Dezenasx.Last(), which throws on an empty list.
            Dezenasx.Add(new List<int>());
            Preferidas.Clear();
            SelecionarFaixa(Contexto.Ctx.PadraoAgenteLogado.TabelaLotinhaZenvivik.Faixas[0]);
            // Extracoes is still empty here, so the toggle in SelecionarExtracao adds this first
            // extraction.
            SelecionarExtracao(Contexto.Ctx.ExtracoesLotinhaZenvivik[0]);
            Calcular();

        }

        /// <summary>
        /// Recuperar para Caixa
        /// </summary>
        /// <param name="r"></param>
        /// <param name="d"></param>
        public void Recuperar(RecuperarApostaReq r,
           RecuperarApostaRespDetalhe d)
        {
            // The step marker is appended to the error toast, so a failure shows how far loading
            // got; exceptions are not rethrown.
            string step = "a";

            try
            {
                //Referência a recuperar
                if (r.Referencia != "")
                {
                    // A non-empty reference is shown and remembered so an unchanged name is not
                    // checked again on send.
                    LotinhaZenvivikAct.tvcliente.Text = r.Referencia;
                    referenciarecuperada = r.Referencia;
                }

                step = "1";

                //Selecionar Faixa
                var fx = Contexto.Ctx.PadraoAgenteLogado.TabelaLotinhaZenvivik.Faixas.FirstOrDefault(x => x.QtDezenas == d.LotinhaZenvivik.FaixaSelecao);

                step = "2";

                //Selecionar Faixa
                if (fx != null)
                {
                    // SelecionarFaixa also empties the last game and may rebuild surprise games;
                    // the clears below reset that state anyway.
                    SelecionarFaixa(fx);
                }


                step = "3";

                //Limpar Dezenas
                ClearDezenas();

                step = "4";

                //Limpar Surpresinhas
                this.Dezenasx.Clear();

                //Carregar Já Emitidas
                foreach (var a in d.LotinhaZenvivik.Selecoes)
                {
                    this.Dezenasx.Add(new List<int>());
                    foreach (var dz in a)
                    {
                        SelecionarDezena(dz);
                    }
                }

                step = "5";

                //Atualizar
                LotinhaZenvivikAct.SurpresinhasAdp.NotifyDataSetChanged();

                //Especie
                SetValorEspecie(d.LotinhaZenvivik.VlApostaBruta);

                //Calcular       
                Calcular();

                step = "6";

            }
            catch (Exception e)
            {
                GToast.Show(e.Message + " " + step);
            }
        }


        /// <summary>
        /// Cash received is the only source of VlApostaBruta; Calcular copies it there and
        /// multiplies it by games and extractions to get VlAPagar.
        /// </summary>
        public void SetValorEspecie(decimal vl)
        {
            VlRecebido = vl;
            Calcular();
        }

        #endregion

        #region EVENTO DE RECALCULO

        /// <summary>
        /// Alterado
        /// </summary>
        public event CalculoChangedEventHandler CalculoChanged;
        /// <summary>
        /// Delegate Alterado
        /// </summary>
        public delegate void CalculoChangedEventHandler(object sender, System.EventArgs v);

        #endregion

        #region SELECIONAR FAIXA

        /// <summary>
        /// Selecionar Faixa
        /// </summary>
        /// <param name="fx"></param>
        public void SelecionarFaixa(FaixaLotinhaZenvivik fx)
        {
            // Calcular runs here with the new faixa and again at the end, after the last game is
            // cleared and any surprise games are rebuilt.
            Faixa = fx;
            Calcular();

            // ClearDezenas empties only the last game, so this count is the number of games.
            // Example: three surprise games become three new games of the new size through
            // SetSurpresinhas(3).
            var dzcountrefeencia = this.Dezenasx.Count;

            ClearDezenas();

            if (LotinhaZenvivikAct != null)
            {
                LotinhaZenvivikAct.FaixasAdp.NotifyDataSetChanged();

                // Surprise games are rebuilt only while their panel is visible; otherwise the
                // earlier games keep their old size.
                if (LotinhaZenvivikAct.llsurpresinhas.Visibility == Android.Views.ViewStates.Visible)
                {
                    SetSurpresinhas(dzcountrefeencia);
                }
            }

            Calcular();
        }

        /// <summary>
        /// Última Dezena
        /// </summary>
        /// <param name="d"></param>
        /// <returns></returns>
        public bool UltimaDezena(int d)
        {
            // This is true only when the last game is full and d sits in its final slot, meaning d
            // was added last. Example: QtDezenas 3, Last() = [7,2,15]: d 15 gives true and d 7
            // gives false. The count check keeps the index in range; any exception, such as from a
            // null Faixa, yields false.
            try
            {
                return this.Dezenasx.Last().Count == Faixa.QtDezenas && this.Dezenasx.Last()[Faixa.QtDezenas - 1] == d;
            }
            catch (Exception)
            {
            }
            return false;
        }

        #endregion
     
        #region VALORES PREFERIDOS/DEZENAS

        /// <summary>
        /// Selecionar Prefierida
        /// </summary>
        /// <param name="d"></param>
        public void SelecionarPreferida(int d)
        {
            // This toggles d in the preferred list. A number is added only when the current game
            // lacks it, and Preferidas never holds duplicates. The preferred numbers seed
            // GerarAleatorio; Calcular is not called because no amounts change.
            if (Preferidas.Contains(d))
            {
                Preferidas.Remove(d);
            }
            else
            {
                if (!this.ContemDezena(d))
                {
                    Preferidas.Add(d);
                }
            }
            if (LotinhaZenvivikAct != null)
            {
                LotinhaZenvivikAct.DezenasAdp.NotifyDataSetChanged();
            }
           
        }

        /// <summary>
        /// Selecionar Dezena
        /// </summary>
        /// <param name="d"></param>
        public void SelecionarDezena(int d)
        {
            //Tirar ou Colocar Dezena
            if (this.ContemDezena(d))
            {
                // This is a toggle: a number already in the last game is removed, and a new one is
                // added only while the game has room. This method never grows a game past
                // Faixa.QtDezenas.
                this.Dezenasx.Last().Remove(d);
            }
            else
            {
                if (this.Dezenasx.Last().Count < Faixa.QtDezenas)
                {
                    this.Dezenasx.Last().Add(d);
                }
            }


            //Refresh Dezenas
            if (LotinhaZenvivikAct != null)
            {
                LotinhaZenvivikAct.DezenasAdp.NotifyDataSetChanged();
            }


            //Calcular
            Calcular();
        }

        /// <summary>
        /// Limpar Dezenas
        /// </summary>
        public void ClearDezenas()
        {
            // Only the game being edited is emptied; earlier games in Dezenasx are kept.
            this.Dezenasx.Last().Clear();


            //Refresh Dezenas
            if (LotinhaZenvivikAct != null)
            {
                LotinhaZenvivikAct.DezenasAdp.NotifyDataSetChanged();
            }
        }


        /// <summary>
        /// Gerar Aleatorio
        /// </summary>
        public void GerarAleatorio()
        {
            ClearDezenas();
            // The game starts from up to QtDezenas preferred numbers, added directly without the
            // toggle. Example: QtDezenas 5 and Preferidas [3,8] start as [3,8], and three random
            // numbers follow.
            this.Dezenasx.Last().AddRange(this.Preferidas.Take(Faixa.QtDezenas).ToList());
            // Each pass adds a number only if it is new, so the loop ends only when QtDezenas is
            // at most 25, the size of the range drawn from.
            while (this.Dezenasx.Last().Count < Faixa.QtDezenas)
            {
                // Random.Next excludes its upper bound, so numbers fall from 1 to 25.
                var d = Contexto.Ctx.Rnd.Next(1, 26);
                if (!this.ContemDezena(d))
                {
                    // The number is known to be missing, so this toggle always adds it and
                    // recalculates.
                    SelecionarDezena(d);
                }

            }


            //Refresh Dezenas
            if (LotinhaZenvivikAct != null)
            {
                LotinhaZenvivikAct.DezenasAdp.NotifyDataSetChanged();
            }


            //Calcular
            Calcular();
        }

        /// <summary>
        /// Gerar Surpresinhas
        /// </summary>
        public void SetSurpresinhas(int qtd)
        {
            // This works on the bet held by EmitirLotinhaZenvivikAct.Currentx, not on this
            // instance. Each new list becomes Last() and is then filled by GerarAleatorio.
            EmitirLotinhaZenvivikAct.Currentx.Aposta.Dezenasx.Clear();
            // Example: qtd 3 gives three freshly generated games. qtd 0 leaves Dezenasx empty.
            for (var x = 1; x <= qtd; x++)
            {
                EmitirLotinhaZenvivikAct.Currentx.Aposta.Dezenasx.Add(new List<int>());
                EmitirLotinhaZenvivikAct.Currentx.Aposta.GerarAleatorio();
            }

            // These refresh the lists of the activity held by Currentx, which holds the rebuilt
            // games.
            EmitirLotinhaZenvivikAct.Currentx.SurpresinhasAdp.NotifyDataSetChanged();
            EmitirLotinhaZenvivikAct.Currentx.ApostasAdp.NotifyDataSetChanged();
        }



        /// <summary>
        /// Existe Dezena
        /// </summary>
        /// <param name="d"></param>
        /// <returns></returns>
        public bool ContemDezena(int d)
        {
            // Only the game being edited is checked; numbers in earlier games do not count as
            // present.
            return this.Dezenasx.Last().Contains(d);
        }

        #endregion


        #region EXTRAÇAO

        /// <summary>
        /// Selecionar Extração
        /// </summary>
        /// <param name="e"></param>
        public void SelecionarExtracao(ExtracaoWorkForceAux e)
        {
            // Extractions are matched by EI, not by object reference.
            if (ContemExtracao(e))
            {
                // The only remaining extraction is kept, so this toggle never empties Extracoes;
                // there is no refresh or recalculation in that case.
                if (Extracoes.Count == 1)
                {
                    //Não deixar ficar sem opções
                    return;
                }

                // This removes the stored entry with the same EI, which may be a different object
                // from e.
                Extracoes.Remove(Extracoes.FirstOrDefault(x => x.EI == e.EI));
            }
            else
            {
                Extracoes.Add(e);

            }


            //Refresh Extrações
            if (LotinhaZenvivikAct != null)
            {
                LotinhaZenvivikAct.ExtracoesAdp.NotifyDataSetChanged();
            }


            //Calcular
            Calcular();
        }

        /// <summary>
        /// Existe Extração
        /// </summary>
        /// <param name="e"></param>
        /// <returns></returns>
        public bool ContemExtracao(ExtracaoWorkForceAux e)
        {
            // Two extractions are the same here when their EI values are equal.
            return Extracoes.FirstOrDefault(x => x.EI == e.EI) != null;
        }

        #endregion

        #region CALCULAR

        //Calcular
        public void Calcular()
        {
            // The marker is never advanced, so failures always report "a".
            string step = "a";
            //Mostrar Finalizar
            try
            {
                if (LotinhaZenvivikAct != null)
                {
                    // Finalize is offered only with a faixa, a full last game, an agent and the
                    // permission; AtualizarUi repeats this test and also requires Aposta.Ocupado
                    // to be false.
                    LotinhaZenvivikAct.ivfinalizar.Visibility = (Faixa != null && this.Dezenasx.Last().Count == Faixa.QtDezenas && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRLOTINHAZENVIVIK_WF")).ViewStateTrueVisibleFalseInvisible();
                }


                //Se não tem agente escolhido
                if (!Contexto.Ctx.HasAgente)
                {
                    // Without an agent, stored values are shown unchanged and CalculoChanged is
                    // not raised.
                    AtualizarUi();
                    return;
                }

                //Ref
                PadraoAgenteWorkForce padrao = Contexto.Ctx.PadraoAgenteLogado;



                //Qtd Jogos
                QtJogo = Dezenasx.Count;

                //Jogo finalizado
                if (LotinhaZenvivikAct != null)
                {
                    // Counter of the game being edited, e.g. 3 of 5 numbers shows "03/05".
                    LotinhaZenvivikAct.tvfaixa.Text = this.Dezenasx.Last().Count.ToString("00") + "/" + Faixa.QtDezenas.ToString("00");
                }



                VlApostaBruta = VlRecebido;

                // Commission is the fixed agent value plus a percentage of the gross, rounded to
                // cents. Example: gross 10.00, fixed 0.50, rate 10 gives 0.50 + 1.00 = 1.50.
                VlComissaoColocacao = padrao.VlComissaoColocacao + (Math.Round(VlApostaBruta * padrao.TxComissaoColocacao / (decimal)100.0, 2));
            

                // Continuing the example with VlRepasse 0: 10.00 - 1.50 - 0 = 8.50. VlRepasse is
                // set only in EnviarRequisicao, and it stays in use for later recalculations.
                VlApostaLiquida = VlApostaBruta - VlComissaoColocacao - VlRepasse;

                // Prize is net times the faixa's factor, rounded. Example: FtPremio 100 turns 8.50
                // into 850.00. A null Faixa throws and ends in the catch below.
                VlPremioCotado = Math.Round(VlApostaLiquida * (decimal)this.Faixa.FtPremio, 2);


                //Calcular Tx Prêmio
                TxPremioCotado = VlApostaLiquida == 0 ? 0 : Math.Round(VlPremioCotado / VlApostaLiquida, 2);

                VlPremioMaximo = VlPremioCotado;
                // Commission, net and prize are per single game, but the amount due covers all of
                // them. Example: 2 extractions × 10.00 × 3 games = 60.00.
                VlAPagar = Extracoes.Count * this.VlApostaBruta * this.Dezenasx.Count;

                //Atualizar Ui
                AtualizarUi();

                //Chamar Evento Calcular
                if (CalculoChanged != null)
                {
                    CalculoChanged(this, new EventArgs());
                }
            }
            catch (Exception e)
            {
                // Errors only show a toast; the fields keep whatever values were set before the
                // failure.
                GToast.Show(e.Message + " " + step);
            }
        }

        /// <summary>
        /// Vl Aposta Mínima
        /// </summary>
        /// <returns></returns>
        public decimal VlApostaMinima()
        {
            // Without an agent there is no table, so the minimum is 0.
            if (!Contexto.Ctx.HasAgente)
            {
                return 0;
            }

            return Contexto.Ctx.PadraoAgenteLogado.TabelaLotinhaZenvivik.VlApostaMinima;
        }

        /// <summary>
        /// Vl Aposta Máxima
        /// </summary>
        /// <returns></returns>
        public decimal VlApostaMaxima()
        {
            // With no agent or faixa the maximum is 0, so Validar rejects any positive gross
            // value.
            if (!Contexto.Ctx.HasAgente || Faixa == null)
            {
                return 0;
            }

            return Faixa.VlApostaMaxima;
        }

        /// <summary>
        /// Atualizar Ui
        /// </summary>
        private void AtualizarUi()
        {
            if (LotinhaZenvivikAct != null)
            {
                LotinhaZenvivikAct.tvvaloraposta.Text = "R$ " + VlApostaBruta.ToString("#,##0.00");
                LotinhaZenvivikAct.tvvalorpremio.Text = "R$ " + VlPremioMaximo.ToString("#,##0.00");
                LotinhaZenvivikAct.tvvalorapagar.Text = "R$ " + VlAPagar.ToString("#,##0.00");
                // The delete icon shows when there is at least one game and no send is in
                // progress.
                LotinhaZenvivikAct.ivexcluir.Visibility = (QtJogo > 0 && !Aposta.Ocupado).ViewStateTrueVisibleFalseInvisible();
                LotinhaZenvivikAct.ivfinalizar.Visibility = (!Aposta.Ocupado && Faixa != null && this.Dezenasx.Last().Count == Faixa.QtDezenas && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRLOTINHAZENVIVIK_WF")).ViewStateTrueVisibleFalseInvisible();
                // One game shows the number grid; two or more switch to the list of games.
                LotinhaZenvivikAct.gvdezenas.Visibility = (Dezenasx.Count == 1).ViewStateTrueVisibleFalseGone();
                LotinhaZenvivikAct.gvapostas.Visibility = (Dezenasx.Count > 1).ViewStateTrueVisibleFalseGone();
            }
        }
        #endregion

        #region COMPARTILHAMENTO

        /// <summary>
        /// Resumo para compartilhamento
        /// </summary>
        /// <returns></returns>
        public string GetResumo()
        {
            // With more than one game the value is labelled per bet ("p/"). Faixa must be set,
            // since its size is printed.
            var msg = "Valor " + (Dezenasx.Count > 1 ? "p/" : " da") + " Aposta: " + VlApostaBruta.ToString("n2");
            msg += Environment.NewLine + "Qtd Dezenas: " + Faixa.QtDezenas.ToString("00");
            msg += Environment.NewLine + "Prêmio Máximo: " + VlPremioMaximo.ToString("#,##0.00");
            if (Extracoes.Count > 1)
            {
                msg += Environment.NewLine + "Qtd.Extrações: " + Extracoes.Count.ToString();
            }

            if (Dezenasx.Count > 1 || Extracoes.Count > 1)
            {
                // Each game is placed once per extraction. Example: 3 games and 2 extractions give
                // 6.
                msg += Environment.NewLine + "Qtd.Apostas: " + (Dezenasx.Count * Extracoes.Count).ToString();
            }

            msg += Environment.NewLine + "VALDR A PAGAR: " + VlAPagar.ToString("#,##0.00");

            foreach (var d in Dezenasx)
            {
                var dz = "";

                // Numbers are listed ascending with two digits, e.g. [15,3,8] prints "03 08 15";
                // Dezenasx itself is not reordered.
                foreach (var n in d.OrderBy(x => x))
                {
                    if (dz == "")
                    {
                        dz += n.ToString("00");
                    }
                    else
                    {
                        dz += " " + n.ToString("00");
                    }
                }

                msg += Environment.NewLine + "Aposta: " + dz + Environment.NewLine;
            }

            return msg;
        }
        #endregion

        #region VALIDAR

        /// <summary>
        /// Validar
        /// </summary>
        public void Validar(EmitirLotinhaZenvivikReq r)
        {

            //Calcular novamente
            this.Calcular();

            // The limits are checked on the request's values, after recalculating, and both bounds
            // are inclusive. The exception messages reach the user through EnviarRequisicao's
            // catch.
            if (r.VlApostaBruta < this.VlApostaMinima())
            {
                throw new Exception("Vl Aposta Mínima: " + this.VlApostaMinima().ToString("n2"));
            }

            if (r.VlApostaBruta > this.VlApostaMaxima())
            {
                throw new Exception("Vl Aposta Máxima: " + this.VlApostaMaxima().ToString("n2"));
            }


            if (r.VlPremioCotado > 999999999999999m)
            {
                throw new Exception("Vl Prm Máx Excedido-Reduza A Qtd de Odds");
            }

            if (r.TxPremioCotado > 999999999999999m)
            {
                throw new Exception("Tx Prm Máx Excedida-Reduza A Qtd de Odds");
            }


            // Every game, not just the last, must have exactly the faixa's number count.
            foreach (var n in Dezenasx)
            {
                if (n.Count != r.FaixaSelecao)
                {
                    throw new Exception("Qtd Dezenas Inválida !!! Fx:" + r.FaixaSelecao.ToString() + "+ Dez:" + n.Count.ToString());
                }
            }

        }

        #endregion

        #region ENVIO / REQUISIÇÃO

        /// <summary>
        /// Solicitar Confirmação
        /// </summary>
        /// <param name="act"></param>
        public void SolicitarConfirmacaox(GActivity act)
        {
            // This passes the summary, the gross value and the table's VlApostaAConfirmar to the
            // shared confirmation. Its callback sends with apostaigualautorizada false, so the
            // duplicate check below still applies.
            Aposta.SolicitarConfirmacaox(ENTipo.LD,
            act, GetResumo(), VlApostaBruta,
            Contexto.Ctx.PadraoAgenteLogado.TabelaLotinhaZenvivik.VlApostaAConfirmar,
            async c =>
            {
                await EnviarRequisicao(act, c, false);
            }, "Enviando a Aposta");

        }


        /// <summary>
        /// Enviar Requisicão
        /// </summary>
        /// <param name="act"></param>
        /// <param name="cfgconf"></param>
        /// <param name="apostaigualautorizada"></param>
        public async Task EnviarRequisicao(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada)
        {
            // Any exception before the post, such as a printer test, reference check, validation
            // or missing session data, is reported by the catch. That catch also hides the
            // progress dialog, clears Aposta.Ocupado and refreshes the icons.
            try
            {
                //Repasse 
                if (cfgconf.GetCustoServicos() > 0 || VlRepasse != 0)
                {
                    // The service cost replaces VlRepasse, also one left from an earlier send,
                    // then values are recalculated so the net value and prize sent include it.
                    VlRepasse = cfgconf.GetCustoServicos();
                    this.Calcular();
                }

                //Req
                var Req = new EmitirLotinhaZenvivikReq();

                //Origem
                Req.Origem = this.Origem;

                //Aviso do modo de operação
                if (Contexto.Ctx.ModoOperacao == BelroVan.Pcl.Dto.ENModoOperacao.Treinamento)
                {
                    GToast.Show("Aposta Em MODO TREINAMENTO", false);
                }

                if (cfgconf.DestinoSlip == ENDestinoSlip.Impressao)
                {
                    GToast.Show("Testando Impressora...", true);

                    //Testar Impressora
                    await GPrinter.Criar("").TesteConexaoz();

                    Req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
                }
                else
                {
                    Req.ModeloImpressora = ENModelo.Nenhuma;
                }

                //Localizaçao
                Req.Localizacao = Utils.CriarLocalizacao();

                //Identidade
                Req.ClienteId = 0;
                // AgenteId and UsuarioId both take the logged user's id, and ClienteId is always
                // 0.
                Req.AgenciaId = Contexto.Ctx.AuthResp.ConfigsAgente.Agencia.AgenciaId;
                Req.AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.Observacao = "";

                //Modo de Operação
                Req.ModoOperacao = Contexto.Ctx.ModoOperacao;

                //Id do Tipo de Aposta
                Req.TipoApostaId = ENTipo.LD;

                //Destino
                Req.DestinoSlip = cfgconf.DestinoSlip;

                //Referência
                if (LotinhaZenvivikAct != null)
                {
                    Req.Referencia =LotinhaZenvivikAct.tvcliente.Text;
                }

                //Dinheiro
                Req.VlRecebido = VlRecebido;

                //Sem pagamento por cartão
                Req.FinalizadoraId = Finalizadora.FinalizadoraIdEspecie;
                Req.QtJogo = QtJogo;

                Req.VlApostaBruta = VlApostaBruta;
                Req.VlComissaoColocacao = VlComissaoColocacao;
                Req.VlRepasse = VlRepasse;
                Req.VlApostaLiquida = VlApostaLiquida;
                Req.TxPremioCotado = TxPremioCotado;
                Req.VlPremioCotado = VlPremioCotado;
                Req.VlPremioMaximo = VlPremioMaximo;

                //Seleção das Dezenas
                Req.FaixaSelecao = this.Faixa.QtDezenas;
                Req.Selecoes = new List<List<int>>();
                foreach (var d in Dezenasx)
                {
                    // Each game is sent sorted ascending; the games in Dezenasx keep their
                    // selection order.
                    Req.Selecoes.Add(d.OrderBy(x => x).ToList());
                }

                //Extrações
                Req.Extracoes = new List<long>();
                Req.Extracoes.AddRange(Extracoes.Select(x => x.EI));

                Req.Telefone = cfgconf.NumeroTelefone;

                Req.Processamento = cfgconf.GetProcessamento();

                Req.VersaoJogo = "1";

                //Se cliente foi alterado
                if (Req.Referencia.Contains("...") && referenciarecuperada != Req.Referencia)
                {
                    //checar se nome já existe
                    var jaexiste = await Aposta.ReferenciaExiste(Req.Referencia, ENTipo.LD);
                    if (jaexiste)
                    {
                        throw new Exception("Cliente...Perfil Já Existe!!!");
                    }
                }


                ////Validar Req
                Validar(Req);

                //Hash da aposta
                var hashaposta = Extensions.GetMD5DuplicidadeHash(Req);

                //Ultima Aposta
                if (Contexto.Ctx.ConfigApp.Load("hashultimald") == hashaposta)
                {
                    //Se foi autorizada igual, continuar mesmo
                    if (apostaigualautorizada)
                    {
                        Req.Processamento = Req.Processamento + "#igualaut#";
                    }
                    else
                    {
                        // For an unconfirmed repeat, the send is unlocked and the user is asked.
                        // Accepting resends with apostaigualautorizada true, declining does
                        // nothing, and nothing is posted now.
                        Aposta.Ocupado = false;

                        //Esconder Dialog
                        act.HideProgressDialog();

                        Aposta.SolicitarConfirmacaoApostaIgual(act, async c =>
                        {
                            await EnviarRequisicao(act, cfgconf, true);

                        }, async c =>
                        {
                        });

                        return;
                    }

                }

                //Próximo NSU
                Contexto.Ctx.SaveTpUltDoc("");
                Req.Nsu2 = Contexto.Ctx.GetNsuNow();

                // Each new send starts an empty log; retries of the same send keep appending to
                // it.
                logsenvio.Clear();
                await EnviarRequisicaoCore(act, cfgconf, apostaigualautorizada, hashaposta, Req, false);
            }
            catch (Exception e)
            {
                GDialog.ShowErrorx(act, e, "Falha Enviando a Aposta");

                //Esconder Dialog
                act.HideProgressDialog();

                //Destravar
                Aposta.Ocupado = false;

                AtualizarUi();
            }
        }

        /// <summary>
        /// Messages are added only after a first failed post, because the retry and arrival lines
        /// are written only when the list is non-empty. A first-try success sends no logs.
        /// </summary>
        List<string> logsenvio = new List<string>();

        private void EnviarLogsEnvio(EmitirLotinhaZenvivikReq Req, EmitirLotinhaZenvivikResp resp)
        {
            //Logs Envio
            for (var x = logsenvio.Count - 1; x >= 0; x--)
            {
                if (resp == null)
                {
                    Aposta.EnviarLog(0L, logsenvio[x], Req.Nsu2);
                }
                else
                {
                    Aposta.EnviarLog(resp, logsenvio[x], Req.Nsu2);
                }
            }
        }

        //Enviar Requisição
        private async Task EnviarRequisicaoCore(GActivity act, ConfigConfirmacaoAposta cfgconf,
        bool apostaigualautorizada, string hashaposta, EmitirLotinhaZenvivikReq Req, bool retry)
        {
            // This flag marks that the server answered. After that point, errors only show a toast
            // saying the bet was registered, and the retry dialog, which would post again, is
            // offered only when the post itself failed.
            bool enviada = false;
            try
            {
                //Mostrar dialog de enviando
                if (retry)
                {
                    // The failure path hid the progress dialog, so a retry shows it again.
                    act.ShowProgressDialog("Enviando a Aposta", true);
                }

                //Logs Envio
                if (logsenvio.Count > 0)
                {
                    logsenvio.Add("Nova tentativa de envio da aposta para o servidor");
                }

                //Resp
                var Resp =
                (await Contexto.Ctx.RestClient.Post<EmitirLotinhaZenvivikReq,
                EmitirLotinhaZenvivikResp>("api/v1/root/aposta/emitir/lotinhazenvivik", Req));
                enviada = true;

                //Destravar botão
                Aposta.Ocupado = false;

                //Logs Envio
                if (logsenvio.Count > 0)
                {
                    logsenvio.Add("Resposta do servidor agora chegou no tablet ok");

                    EnviarLogsEnvio(Req, Resp);
                }
                // For an authorized repeat, both the new response and the previous stored response
                // are logged; a failure here only shows a toast.
                if (apostaigualautorizada)
                {

                    //Logar Anterior
                    try
                    {
                        Aposta.EnviarLog(Resp, "Aposta igual a anterior confirmada p/agente [igualant:sim]", "");
                        var ultima = Utils.DeserializeFromString<EmitirLotinhaZenvivikResp>(Contexto.Ctx.ConfigApp.Load("ultimaldresp"));
                        Aposta.EnviarLog(ultima, "Aposta igual a posterior confirmada p/agente [igualpost:sim]", "");
                    }
                    catch(Exception e)
                    {
                        GToast.Show(e, "Logando Igual Autorizada");
                    }
                }

                //Salvar Resp
                Contexto.Ctx.ConfigApp.Save("ultimaldresp", Utils.SerializeToString(Resp));
                Contexto.Ctx.SaveTpUltDoc("ld");

                //Hash da aposta
                Contexto.Ctx.ConfigApp.Save("hashultimald", hashaposta);

                //Salvo com sucesso
                var locs = "Localizadores:" + Environment.NewLine;
                // Each detail gives one locator line, shown with the remaining balance.
                foreach (var r in Resp.Detalhes)
                {
                    locs += r.Localizador.GetMascaraLocalizador() + Environment.NewLine;
                }

                GToast.Show("Aposta: " + locs + Environment.NewLine + "Sld Disp:" + Resp.SaldoLimite.ToString("n2"));

                // The screen is reset before the slip is routed, so a printing or sharing error
                // does not keep the sent games on screen.
                ResetAposta(Req);

                //Qual o destino do documento              
                await DirecionarSlip(act, Resp, false, "");

                //Esconder Dialog
                act.HideProgressDialog();

                // Resp.Detalhes must hold at least one entry, as it also must for DirecionarSlip.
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

                //Logs Envio
                logsenvio.Add("Houve um erro enviando a aposta para os nosso servidores." + e.Message + " " + e.StackTrace);
                act.HideProgressDialog();
                Aposta.Ocupado = false;
                //Dialog com opções
                GDialog.ShowOptions(act, "Houve um erro enviando a aposta para os nosso servidores." + Environment.NewLine + Environment.NewLine + e.Message, "Atenção!!!",
                 "Repetir", async () =>
                 {
                     // Repetir posts the same Req again, with the same Nsu2 and hash. Desistir
                     // logs the cancel and resets the screen without sending.
                     await EnviarRequisicaoCore(act, cfgconf, apostaigualautorizada, hashaposta, Req, true);
                 }, "Desistir" + "\n" + "Excluir Jogo", () =>
                  {
                      if (logsenvio.Count > 0)
                      {
                          logsenvio.Add("Usuario desistiu de enviar aposta ao servidor" + "[cancnsu:ok]");
                          EnviarLogsEnvio(Req, null);
                      }

                      ResetAposta(Req);
                  });

            }
        }

        /// <summary>
        /// Direcionar slip 
        /// </summary>
        /// <param name="act"></param>
        /// <param name="rs"></param>
        /// <returns></returns>
        public static async Task DirecionarSlip(GActivity act, EmitirLotinhaZenvivikResp rs, bool reimprimindo, string motivo)
        {

            // The first detail's destination decides for all details; any other destination does
            // nothing.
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
                // The link text has one block per detail, with the extraction time as "dd/MM
                // HH:mm" and its UrlConsulta.
                await Aposta.CompartilharLinkx(act, rs.Detalhes.Select(e => e.ApostaId).ToList(), "Lotinha Zenvivik\n" + string.Join("", rs.Detalhes.Select(e => "Extração em " + e.ExtracaoData.ToString("dd/MM HH:mm") + "\n " + e.UrlConsulta + "\n\n").ToList()), reimprimindo, "");
            }
        }

        /// <summary>
        /// Compartilhar Imagem
        /// </summary>
        /// <param name="act"></param>
        /// <param name="rs"></param>
        /// <param name="reimprimindo"></param>
        /// <param name="motivo"></param>
        /// <returns></returns>
        private static async Task CompartilharImagem(GActivity act, EmitirLotinhaZenvivikResp rs, bool reimprimindo, string motivo)
        {
            // The log label changes on retries, since the retry path passes reimprimindo true. A
            // motive is appended only when non-empty.
            var eventomotivo = (reimprimindo ? "Recompartilhamento" : "Compartilhamento") + (motivo == "" ? "" : " [mot:" + motivo + "]");

            //Compartilhar
            try
            {
                GToast.Show("Baixando imagens...", true);

                Aposta.EnviarLog(rs, (eventomotivo + " [selecionou compartilhar imagem]"));

                var ids = new Dictionary<string, string>();
                foreach (var ap in rs.Detalhes)
                {
                    // Keys are bet ids, so two details with the same ApostaId make Dictionary.Add
                    // throw, which goes to the error path below.
                    ids.Add(ap.ApostaId.ToString(), string.Format("api/v1/resources/apostas/{0}/png", ap.ApostaId));
                }

                //Imagem
                await Utils.ShareImagesx(act, ids, "Apostas");

                Aposta.EnviarLog(rs, eventomotivo + " [fin:ok]");

                //Esconder Dialog
                act.HideProgressDialog();
            }
            catch (Exception e)
            {
                Aposta.EnviarLog(rs, (eventomotivo + " [err:erro compartilhando]"));

                //Esconder Dialog
                act.HideProgressDialog();
                Utils.Nada(e);

                // Repetir shows the progress dialog and shares again as a reshare; Desistir only
                // logs that the user gave up.
                GDialog.ShowOptions(act, "Erro Compartilhando Aposta", "Sorte Grande",
                     "Repetir", async () =>
                     {
                         //Mostrar dialog de enviando
                         act.ShowProgressDialog("Compartilhando a Aposta", true);
                         await CompartilharImagem(act, rs, true, motivo);
                     }, "Desistir", () =>
                     {
                         Aposta.EnviarLog(rs, eventomotivo + " [fin:desistiu]");
                     });
            }
        }

        /// <summary>
        /// Limpar aposta para proxima
        /// </summary>
        /// <param name="Req"></param>
        private void ResetAposta(EmitirLotinhaZenvivikReq Req)
        {
            if (LotinhaZenvivikAct != null)
            {
                // Clearing is delegated to the activity; Req is not used.
                LotinhaZenvivikAct.EmitirAposta();
            }
        }


        /// <summary>
        /// Imprimir
        /// </summary>
        /// <param name="act"></param>
        /// <param name="rs"></param>
        /// <param name="reimprimindo"></param>
        /// <param name="motivo"></param>
        private static async Task Imprimir(GActivity act, EmitirLotinhaZenvivikResp rs, bool reimprimindo, string motivo)
        {
            var eventomotivoimpressao = (reimprimindo ? "Reimpressão" : "Impressão") + (motivo == "" ? "" : " [mot:" + motivo + "]");

            //Imprimir
            try
            {
                GToast.Show("Imprimindo...", true);
                foreach (var ap in rs.Detalhes)
                {
                    // lf is -1 for slips of the first detail's extraction and 1 for the rest; hf
                    // is -1 for the last detail's extraction and 0 otherwise. Example: extractions
                    // A, B, C give A (-1,0), B (1,0), C (1,-1); a single detail gives (-1,-1).
                    int lf = ap.ExtracaoId == rs.Detalhes.First().ExtracaoId ? -1 : 1;
                    int hf = ap.ExtracaoId == rs.Detalhes.Last().ExtracaoId ? -1 : 0;
                    await GPrinter.Criar("").Imprimir(ap.Slip.Script, false, reimprimindo, lf, hf);
                }

                Aposta.EnviarLog(rs, eventomotivoimpressao + " [fin:ok]");

                //Esconder Dialog
                act.HideProgressDialog();
            }
            catch (Exception e)
            {
                Aposta.EnviarLog(rs, eventomotivoimpressao + " [err:erro imp]");

                //Esconder Dialog
                act.HideProgressDialog();
                Utils.Nada(e);

                // Repetir prints every detail again as a reprint, not only the slip that failed;
                // Desistir logs that the user gave up.
                GDialog.ShowOptions(act, "Erro Imprimindo", "Sorte Grande",
                     "Repetir", async () =>
                     {
                         //Mostrar dialog de enviando
                         act.ShowProgressDialog("Imprimindo a Aposta", true);
                         await Imprimir(act, rs, true, motivo);
                     }, "Desistir", () =>
                     {
                         Aposta.EnviarLog(rs, eventomotivoimpressao + " [fin:desistiu]");
                     });
            }
        }

        #endregion
    }
}
