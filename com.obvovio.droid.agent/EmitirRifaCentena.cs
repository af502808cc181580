/*
 * Holds the state of one hundreds-raffle ticket being built on an Android screen (chosen numbers,
 * draws, prize positions and stake), recomputes its totals, and sends it to the server. Every
 * selection method changes the lists, refreshes the activity's adapters and then calls Calcular,
 * which derives all monetary fields from VlRecebido and the agent's commission and prize tables.
 * The send path is SolicitarConfirmacaox, then EnviarRequisicao (builds, validates and checks for
 * a duplicate), then EnviarRequisicaoCore (posts and caches the result), then DirecionarSlip
 * (prints or shares). The Aposta.Ocupado flag, the cached "hashultimarc" and "ultimarcresp"
 * settings and the logsenvio list are shared across these steps.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

using Android.Views;
using Android.Widget;

using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.Aposta;
using static BelroVan.Pcl.Dto.TipoAposta;

namespace com.obvovio.droid.agent
{
    public class EmitirRifaCentena 
    {   
        /// <summary>
        /// Activity whose views and adapters this class updates; most UI writes are guarded by a
        /// null check, but the constructor and some selection methods use it or
        /// EmitirRifaCentenaAct.Currentx directly.
        /// </summary>
        EmitirRifaCentenaAct RifaCentenaAct;

        /// <summary>
        /// Copied unchanged into the request's Origem when the bet is sent.
        /// </summary>
        public ENOrigem Origem;
        /// <summary>
        /// Selected prize-position keys such as "1", "1a5" or "1aN"; selection code keeps at least
        /// one entry, and the count multiplies VlAPagar.
        /// </summary>
        public List<string> Corridas = new List<string>();

        /// <summary>
        /// Selected numbers from 1 to 999, capped at 50 by the selection methods;
        /// SelecionarCentenaDouble and the non-agency surprise path can add repeats.
        /// </summary>
        public List<Int32> Centenas = new List<Int32>();
        /// <summary>
        /// Selected draws, compared by their EI id; selection code never removes the last one.
        /// </summary>
        public List<ExtracaoWorkForceAux> Extracoes = new List<ExtracaoWorkForceAux>();        
        /// <summary>
        /// Stake per number, per draw and per prize position, persisted under "rcvl" by
        /// SetValorEspecie.
        /// </summary>
        public decimal VlRecebido;
        /// <summary>
        /// Fields below are outputs of Calcular and are copied into the request when sending.
        /// </summary>
        public Int32 QtJogo;
        public decimal VlApostaBruta;
        public decimal VlComissaoColocacao;
        public decimal VlRepasse;
        public decimal VlApostaLiquida;
        public decimal TxPremioCotado;
        public decimal VlPremioCotado;
        public decimal VlPremioMaximo;
        public decimal VlAPagar;
        /// <summary>
        /// Reference restored by Recuperar; when the reference field still equals it,
        /// EnviarRequisicao skips the server check for an existing reference.
        /// </summary>
        String referenciarecuperada = "";

        /// <summary>
        /// Log lines collected only once a send attempt has failed; they are flushed to the server
        /// after a later success or when the user gives up.
        /// </summary>
        List<string> logsenvio = new List<string>();

        /// <summary>
        /// Resets the reference and numbers, loads the default stake, and selects the first raffle
        /// draw and prize position "1". The default stake is set before a draw exists, so that
        /// first Calcular runs with no draws and VlAPagar is 0 until the later calls recompute it.
        /// </summary>
        public EmitirRifaCentena(EmitirRifaCentenaAct act)
        {
            RifaCentenaAct = act;
            RifaCentenaAct.tvcliente.Text = "";
            Centenas.Clear();            
            SetValorEspecie(GetVlRecebidoDefault());
            SelecionarExtracao(Contexto.Ctx.ExtracoesRifaCentena()[0]);
            Corridas.Clear();            
            SelecionarCorrida("1");
            Calcular();
        }

        /// <summary>
        /// Restores a previous bet's reference, numbers and stake into this screen. Numbers go
        /// through SelecionarCentenaDouble, so in agency-group mode none are re-added, and each
        /// number is still checked against the current draws' unavailable lists.
        /// </summary>
        public void Recuperar(RecuperarApostaReq r, RecuperarApostaRespDetalhe d)
        {
			if (r.Referencia != "")
            {
                RifaCentenaAct.tvcliente.Text = r.Referencia;
                referenciarecuperada = r.Referencia;
            }

            Centenas.Clear();
            foreach (int jdy in d.RifaCentena.Selecoes)
            {
                SelecionarCentenaDouble(jdy);
            }
            RifaCentenaAct.SurpresinhasAdp.NotifyDataSetChanged();

            SetValorEspecie(d.RifaCentena.VlApostaBruta);            

            Calcular();
        }

        /// <summary>
        /// Toggles a prize position. Deselecting the only position is ignored. A newly added
        /// position is kept only if every selected draw offers it, so the user cannot combine a
        /// position with a draw that lacks it.
        /// </summary>
        public void SelecionarCorrida(string c)
        {
            if (Corridas.Contains(c))
            {
                if (this.Corridas.Count == 1) return;
                this.Corridas.Remove(c);
            }
            else
            {
                Corridas.Add(c);
                if (!Contexto.Ctx.ValidarCorridaDisponivelEmTodasAsExtracoes(Extracoes, c)) this.Corridas.Remove(c);
            }

            RefreshCorridas();
            Calcular();
        }

        /// <summary>
        /// QtCorridas is the highest position count (Qtc) among all raffle draws, not just the
        /// selected ones. For example, with QtCorridas 7 the three buttons show "1º", "1º ao 5º"
        /// and "1º ao 7º"; with 5 only the first two are visible; with 4 only "1º" is visible.
        /// </summary>
        public void RefreshCorridas()
        {
            int QtCorridas = Contexto.Ctx.ExtracoesRifaCentena().Max(e => e.Qtc);
            RefreshCorridaButtom(EmitirRifaCentenaAct.Currentx.bt1corridas, "1", "1º", true);            
            RefreshCorridaButtom(EmitirRifaCentenaAct.Currentx.bt1a5corridas, "1a5", "1º ao 5º", (QtCorridas>4));
            RefreshCorridaButtom(EmitirRifaCentenaAct.Currentx.bt1axcorridas, "1a" + QtCorridas, "1º ao " + QtCorridas + "º", (QtCorridas > 5));                        
        }

        /// <summary>
        /// Invisible rather than Gone keeps the button's layout space. The Tag carries the position
        /// key so a click handler can pass it to SelecionarCorrida, and the selected state is read
        /// from Corridas.
        /// </summary>
        public void RefreshCorridaButtom(Button b, String corrida, string label, bool visible)
        {
            b.Visibility = visible ? ViewStates.Visible : ViewStates.Invisible;
            if (visible)
            {
                b.SetBackgroundResource(Corridas.Contains(corrida) ? Resource.Drawable.button_action : Resource.Drawable.button_inactive);
                b.SetTextColor(Corridas.Contains(corrida) ? EmitirRifaCentenaAct.CorForeSelecionada : EmitirRifaCentenaAct.CorForeNaoSelecionada);
                b.Text = label;
                b.Tag = corrida;
            }
        }

        /// <summary>
        /// Persisting the value lets agency-group mode reuse the last stake as the default on the
        /// next screen.
        /// </summary>
        public void SetValorEspecie(decimal vl)
        {
            VlRecebido = vl;
            Contexto.Ctx.ConfigApp.Save("rcvl", vl);
            Calcular();
        }

        /// <summary>
        /// Agency-group agents start from the last saved stake (0.00 if none), and others start
        /// from the table's minimum stake.
        /// </summary>
        public decimal GetVlRecebidoDefault()
        {
            if (Contexto.Ctx.isGrupoRifaAgencia)
            {
                return Contexto.Ctx.ConfigApp.Load("rcvl", 0.00M);
            }
            else
            {
                return Contexto.Ctx.PadraoAgenteLogado.TabelaRifaCentena.VlApostaMinima;
            }            
        }

        /// <summary>
        /// Toggles a number: an existing one is removed, and a new one is added only while fewer
        /// than 50 are chosen and no selected draw lists it as unavailable. When the limit is hit
        /// the request is silently ignored, and an unavailable number shows a toast from
        /// NumeroDisponivelEmTodasAsExtracoes.
        /// </summary>
        public void SelecionarCentena(Int32 d)
        {
            bool existe = ContemCentena(d);

            if (existe)
            {
                Centenas.Remove(d);
            }
            else if (Centenas.Count < 50)
            {                
                if (NumeroDisponivelEmTodasAsExtracoes(d))
                {
                    Centenas.Add(d);
                }
            }

            if (RifaCentenaAct != null)
            {
                RifaCentenaAct.CentenasAdp.RefreshNumeros(true);
                this.RifaCentenaAct.CentenasAdp.NotifyDataSetChanged();
            }
            Calcular();
        }

        public bool ContemCentena(Int32 d)
        {
            return Centenas.Contains(d);
        }

        /// <summary>
        /// Adds without toggling, so calling it twice with the same number stores it twice, which
        /// QuantidadeCentena then reports as 2. In agency-group mode it returns before touching the
        /// list, the adapters or Calcular.
        /// </summary>
        public void SelecionarCentenaDouble(Int32 d)
        {
            if (Contexto.Ctx.isGrupoRifaAgencia)
            {
                return;
            }
            else
            {
                if (Centenas.Count < 50)
                {
                    if (NumeroDisponivelEmTodasAsExtracoes(d))
                    {
                        Centenas.Add(d);
                    }                    
                }                
            }

            if (RifaCentenaAct != null)
            {
                RifaCentenaAct.CentenasAdp.RefreshNumeros(true);
                this.RifaCentenaAct.CentenasAdp.NotifyDataSetChanged();
            }
            Calcular();
        }

        /// <summary>
        /// Checks each selected draw's unavailable list and stops at the first draw containing the
        /// number, toasting that draw's date (for example "Número 123 - não disponível na extração
        /// 05/03 20:00"). With no draws selected it returns true.
        /// </summary>
        public bool NumeroDisponivelEmTodasAsExtracoes(Int32 numero)
        {
            foreach (ExtracaoWorkForceAux e in Extracoes)
            {
                List<int> indisponiveis = Contexto.Ctx.GetRifaJBNumerosIndisponiveis(ENTipo.RC, e.EI);
                if (indisponiveis.Contains(numero))
                {
                    GToast.Show(string.Format("Número {0} - não disponível na extração {1}", numero, e.DL.ToString("dd/MM HH:mm")), true);
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Unlike the other selection methods this does not call Calcular, so totals stay stale
        /// until the caller recalculates.
        /// </summary>
        public void ClearCentenas()
        {
            Centenas.Clear();
            if (RifaCentenaAct != null)
            {
                RifaCentenaAct.CentenasAdp.RefreshNumeros(true);
                this.RifaCentenaAct.CentenasAdp.NotifyDataSetChanged();
            }
        }

        /// <summary>
        /// Replaces the selection with qtd random numbers; Rnd.Next(1, 1000) yields 1 to 999
        /// because the upper bound is exclusive.
        /// </summary>
        public void SetSurpresinhas(int qtd)
        {
            Centenas.Clear();
            for (int i = 1; i <= qtd; i++)
            {
                int num = 0;
                // In agency-group mode numbers must be unique and available in every draw; the
                // loop stops early once no such number remains, so the do-while below cannot spin
                // forever. Each rejected draw of an unavailable number also raises a toast.
                if (Contexto.Ctx.isGrupoRifaAgencia)
                {
                    if (!Enumerable.Range(1, 999).Except(Centenas).Except(Extracoes.SelectMany(e => Contexto.Ctx.GetRifaJBNumerosIndisponiveis(ENTipo.RC, e.EI))).Any())
                        break;
                    do
                    {
                        num = Contexto.Ctx.Rnd.Next(1, 1000);
                    } while (this.ContemCentena(num) || !NumeroDisponivelEmTodasAsExtracoes(num));
                }
                else
                {
                    // Outside agency-group mode numbers are neither de-duplicated nor checked for
                    // availability, so repeats can occur.
                    num = Contexto.Ctx.Rnd.Next(1, 1000);
                }                

                // Iterations beyond 50 still draw a number but discard it, so asking for 60 yields
                // at most 50.
                if (Centenas.Count < 50) Centenas.Add(num);
            }
            GToast.Show("Centenas:" + string.Join(",", Centenas.OrderBy(e => e).ToList()), true, ToastLength.Long);
            EmitirRifaCentenaAct.Currentx.SurpresinhasAdp.NotifyDataSetChanged();

            if (RifaCentenaAct != null)
            {
                RifaCentenaAct.CentenasAdp.RefreshNumeros(true);
                this.RifaCentenaAct.CentenasAdp.NotifyDataSetChanged();
            }
            
            Calcular();
        }

        /// <summary>
        /// Counts occurrences rather than testing presence, which matters only when repeats were
        /// added.
        /// </summary>
        public int QuantidadeCentena(int d)
        {
            return Centenas.Where(x => x == d).Count();
        }

        /// <summary>
        /// Toggles a draw, matched by EI. Removing the only selected draw is ignored. A newly added
        /// draw is removed again if any chosen number is unavailable in it or any chosen position
        /// is not offered across the draws; List.Remove on an item already removed just returns
        /// false.
        /// </summary>
        public void SelecionarExtracao(ExtracaoWorkForceAux e)
        {            
            if (ContemExtracao(e))
            {
                if (Extracoes.Count == 1) return;
                Extracoes.Remove(Extracoes.FirstOrDefault(x => x.EI == e.EI));                
                EmitirRifaCentenaAct.Currentx.CentenasAdp.RefreshNumeros(true);
            }            
            else
            {
                Extracoes.Add(e);

                if (!Contexto.Ctx.ValidarNumerosDisponiveisEmTodasAsExtracoes(ENTipo.RC, Extracoes, this.Centenas))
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

            EmitirRifaCentenaAct.Currentx.CentenasAdp.RefreshNumeros(true);

            if (RifaCentenaAct != null)
            {
                this.RifaCentenaAct.ExtracoesAdp.NotifyDataSetChanged();
            }
            Calcular();
        }

        /// <summary>
        /// Matches by EI, so a different instance describing the same draw counts as selected.
        /// </summary>
        public bool ContemExtracao(ExtracaoWorkForceAux e)
        {
            return (Extracoes.FirstOrDefault(x => x.EI == e.EI) != null);            
        }        
        
        
        /// <summary>
        /// Derives all totals from VlRecebido and the logged-in agent's table. Example: VlRecebido
        /// 10.00, fixed commission 0, rate 20 gives commission 2.00; with no repasse, the net stake
        /// is 8.00; with FtPremio 500, the quoted prize is 4000.00 and TxPremioCotado is 500.
        /// Errors are shown as a toast instead of propagating, and CalculoChanged is raised only
        /// after a successful pass with an agent.
        /// </summary>
        public void Calcular()
        {
            String debugString = "a";
            try
            {                
                if (RifaCentenaAct != null)
                {
                    RifaCentenaAct.ivfinalizar.Visibility = (Centenas.Count > 0 && Contexto.Ctx.HasAgente
                                                                    && Contexto.Ctx.PermissaoLiberada("EMITIRRC_WF")).ViewStateTrueVisibleFalseInvisible();
                }

                // Without an agent the monetary fields keep their previous values, and only the
                // display is refreshed.
                if (!Contexto.Ctx.HasAgente)
                {
                    AtualizarUi();
                    return;
                }

                PadraoAgenteWorkForce pa = Contexto.Ctx.PadraoAgenteLogado;
                
                QtJogo = Centenas.Count;
                if (RifaCentenaAct != null)
                {
                    RifaCentenaAct.tvfaixa.Text = Centenas.Count.ToString("00");
                }
                VlApostaBruta = this.VlRecebido;
                VlComissaoColocacao = pa.VlComissaoColocacao + Math.Round(VlApostaBruta * pa.TxComissaoColocacao / 100, 2);                
                // VlRepasse is not computed here; EnviarRequisicao sets it from the service cost
                // before recalculating.
                VlApostaLiquida = VlApostaBruta - VlComissaoColocacao - VlRepasse;

                //CALCULANDO PREMIO
                VlPremioCotado = Math.Round(VlApostaLiquida 
                                                * (decimal)Contexto.Ctx.PadraoAgenteLogado.TabelaRifaCentena.FtPremio, 2);
                // Guards the division when the net stake is zero.
                TxPremioCotado = VlApostaLiquida == 0 ? 0.00M : Math.Round(VlPremioCotado / VlApostaLiquida, 2);



                VlPremioMaximo = VlPremioCotado;
                // Total charged multiplies the per-unit stake by every selection. For example, 2
                // draws × 2.00 × 3 numbers × 1 position = 12.00. The prize above is per unit and
                // is not multiplied.
                VlAPagar = Extracoes.Count * VlApostaBruta * Centenas.Count * Corridas.Count;
                AtualizarUi();

                if (CalculoChanged != null)
                {
                    CalculoChanged(this, new System.EventArgs());
                }
            }
            catch (Exception ex)
            {
                GToast.Show(ex.Message + " " + debugString, true);
            }
        }
        
        /// <summary>
        /// Overwrites the finalize-button visibility set at the start of Calcular, adding the
        /// condition that no send is in progress (Aposta.Ocupado).
        /// </summary>
        void AtualizarUi()
        {
            if (RifaCentenaAct != null)
            {
                RifaCentenaAct.tvvaloraposta.Text = "R$ " + VlApostaBruta.ToString("#,##0.00");
                RifaCentenaAct.tvpremio.Text = "R$ " + VlPremioMaximo.ToString("#,##0.00");
                RifaCentenaAct.tvvalorapagar.Text = "R$ " + VlAPagar.ToString("#,##0.00");

                RifaCentenaAct.ivexcluir.Visibility = ((QtJogo > 0 && !Aposta.Ocupado).ViewStateTrueVisibleFalseInvisible());
                RifaCentenaAct.ivfinalizar.Visibility = (!Aposta.Ocupado
                                                            && Centenas.Count > 0 
                                                            && Contexto.Ctx.HasAgente
                                                            && Contexto.Ctx.PermissaoLiberada("EMITIRRC_WF")).ViewStateTrueVisibleFalseInvisible();

                RifaCentenaAct.gvcentenas.Visibility = ViewStates.Visible;
            }
        }

        public delegate void CalculoChangedEventHandler(object sender, System.EventArgs v);
        public event CalculoChangedEventHandler CalculoChanged;
        

        /// <summary>
        /// Throws on an out-of-range stake or on a selection count outside 1 to 50. The request is
        /// built and checked first, so these errors surface before any network call.
        /// </summary>
        public void Validar(EmitirRifaCentenaReq r)
        {
            ValidarValor(r.VlApostaBruta, true);
            if (Centenas.Count == 0 || Centenas.Count > 50) throw new Exception("Qtd Centenas Inválida !!!");
        }

        /// <summary>
        /// Checks minimum, maximum, then, if an increment is set, that the amount above the minimum
        /// is a whole number of increments. Example: minimum 1.00, increment 0.50, value 2.25 gives
        /// 1.25/0.50 = 2.5, and Convert.ToInt32 returns 2, so it is rejected; value 2.50 gives
        /// exactly 3 and passes. It returns true when valid, otherwise throws or returns false as
        /// requested.
        /// </summary>
        public bool ValidarValor(decimal vl, bool throwError)
        {
            String err = "";

            if (vl < Contexto.Ctx.PadraoAgenteLogado.TabelaRifaCentena.VlApostaMinima)
            {
                err = "Vl Aposta Mínima: " + Contexto.Ctx.PadraoAgenteLogado.TabelaRifaCentena.VlApostaMinima.ToString("n2");
            }
            else if (vl > Contexto.Ctx.PadraoAgenteLogado.TabelaRifaCentena.VlApostaMaxima)
            {
                err = "Vl Aposta Máxima: " + Contexto.Ctx.PadraoAgenteLogado.TabelaRifaCentena.VlApostaMaxima.ToString("n2");
            }
            else if (Contexto.Ctx.PadraoAgenteLogado.TabelaRifaCentena.VlIncremento > 0)
            {
                decimal df = vl - Contexto.Ctx.PadraoAgenteLogado.TabelaRifaCentena.VlApostaMinima;
                decimal dh = df / Contexto.Ctx.PadraoAgenteLogado.TabelaRifaCentena.VlIncremento;

                if (dh != Convert.ToInt32(dh))
                {
                    err = "Vl Aposta Inválido";
                }
            }
            
            if (err == "") return true;

            if (throwError) throw new Exception(err);

            return false;
        }

        /// <summary>
        /// Builds the confirmation text: stake, count, optional position and draw counts, total,
        /// then the positions line. Each number follows it in ascending order after a space,
        /// zero-padded to three digits (7 prints as 007).
        /// </summary>
        public String GetResumo()
        {
            String r = "Valor " + (this.Centenas.Count>1?"p/":" da") + " Aposta: " + VlApostaBruta.ToString("n2");
            r += Environment.NewLine + "Qtd Centenas: " + QtJogo.ToString("00");
            if (Corridas.Count>1) r += Environment.NewLine + "Qtd Prêmios: " + Corridas.Count.ToString("00");
            if (Extracoes.Count > 1) r += Environment.NewLine + "Qtd.Extrações: " + Extracoes.Count.ToString();
            r += Environment.NewLine + ("VALOR A PAGAR: " + VlAPagar.ToString("#,##0.00")) + Environment.NewLine;
            String g = "Prêmios: " + String.Join(",", Corridas) + Environment.NewLine;
            foreach (Int32 x in Centenas.OrderBy(X => X).ToList())
            {
                if (g == "")
                {
                    g += x.ToString("000");
                }
                else
                {
                    g += " " + x.ToString("000");
                }
            }
            r += Environment.NewLine + "Aposta: " + Environment.NewLine + g + Environment.NewLine ;
            return r;
        }        

        /// <summary>
        /// The Aposta helper receives the summary, the stake and the table's VlApostaAConfirmar
        /// amount. Its callback starts the send with the duplicate flag false, so a repeat of the
        /// last bet still prompts.
        /// </summary>
        public void SolicitarConfirmacaox(GActivity act)
        {
            Aposta.SolicitarConfirmacaox(ENTipo.RC, act,
                        this.GetResumo(), VlApostaBruta, Contexto.Ctx.PadraoAgenteLogado.TabelaRifaCentena.VlApostaAConfirmar,
                        async (c) =>
                        {
                            await EnviarRequisicao(act, c, false);
                        }, "Enviando a Aposta");
        }

        /// <summary>
        /// Prepares and validates the request, then hands it to EnviarRequisicaoCore. Any exception
        /// before the hand-off hides the progress dialog, clears Aposta.Ocupado and shows an error
        /// dialog.
        /// </summary>
        public async Task EnviarRequisicao(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada)
        {
            try
            {
                // Recalculates when there is a service cost, or when an earlier cost must be reset
                // to zero, so the request carries consistent net and prize values.
                if (cfgconf.GetCustoServicos() > 0 || VlRepasse != 0)
                {
                    this.VlRepasse = cfgconf.GetCustoServicos();
                    Calcular();
                }

                EmitirRifaCentenaReq Req = new EmitirRifaCentenaReq();

                Req.Origem = this.Origem;
                if (Contexto.Ctx.ModoOperacao == ENModoOperacao.Treinamento)
                {
                    GToast.Show("Aposta Em MODO TREINAMENTO");
                }                

                // The printer is tested before anything is sent, so a printer fault aborts the
                // send instead of leaving a registered bet without a slip.
                if (cfgconf.DestinoSlip == ENDestinoSlip.Impressao)
                {
                    GToast.Show("Testando Impressora...", true);
                    await GPrinter.Criar("").TesteConexaoz();
                    Req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
                }
                else
                {
                    Req.ModeloImpressora = BelroVan.Pcl.Dto.Impressora.ENModelo.Nenhuma;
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

				Req.TipoApostaId = ENTipo.RC;
				Req.DestinoSlip = cfgconf.DestinoSlip;
                if (this.RifaCentenaAct != null)
                {
                    Req.Referencia = RifaCentenaAct.tvcliente.Text;
                }
                Req.VlRecebido = this.VlRecebido;
                Req.FinalizadoraId = Finalizadora.FinalizadoraIdEspecie;
                Req.QtJogo = this.QtJogo;                
                Req.VlApostaBruta = this.VlApostaBruta;                
                Req.VlComissaoColocacao = this.VlComissaoColocacao;
                Req.VlRepasse = this.VlRepasse;
                Req.VlApostaLiquida = this.VlApostaLiquida;
                Req.TxPremioCotado = this.TxPremioCotado;
                Req.VlPremioCotado = this.VlPremioCotado;
                Req.VlPremioMaximo = this.VlPremioMaximo;
                
                Req.Corridas = string.Join(",", Corridas);
                Req.Selecoes = this.Centenas.OrderBy(x => x).ToList();
                Req.Extracoes = new List<long>();
                Req.Extracoes.AddRange(Extracoes.Select(x => x.EI));                

                Req.Telefone = cfgconf.NumeroTelefone;
                Req.Processamento = cfgconf.GetProcessamento();
                Req.VersaoJogo = "1";

                
                // Only references containing "..." are checked against the server, and a reference
                // restored by Recuperar is exempt so the same client can be reused.
                if (Req.Referencia.Contains("...") && this.referenciarecuperada != Req.Referencia)
                {
                    if (await Aposta.ReferenciaExiste(Req.Referencia, ENTipo.RC))
                    {
                        throw new Exception("Cliente...Perfil Já Existe!!!");
                    }
                }

                Validar(Req);

                // The hash of this request is compared with the hash stored after the last
                // successful send, to detect an identical repeat bet.
                String hashaposta = Req.GetMD5DuplicidadeHash();                
                GToast.Show(hashaposta + "<>" + Contexto.Ctx.ConfigApp.Load("hashultimarc", ""), true);
                if (Contexto.Ctx.ConfigApp.Load("hashultimarc", "") == hashaposta)
                {                    
                    // On the confirmed second pass the marker is appended to Processamento. On the
                    // first pass the busy flag and dialog are released before asking, because
                    // confirming re-enters this method with apostaigualautorizada true and
                    // rebuilds the request.
                    if (apostaigualautorizada)
                    {
                        Req.Processamento += "#igualaut#";
                    }
                    else
                    {
                        Aposta.Ocupado = false;

                        act.HideProgressDialog();
                        Aposta.SolicitarConfirmacaoApostaIgual(act, async (int c) =>
                        {
                            await EnviarRequisicao(act, cfgconf, true);
                        }, async (int c) => { });
                        return;
                    }
                }


                // A fresh NSU and an empty log list are set once per bet; retries in
                // EnviarRequisicaoCore reuse the same request and NSU.
                Contexto.Ctx.SaveTpUltDoc("");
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

        /// <summary>
        /// Sends the collected lines from newest to oldest. Without a server response they are
        /// logged against id 0 together with the request's NSU.
        /// </summary>
        void EnviarLogsEnvio(EmitirRifaCentenaReq Req, EmitirRifaCentenaResp resp)
        {
            for (int i = logsenvio.Count - 1; i >= 0; i--)
            {
                if (resp == null)
                    Aposta.EnviarLog(0L, logsenvio[i], Req.Nsu2);
                else
                    Aposta.EnviarLog(resp, logsenvio[i], Req.Nsu2);
            }
        }

        /// <summary>
        /// Posts the request, and the enviada flag splits failures into two cases. Before a
        /// response the user may retry the same request or give up. After a response the bet is
        /// registered, so only a toast is shown and no resend is offered.
        /// </summary>
        private async Task EnviarRequisicaoCore(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada, String hashaposta, EmitirRifaCentenaReq Req, bool retry)
        {
            bool enviada = false;
            try
            {
                if (retry) act.ShowProgressDialog("Enviando a Aposta");
                // logsenvio is non-empty only after an earlier failure, so this marks a retry in
                // the log trail.
                if (logsenvio.Count > 0) logsenvio.Add("Nova tentativa de envio da aposta para o servidor");

                EmitirRifaCentenaResp Resp = await Contexto.Ctx.RestClient
                            .Post<EmitirRifaCentenaReq, EmitirRifaCentenaResp>("api/v1/root/aposta/emitir/RifaCentena", Req);
                enviada = true;

                Aposta.Ocupado = false;

                if (logsenvio.Count > 0)
                {
                    logsenvio.Add("Resposta do servidor agora chegou no tablet ok");
                    EnviarLogsEnvio(Req, Resp);
                }

                // The previous response must be read from "ultimarcresp" before it is overwritten
                // below, so both the new and the earlier bet get the duplicate-confirmation log.
                if (apostaigualautorizada)
                {
                    try
                    {
                        Aposta.EnviarLog(Resp, "Aposta igual a anterior confirmada p/agente [igualant:sim]");
                        EmitirRifaCentenaResp Rant = Utils.DeserializeFromString<EmitirRifaCentenaResp>(Contexto.Ctx.ConfigApp.Load("ultimarcresp"));
                        Aposta.EnviarLog(Rant, "Aposta igual a posterior confirmada p/agente [igualpost:sim]");
                    }
                    catch (Exception ex)
                    {
                        GToast.Show(ex, "Logando Igual Autorizada", true, true);
                    }
                }
                

                //CACHANDO O ÚLTIMO JOGO EMITIDO                
                Contexto.Ctx.ConfigApp.Save("ultimarcresp", Resp.SerializeToString());
                // These cached values feed the duplicate check on the next send and later slip
                // recovery.
                Contexto.Ctx.SaveTpUltDoc("rc");
                Contexto.Ctx.ConfigApp.Save("hashultimarc", hashaposta);

                String locs = "Localizadores:" + Environment.NewLine;
                foreach (EmitirRifaCentenaRespDetalhe dr in Resp.Detalhes)
                {
                    // Marks the sent numbers unavailable locally for each draw the server
                    // accepted, so later selections reject them without a refresh.
                    Contexto.Ctx.AddRifaJBNumeroIndisponivel(Req.TipoApostaId, dr.ExtracaoId, Req.Selecoes);
                    locs += dr.Localizador.GetMascaraLocalizador() + Environment.NewLine;
                }

                GToast.Show("Aposta: " + locs + Environment.NewLine + "Sld Disp:" + Resp.SaldoLimite.ToString("n2"), true);

                //LIMPANDO A TELA APÓS A EMISSÃO DO JOGO
                ResetAposta(Req);

                // The screen is reset before the slip is handled; the slip uses only the response,
                // not this object's state.
                await DirecionarSlip(act, Resp, false, "");
                
                act.HideProgressDialog();                
                // Only the first detail's processing result is handled.
                Aposta.TratarRetornoProcessamento(Resp.Detalhes[0]);

            }
            catch (Exception ex)
            {
                if (enviada)
                {
                    act.HideProgressDialog();
                    Aposta.Ocupado = false;
                    GToast.Show(ex, "Aposta registrada no servidor", true);
                    return;
                }

                logsenvio.Add("Houve um erro enviando a aposta para os nosso servidores." + ex.Message + " " + ex.StackTrace.ToString());

                act.HideProgressDialog();
                Aposta.Ocupado = false;

                GDialog.ShowOptions(act, "Houve um erro enviando a aposta para os nosso servidores." + Environment.NewLine + Environment.NewLine + ex.Message,
                                        "Atenção!!!", "Repetir", async () =>
                                        {
                                            // Retrying reuses the same request, hash and NSU, and
                                            // the true flag reopens the progress dialog.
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
        /// Delegates to the activity's EmitirAposta, which is expected to start a fresh ticket;
        /// nothing happens without an activity.
        /// </summary>
        void ResetAposta(EmitirRifaCentenaReq Req)
        {            
            if (RifaCentenaAct != null)
            {
                RifaCentenaAct.EmitirAposta();
            }
        }

        /// <summary>
        /// The destination is read from the first detail only and applied to all details. For link
        /// sharing, one text lists each draw's date and query URL.
        /// </summary>
        public static async Task DirecionarSlip(GActivity act, EmitirRifaCentenaResp rs, bool reimprimindo, String motivo)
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
                await Aposta.CompartilharLinkx(act, rs.Detalhes.Select(e => e.ApostaId).ToList(), ENTipo.RC.GetLabel() + "\n"
                                                            + string.Join("", rs.Detalhes.Select(e => "Extração em " + e.ExtracaoData.ToString("dd/MM HH:mm")
                                                            + "\n " + e.UrlConsulta + "\n\n").ToList()), reimprimindo, "");
            }

        }

        /// <summary>
        /// Builds one image resource path per bet id and shares them together. On failure the user
        /// can retry, which re-enters with reimprimindo true so logs read as re-sharing, or give
        /// up, which is logged.
        /// </summary>
        private static async Task CompartilharImagem(GActivity act, EmitirRifaCentenaResp rs, bool reimprimindo, String motivo)
        {
            String logdebug = (reimprimindo ? "Recompartilhamento" : "Compartilhamento") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {
                GToast.Show("Baixando imagens...", true);

                Aposta.EnviarLog(rs, logdebug + " [selecionou compartilhar imagem]");

                Dictionary<String, String> images = new Dictionary<string, string>();
                foreach (EmitirRifaCentenaRespDetalhe d in rs.Detalhes)
                {
                    images.Add(d.ApostaId.ToString(), string.Format("api/v1/resources/apostas/{0}/png", d.ApostaId));
                }

                await Utils.ShareImagesx(act, images, "Apostas");

                Aposta.EnviarLog(rs, logdebug + " [fin:ok]");
                act.HideProgressDialog();
            }
            catch (Exception ex)
            {
                Aposta.EnviarLog(rs, logdebug + " [err:erro compartilhando]");
                act.HideProgressDialog();
                Utils.Nada(ex);
                
                GDialog.ShowOptions(act, "Erro Compartilhando Aposta", "PLAY bet", "Repetir", async () =>
                {
                    act.ShowProgressDialog("Compartilhando a Aposta");
                    await CompartilharImagem(act, rs, true, motivo); 
                }, "Desistir", () => { Aposta.EnviarLog(rs, logdebug + " [fin:desistiu]"); });
            }
        }        

        /// <summary>
        /// Prints one slip per detail in order. The first detail gets first -1 and others 1, and
        /// the last gets last -1 and others 0. For details A, B and C this gives (-1,0), (1,0) and
        /// (1,-1); a single detail gets (-1,-1). A failure offers a full reprint of all details.
        /// </summary>
        private static async Task Imprimir(GActivity act, EmitirRifaCentenaResp rs, bool reimprimindo, String motivo)
        {
            String logdebug = (reimprimindo ? "Reimpressão" : "Impressão") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {
                GToast.Show("Imprimindo...", true);

                foreach (var x in rs.Detalhes)
                {
                    int first = (x.ExtracaoId == rs.Detalhes.First().ExtracaoId) ? -1 : 1;
                    int last = (x.ExtracaoId == rs.Detalhes.Last().ExtracaoId) ? -1 : 0;
                    await GPrinter.Criar("").Imprimir(x.Slip.Script, false, reimprimindo, first, last);
                }                
                Aposta.EnviarLog(rs, logdebug + " [fin:ok]");
                act.HideProgressDialog();
            }
            catch (Exception ex)
            {
                Aposta.EnviarLog(rs, logdebug + " [err:erro imp]");
                act.HideProgressDialog();
                Utils.Nada(ex);
                GDialog.ShowOptions(act, "Erro Imprimindo Aposta", "PLAY bet", "Repetir", async () =>
                    {
                        act.ShowProgressDialog("Imprimindo a Aposta");
                        await Imprimir(act, rs, true, motivo); 
                        
                    }, "Desistir", () => { Aposta.EnviarLog(rs, logdebug + " [fin:desistiu]"); });
            }
        }        

    }
}
