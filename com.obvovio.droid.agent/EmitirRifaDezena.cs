/*
 * Holds the state of a bet being built on one Android screen (selected numbers, prize positions,
 * extractions and stake), recomputes every amount through Calcular after each change, and sends
 * the result to the server. Each Selecionar/Set method changes one list or value, refreshes the
 * screen's adapters and then calls Calcular, which copies the totals into the screen and raises
 * CalculoChanged. Sending runs SolicitarConfirmacaox, then EnviarRequisicao (checks, request
 * building, duplicate detection), then EnviarRequisicaoCore (POST, retries, logging), and ends in
 * DirecionarSlip, which prints or shares the slip. The hash and response of the last accepted bet
 * are kept in ConfigApp so the next send can spot a repeat.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelroVan.Pcl.Dto;
using Android.Widget;
using Android.Views;
using System.Threading.Tasks;
using Android.App;
using static BelroVan.Pcl.Dto.Aposta;
using static BelroVan.Pcl.Dto.TipoAposta;
using Newtonsoft.Json;

namespace com.obvovio.droid.agent
{
    public class EmitirRifaDezena
    {
        /// <summary>
        /// The screen this instance drives; most UI updates are skipped when it is null.
        /// </summary>
        private EmitirRifaDezenaAct RifaDezenaAct;
        public event CalculoChangedEventHandler CalculoChanged;
        public delegate void CalculoChangedEventHandler(object sender, EventArgs v);
        public ENOrigem Origem;
        /// <summary>
        /// Prize positions as tags such as "1", "1a5" or "1a{max}"; SelecionarCorrida never lets
        /// the list drop to zero entries.
        /// </summary>
        public List<string> Corridas = new List<string>();
        /// <summary>
        /// Selected numbers, at most 50; duplicates can occur through SelecionarDezenaDouble and
        /// the non-agency branch of SetSurpresinhas, which is why QuantidadeDezena counts
        /// occurrences.
        /// </summary>
        public List<int> Dezenas = new List<int>();
        public List<ExtracaoWorkForceAux> Extracoes = new List<ExtracaoWorkForceAux>();
        public decimal VlRecebido;
        public int QtJogo;
        public decimal VlApostaBruta;
        public decimal VlComissaoColocacao;
        public decimal VlRepasse = 0;
        public decimal VlApostaLiquida;
        public decimal TxPremioCotado;
        public decimal VlPremioCotado;
        public decimal VlPremioMaximo;
        public decimal VlAPagar;
        /// <summary>
        /// Reference loaded by Recuperar; a send with this same reference skips the server
        /// existence check.
        /// </summary>
        private string referenciarecuperada = "";
        /// <summary>
        /// Every setup call ends in Calcular, so amounts are recomputed several times here; the
        /// first pass runs before any extraction is selected, giving a VlAPagar of 0 until
        /// SelecionarExtracao adds one.
        /// </summary>
        public EmitirRifaDezena(EmitirRifaDezenaAct act)
        {
            RifaDezenaAct = act;
            RifaDezenaAct.tvcliente.Text = "";
            Dezenas.Clear();
            SetValorEspecie(GetVlRecebidoDefault());
            SelecionarExtracao(Contexto.Ctx.ExtracoesRifaDezena()[0]);
            Corridas.Clear();
            SelecionarCorrida("1");
            Calcular();
        }

        /// <summary>
        /// Rebuilds a stored bet: the reference goes into the client field, the numbers are
        /// re-added one by one and the stored gross amount becomes the stake.
        /// </summary>
        public void Recuperar(RecuperarApostaReq r, RecuperarApostaRespDetalhe d)
        {
            if (r.Referencia != "")
            {
                RifaDezenaAct.tvcliente.Text = r.Referencia;
                referenciarecuperada = r.Referencia;
            }
            // Numbers go through SelecionarDezenaDouble, which keeps repeats but returns at once
            // in the agency group, so there the rebuilt list stays empty.
            Dezenas.Clear();
            foreach (var di in d.RifaDezena.Selecoes)
            {
                SelecionarDezenaDouble((int)di);
            }
            RifaDezenaAct.SurpresinhasAdp.NotifyDataSetChanged();
            SetValorEspecie(d.RifaDezena.VlApostaBruta);
            Calcular();
        }

        /// <summary>
        /// Toggles a prize position: removing the only one left is refused, and an added one is
        /// taken out again if the context reports it unavailable in any selected extraction.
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
            // The largest Qtc among the extractions sets the third button; with a maximum of 7 it
            // is tagged "1a7", labelled "1º ao 7º" and shown because 7 > 5, while the "1a5" button
            // shows because 7 > 4.
            var maxcorrida = Contexto.Ctx.ExtracoesRifaDezena().Max(e => e.Qtc);
            RefreshCorridaButtom(EmitirRifaDezenaAct.Currentx.bt1corridas, "1", "1º", true);
            RefreshCorridaButtom(EmitirRifaDezenaAct.Currentx.bt1a5corridas, "1a5", "1º ao 5º", maxcorrida > 4);
            RefreshCorridaButtom(EmitirRifaDezenaAct.Currentx.bt1axcorridas, $"1a{maxcorrida}", $"1º ao {maxcorrida}º", maxcorrida > 5);
        }
        /// <summary>
        /// The tag set here is the corrida value SelecionarCorrida receives; Invisible keeps the
        /// button's layout space, unlike Gone.
        /// </summary>
        public void RefreshCorridaButtom(Button b, string corrida, string label, bool visible)
        {
            b.Visibility = visible ? Android.Views.ViewStates.Visible : Android.Views.ViewStates.Invisible;
            if (visible)
            {
                b.SetBackgroundResource(Corridas.Contains(corrida) ? Resource.Drawable.rdezenaitem_selecionado : Resource.Drawable.rdezenaitem);
                b.SetTextColor(Corridas.Contains(corrida) ? EmitirRifaDezenaAct.CorForeSelecionada : EmitirRifaDezenaAct.CorForeNaoSelecionada);
                b.Text = label;
                b.Tag = corrida;
            }
        }

        /// <summary>
        /// The stake is also saved under "rdvl" so GetVlRecebidoDefault can restore it for the
        /// agency group on the next screen.
        /// </summary>
        public void SetValorEspecie(decimal vl)
        {
            VlRecebido = vl;
            Contexto.Ctx.ConfigApp.Save("rdvl", vl);
            Calcular();
        }

        /// <summary>
        /// Agency group gets the last saved stake (0 if never saved); others start at the table's
        /// minimum bet.
        /// </summary>
        public decimal GetVlRecebidoDefault()
        {
            if (Contexto.Ctx.isGrupoRifaAgencia)
            {
                return Contexto.Ctx.ConfigApp.Load<decimal>("rdvl", 0);
            }

            return Contexto.Ctx.PadraoAgenteLogado.TabelaRifaDezena.VlApostaMinima;

        }

        /// <summary>
        /// Toggles one number: a present one is removed, an absent one is added only while fewer
        /// than 50 are held and no selected extraction lists it as unavailable.
        /// </summary>
        public void SelecionarDezena(int d)
        {
            if (ContemDezena(d))
            {
                Dezenas.Remove(d);
            }
            else if (Dezenas.Count < 50 && NumeroDisponivelEmTodasAsExtracoes(d))
            {
                Dezenas.Add(d);
            }

            if (RifaDezenaAct != null)
            {
                RifaDezenaAct.DezenasAdp.RefreshNumeros(true);
                RifaDezenaAct.DezenasAdp.NotifyDataSetChanged();
            }
            Calcular();
        }
        public bool ContemDezena(int d)
        {
            return Dezenas.Contains(d);
        }

        /// <summary>
        /// Adds without checking presence, so the same number can appear more than once; the 50 cap
        /// and availability check still apply.
        /// </summary>
        public void SelecionarDezenaDouble(int d)
        {
            if (Contexto.Ctx.isGrupoRifaAgencia)
            {
                return;
            }
            if (Dezenas.Count < 50 && NumeroDisponivelEmTodasAsExtracoes(d))
            {
                Dezenas.Add(d);
            }

            if (RifaDezenaAct != null)
            {
                RifaDezenaAct.DezenasAdp.RefreshNumeros(true);
                RifaDezenaAct.DezenasAdp.NotifyDataSetChanged();
            }
            Calcular();
        }

        /// <summary>
        /// Unlike the other mutators this does not call Calcular, so totals stay stale until the
        /// next recalculation.
        /// </summary>
        public void ClearDezenas()
        {
            Dezenas.Clear();

            if (RifaDezenaAct != null)
            {
                RifaDezenaAct.DezenasAdp.RefreshNumeros(true);
                RifaDezenaAct.DezenasAdp.NotifyDataSetChanged();
            }
        }

        /// <summary>
        /// Shows a toast naming the first extraction that blocks the number and stops there; with
        /// no extractions selected every number passes.
        /// </summary>
        public bool NumeroDisponivelEmTodasAsExtracoes(int numero)
        {
            foreach (var e in Extracoes)
            {
                var numerosindisponiveisrd = Contexto.Ctx.GetRifaJBNumerosIndisponiveis(ENTipo.RD, e.EI);
                if (numerosindisponiveisrd.Contains(numero))
                {
                    GToast.Show($"Número {numero} - não disponível na extração {e.DL.ToString("dd/MM HH:mm")}", true);
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Replaces the selection with qtd random numbers from 1 to 99 (Random.Next excludes the
        /// upper bound 100).
        /// </summary>
        public void SetSurpresinhas(int qtd)
        {
            Dezenas.Clear();
            for (int i = 1; i <= qtd; i++)
            {
                int num = 0;
                if (Contexto.Ctx.isGrupoRifaAgencia)
                {
                    // The agency group needs distinct numbers that are free everywhere. If no free
                    // number remains, no further numbers are drawn.
                    if (!Enumerable.Range(1, 99).Except(Dezenas).Except(Extracoes.SelectMany(e => Contexto.Ctx.GetRifaJBNumerosIndisponiveis(ENTipo.RD, e.EI))).Any())
                    {
                        break;
                    }
                    do
                    {
                        // Each rejected draw that fails the availability check raises another
                        // toast from NumeroDisponivelEmTodasAsExtracoes.
                        num = Contexto.Ctx.Rnd.Next(1, 100);
                    } while (ContemDezena(num) || !NumeroDisponivelEmTodasAsExtracoes(num));
                }
                else
                {
                    // Outside the agency group draws are neither checked for availability nor for
                    // repeats.
                    num = Contexto.Ctx.Rnd.Next(1, 100);
                }

                // Draws past the 50 cap are made but not kept, so qtd above 50 yields 50 numbers.
                if (Dezenas.Count < 50)
                {
                    Dezenas.Add(num);
                }
            }

            EmitirRifaDezenaAct.Currentx.SurpresinhasAdp.NotifyDataSetChanged();
            if (RifaDezenaAct != null)
            {
                RifaDezenaAct.DezenasAdp.RefreshNumeros(true);
                RifaDezenaAct.DezenasAdp.NotifyDataSetChanged();
            }

            if (RifaDezenaAct != null)
            {
                RifaDezenaAct.DezenasAdp.NotifyDataSetChanged();
            }
            Calcular();
        }

        /// <summary>
        /// Counts repeats of d, e.g. 2 for a list holding 7 twice.
        /// </summary>
        public int QuantidadeDezena(int d)
        {
            return Dezenas.Where(x => x == d).Count();
        }
        /// <summary>
        /// Toggles an extraction by EI; the last one cannot be removed, and an added one is dropped
        /// if a held number or any chosen prize position is unavailable in it.
        /// </summary>
        public void SelecionarExtracao(ExtracaoWorkForceAux e)
        {
            if (ContemExtracao(e))
            {
                if (Extracoes.Count == 1)
                {
                    return;
                }
                // Removal goes by EI rather than reference, since the passed instance may differ
                // from the stored one.
                Extracoes.Remove(Extracoes.Where(x => x.EI == e.EI).FirstOrDefault());

                EmitirRifaDezenaAct.Currentx.DezenasAdp.RefreshNumeros(true);
            }
            else
            {
                Extracoes.Add(e);
                if (!Contexto.Ctx.ValidarNumerosDisponiveisEmTodasAsExtracoes(ENTipo.RD, Extracoes, Dezenas))
                {
                    Extracoes.Remove(e);
                }
                foreach (var c in Corridas)
                {
                    if (!Contexto.Ctx.ValidarCorridaDisponivelEmTodasAsExtracoes(Extracoes, c))
                    {
                        Extracoes.Remove(e);
                    }
                }
            }
            EmitirRifaDezenaAct.Currentx.DezenasAdp.RefreshNumeros(true);
            RifaDezenaAct.ExtracoesAdp.NotifyDataSetChanged();

            Calcular();
        }
        public bool ContemExtracao(ExtracaoWorkForceAux e)
        {
            return Extracoes.FirstOrDefault(x => x.EI == e.EI) != null;
        }

        /// <summary>
        /// Derives every amount from VlRecebido and the logged agent's table; a thrown exception
        /// only raises a toast, leaving fields partly updated.
        /// </summary>
        public void Calcular()
        {
            string fase = "a";
            try
            {
                if (RifaDezenaAct != null)
                {
                    // Set before the agent check so the finish button is hidden even when the
                    // method returns early below.
                    RifaDezenaAct.ivfinalizar.Visibility = (Dezenas.Count > 0 && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRRD_WF")) ? ViewStates.Visible : ViewStates.Invisible;
                }


                // Without an agent only the screen is refreshed, with whatever amounts were last
                // computed.
                if (!Contexto.Ctx.HasAgente)
                {
                    AtualizarUi();
                    return;
                }

                var pc = Contexto.Ctx.PadraoAgenteLogado;

                QtJogo = Dezenas.Count;
                if (RifaDezenaAct != null)
                {
                    RifaDezenaAct.tvfaixa.Text = Dezenas.Count.ToString("00");
                }
                VlApostaBruta = VlRecebido;
                // Fixed commission plus a percentage of the stake: stake 10.00, fixed 0.50 and
                // rate 10 give 0.50 + 1.00 = 1.50.
                VlComissaoColocacao = pc.VlComissaoColocacao + Math.Round(((VlApostaBruta * pc.TxComissaoColocacao) / 100), 2);
                // Continuing the example with no repasse, 10.00 - 1.50 - 0 = 8.50.
                VlApostaLiquida = VlApostaBruta - VlComissaoColocacao - VlRepasse;

                // With FtPremio 100 the quoted prize is 850.00, and the rate below is 850.00 /
                // 8.50 = 100.00; a zero net amount gives a rate of 0 instead of dividing by zero.
                VlPremioCotado = Math.Round(VlApostaLiquida * (decimal)Contexto.Ctx.PadraoAgenteLogado.TabelaRifaDezena.FtPremio, 2);
                TxPremioCotado = VlApostaLiquida == 0 ? 0 : Math.Round((VlPremioCotado / VlApostaLiquida), 2);
                VlPremioMaximo = VlPremioCotado;

                // The stake is per number, per prize position and per extraction: 2 extractions ×
                // 10.00 × 5 numbers × 1 position = 100.00.
                VlAPagar = (Extracoes.Count() * VlApostaBruta * Dezenas.Count * Corridas.Count);

                AtualizarUi();
                // Subscribers hear of a change only after a full calculation with an agent
                // present.
                if (CalculoChanged != null)
                {
                    CalculoChanged(this, new EventArgs());
                }

            }
            catch (Exception err)
            {
                GToast.Show(err.Message + " " + fase, true);
            }
        }

        private void AtualizarUi()
        {
            if (RifaDezenaAct != null)
            {
                RifaDezenaAct.tvvaloraposta.Text = "R$ " + VlApostaBruta.ToString("#,##0.00");
                RifaDezenaAct.tvpremio.Text = "R$ " + VlPremioMaximo.ToString("#,##0.00");
                RifaDezenaAct.tvvalorapagar.Text = "R$ " + VlAPagar.ToString("#,##0.00");

                // Delete and finish buttons are hidden while Aposta.Ocupado is set, so a bet
                // cannot be edited or resent mid-send.
                RifaDezenaAct.ivexcluir.Visibility = (QtJogo > 0 && !Aposta.Ocupado) ? ViewStates.Visible : ViewStates.Invisible;
                RifaDezenaAct.ivfinalizar.Visibility = (!Aposta.Ocupado && Dezenas.Count > 0 && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRRD_WF")) ? ViewStates.Visible : ViewStates.Invisible;
                RifaDezenaAct.gvdezenas.Visibility = ViewStates.Visible;
            }
        }

        /// <summary>
        /// Throws on the first failed rule: the amount checks of ValidarValor, then a number count
        /// outside 1 to 50.
        /// </summary>
        public void Validar(BelroVan.Pcl.Dto.EmitirRifaDezenaReq r)
        {
            ValidarValor(r.VlApostaBruta, true);

            if (Dezenas.Count == 0 || Dezenas.Count > 50)
            {
                throw new Exception("Qtd Dezenas Inválida !!!");
            }
        }

        /// <summary>
        /// Checks run in order and only the first failure is reported; the step rule applies only
        /// within the minimum and maximum and when VlIncremento is positive.
        /// </summary>
        public bool ValidarValor(decimal vl, bool throwError)
        {
            var err = "";
            if (vl < Contexto.Ctx.PadraoAgenteLogado.TabelaRifaDezena.VlApostaMinima)
            {
                err = "Vl Aposta Mínima: " + Contexto.Ctx.PadraoAgenteLogado.TabelaRifaDezena.VlApostaMinima.ToString("n2");
            }
            else if (vl > Contexto.Ctx.PadraoAgenteLogado.TabelaRifaDezena.VlApostaMaxima)
            {
                err = "Vl Aposta Máxima: " + Contexto.Ctx.PadraoAgenteLogado.TabelaRifaDezena.VlApostaMaxima.ToString("n2");
            }
            else if (Contexto.Ctx.PadraoAgenteLogado.TabelaRifaDezena.VlIncremento > 0)
            {
                // The amount must sit a whole number of steps above the minimum: minimum 2.00,
                // step 0.50 and 3.25 give 2.5 steps, which Convert.ToInt32 rounds to 2, so it
                // fails; 3.00 gives exactly 2 and passes.
                decimal v1 = vl - Contexto.Ctx.PadraoAgenteLogado.TabelaRifaDezena.VlApostaMinima;
                decimal v2 = v1 / Contexto.Ctx.PadraoAgenteLogado.TabelaRifaDezena.VlIncremento;
                if (v2 != Convert.ToInt32(v2))
                {
                    err = "Vl Aposta Inválido";
                }
            }

            if (err == "")
            {
                return true;
            }
            else
            {
                if (throwError)
                {
                    throw new Exception(err);
                }
                else
                {
                    return false;
                }
            }
        }

        /// <summary>
        /// Builds the text shown for confirmation; the prize-count and extraction-count lines
        /// appear only when there is more than one.
        /// </summary>
        public string GetResumo()
        {
            string resp = "Valor " + (Dezenas.Count > 1 ? "p/" : " da") + " Aposta: " + VlApostaBruta.ToString("n2");
            resp += Environment.NewLine + "Qtd Dezenas: " + QtJogo.ToString("00");
            if (Corridas.Count > 1)
            {
                resp += Environment.NewLine + "Qtd Prêmios: " + Corridas.Count.ToString("00");
            }
            if (Extracoes.Count > 1)
            {
                resp += Environment.NewLine + "Qtd.Extrações: " + Extracoes.Count.ToString();
            }

            resp += Environment.NewLine + "VALOR A PAGAR: " + VlAPagar.ToString("#,##0.00") + Environment.NewLine;

            string jogos = "Prêmios: " + string.Join(",", Corridas) + Environment.NewLine;
            // Numbers are listed in ascending order, two digits each and space-separated, after
            // the prize-position line.
            foreach (var X in Dezenas.OrderBy(X => X).ToList())
            {
                if (jogos == "")
                {
                    jogos += X.ToString("00");
                }
                else
                {
                    jogos += " " + X.ToString("00");
                }
            }
            resp += Environment.NewLine + "Aposta: " + Environment.NewLine + jogos + Environment.NewLine;

            return resp;
        }


        /// <summary>
        /// The confirmation callback always starts a send with apostaigualautorizada false, so the
        /// repeated-bet check runs on first attempt.
        /// </summary>
        public void SolicitarConfirmacaox(GActivity act)
        {
            Aposta.SolicitarConfirmacaox(ENTipo.RD, act, GetResumo(), VlApostaBruta,
            Contexto.Ctx.PadraoAgenteLogado.TabelaRifaDezena.VlApostaAConfirmar,
            async c => await EnviarRequisicao(act, c, false), "Enviando a Aposta");
        }

        public async Task EnviarRequisicao(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada)
        {
            try
            {
                // Also runs when a previous repasse is non-zero, so a repasse left from an earlier
                // send is reset to the current service cost before the amounts are copied.
                if (cfgconf.GetCustoServicos() > 0 || VlRepasse != 0)
                {
                    VlRepasse = cfgconf.GetCustoServicos();
                    Calcular();
                }

                var Req = new EmitirRifaDezenaReq();
                Req.Origem = Origem;

                if (Contexto.Ctx.ModoOperacao == ENModoOperacao.Treinamento)
                {
                    GToast.Show("Aposta Em MODO TREINAMENTO", false);
                }

                // The printer connection is tested before anything is sent, so a printer fault
                // stops the send before the server sees the bet.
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
                Req.TipoApostaId = ENTipo.RD;
                Req.DestinoSlip = cfgconf.DestinoSlip;

                if (this.RifaDezenaAct != null)
                {
                    Req.Referencia = RifaDezenaAct.tvcliente.Text;
                }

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
                Req.Corridas = string.Join(",", Corridas);
                Req.Selecoes = Dezenas.OrderBy(x => x).ToList();
                Req.Extracoes = new List<long>();
                Req.Extracoes.AddRange(Extracoes.Select(x => x.EI));
                Req.Telefone = cfgconf.NumeroTelefone;
                Req.Processamento = cfgconf.GetProcessamento();

                Req.VersaoJogo = "1";
                // References containing "..." are checked for existence on the server unless they
                // are the one just recovered.
                if (Req.Referencia.Contains("...") && referenciarecuperada != Req.Referencia)
                {
                    if(await Aposta.ReferenciaExiste(Req.Referencia, ENTipo.RD))
                    {
                        throw new Exception("Cliente...Perfil Já Existe!!!");
                    }
                }

                Validar(Req);



                // The hash is compared with that of the last accepted bet; a match means the same
                // bet is being sent again.
                string hashaposta = Req.GetMD5DuplicidadeHash();
                GToast.Show(hashaposta + "<>" + Contexto.Ctx.ConfigApp.Load("hashultimard", ""), true);

                if (Contexto.Ctx.ConfigApp.Load("hashultimard", "") == hashaposta)
                {
                    // On a confirmed repeat the request carries the "#igualaut#" marker in
                    // Processamento.
                    if (apostaigualautorizada)
                    {
                        Req.Processamento += "#igualaut#";
                    }
                    else
                    {
                        // Busy flag and progress are released before asking, because a
                        // confirmation reruns this whole method with apostaigualautorizada true,
                        // and declining does nothing.
                        Aposta.Ocupado = false;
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

                // The last-document type is blanked before sending and set to "rd" only after the
                // server answers.
                Contexto.Ctx.SaveTpUltDoc("");
                Req.Nsu2 = Contexto.Ctx.GetNsuNow();
                // The log buffer is cleared only here, so it collects entries across all retries
                // of this one request.
                logsenvio.Clear();
                await EnviarRequisicaoCore(act, cfgconf, apostaigualautorizada, hashaposta, Req, false);
            }
            catch (Exception err)
            {
                act.HideProgressDialog();
                Aposta.Ocupado = false;
                GDialog.ShowErrorx(act, err, "Falha Enviando a Aposta");
            }
        }
        List<string> logsenvio = new List<string>();
        /// <summary>
        /// Sends buffered entries newest first, using the response when there is one and the 0
        /// overload when the user gave up.
        /// </summary>
        private void EnviarLogsEnvio(EmitirRifaDezenaReq Req, EmitirRifaDezenaResp resp)
        {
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
        /// <summary>
        /// enviada marks that the server answered; a later failure must not offer a resend, since
        /// the bet is already registered.
        /// </summary>
        private async Task EnviarRequisicaoCore(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada, string hashaposta, EmitirRifaDezenaReq Req, bool retry)
        {
            bool enviada = false;
            try
            {
                // A retry comes from the error dialog after the progress dialog was hidden, so it
                // is shown again here.
                if (retry)
                {
                    act.ShowProgressDialog("Enviando a Aposta");
                }
                // The buffer is non-empty only after a failure, so these entries are written only
                // on retries.
                if (logsenvio.Count > 0)
                {
                    logsenvio.Add("Nova tentativa de envio da aposta para o servidor");
                }
                var Resp = await Contexto.Ctx.RestClient.Post<EmitirRifaDezenaReq, EmitirRifaDezenaResp>("api/v1/root/aposta/emitir/RifaDezena", Req, true);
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
                        // The previous stored response is read before being overwritten below, so
                        // both bets of the confirmed pair get a log entry.
                        var respanterior = Utils.DeserializeFromString<EmitirRifaDezenaResp>(Contexto.Ctx.ConfigApp.Load("ultimardresp", (string)null, true));
                        Aposta.EnviarLog(respanterior, "Aposta igual a posterior confirmada p/agente [igualpost:sim]", "");
                    }
                    catch (Exception ege)
                    {
                        GToast.Show(ege, "Logando Igual Autorizada");
                    }

                }

                // Response and hash stored here feed the repeat check of the next
                // EnviarRequisicao.
                Contexto.Ctx.ConfigApp.Save("ultimardresp", Utils.SerializeToString(Resp), true);

                Contexto.Ctx.SaveTpUltDoc("rd");
                Contexto.Ctx.ConfigApp.Save("hashultimard", hashaposta);

                string ls = "Localizadores:" + Environment.NewLine;
                foreach (var d in Resp.Detalhes)
                {
                    // Each extraction in the response marks the sent numbers as unavailable, which
                    // later NumeroDisponivelEmTodasAsExtracoes calls honour.
                    Contexto.Ctx.AddRifaJBNumeroIndisponivel(ENTipo.RD, d.ExtracaoId, Req.Selecoes);
                    ls = ls + Utils.GetMascaraLocalizador(d.Localizador) + Environment.NewLine;
                }
                GToast.Show("Aposta: " + ls + Environment.NewLine + "Sld Disp:" + Resp.SaldoLimite.ToString("n2"), true);
                // The screen is reset before the slip is handled, so a print or share failure
                // leaves a fresh bet on screen.
                ResetAposta(Req);

                await EmitirRifaDezena.DirecionarSlip(act, Resp, false, "");

                act.HideProgressDialog();
                // Only the first detail's processing result is handled.
                Aposta.TratarRetornoProcessamento(Resp.Detalhes[0]);
            }
            catch (Exception err)
            {
                // After a server answer the error is reported as a toast and the bet is not
                // resent.
                if (enviada)
                {
                    act.HideProgressDialog();
                    Aposta.Ocupado = false;
                    GToast.Show(err, "Aposta registrada no servidor", true);
                    return;
                }

                logsenvio.Add("Houve um erro enviando a aposta para os nosso servidores." + err.Message + " " + err.StackTrace);
                act.HideProgressDialog();
                Aposta.Ocupado = false;
                // Repetir resends the same request with the same NSU and hash; Desistir sends the
                // buffered log and resets the screen.
                GDialog.ShowOptions(act, "Houve um erro enviando a aposta para os nosso servidores." + Environment.NewLine + Environment.NewLine + err.Message,
                    "Atenção!!!", "Repetir", async () =>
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
                        return;
                    });
            }

        }

        private void ResetAposta(EmitirRifaDezenaReq Req)
        {
            if (RifaDezenaAct != null)
            {
                RifaDezenaAct.EmitirAposta();
            }
        }

        /// <summary>
        /// The destination of the first detail decides for all details; any other destination value
        /// does nothing.
        /// </summary>
        public static async Task DirecionarSlip(GActivity act, EmitirRifaDezenaResp rs, bool reimprimindo, string motivo)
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
                await Aposta.CompartilharLinkx(act, rs.Detalhes.Select(e => e.ApostaId).ToList(), Extensions.GetLabel(ENTipo.RD) + "\n"
                    + string.Join("", rs.Detalhes.Select(e => "Extração em " + e.ExtracaoData.ToString("dd/MM HH:mm") + "\n " + e.UrlConsulta + "\n\n").ToList()), reimprimindo, "");
            }


        }

        /// <summary>
        /// Retries come back here with reimprimindo true, so their logs read "Recompartilhamento".
        /// </summary>
        private static async Task CompartilharImagem(GActivity act, EmitirRifaDezenaResp rs, bool reimprimindo, string motivo)
        {
            var refazendo = (reimprimindo ? "Recompartilhamento" : "Compartilhamento") + (motivo == "" ? "" : (" [mot:" + motivo + "]"));
            try
            {
                GToast.Show("Baixando imagens...", true);
                Aposta.EnviarLog(rs, refazendo + " [selecionou compartilhar imagem]", "");

                Dictionary<string, string> htmls = new Dictionary<string, string>();
                foreach(var de in rs.Detalhes)
                {
                    // Keys are ApostaId values; Dictionary.Add throws on a repeated key, which
                    // lands in the error branch.
                    htmls.Add(de.ApostaId.ToString(), $"api/v1/resources/apostas/{de.ApostaId}/png");
                }
                await Utils.ShareImagesx(act, htmls, "Apostas", "");

                Aposta.EnviarLog(rs, refazendo + " [fin:ok]", "");
                act.HideProgressDialog();
            }
            catch (Exception err)
            {
                Aposta.EnviarLog(rs, refazendo + " [err:erro compartilhando]", "");
                act.HideProgressDialog();
                Utils.Nada(err);
                GDialog.ShowOptions(act, "Erro Compartilhando Aposta", "PLAY bet",
                        "Repetir", async () =>
                        {
                            act.ShowProgressDialog("Compartilhando a Aposta");
                            await CompartilharImagem(act, rs, true, motivo);
                        },
                        "Desistir", () =>
                        {
                            Aposta.EnviarLog(rs, refazendo + " [fin:desistiu]", "");
                            return;
                        });
            }
        }
        /// <summary>
        /// Retries come back here with reimprimindo true, so their logs read "Reimpressão".
        /// </summary>
        private static async Task Imprimir(GActivity act, EmitirRifaDezenaResp rs, bool reimprimindo, string motivo)
        {
            var refazendo = (reimprimindo ? "Reimpressão" : "Impressão") + (motivo == "" ? "" : (" [mot:" + motivo + "]"));
            try
            {
                GToast.Show("Imprimindo...", true);
                foreach (var de in rs.Detalhes)
                {
                    // Flags compare by ExtracaoId: with details for extractions A, B, C the pairs
                    // are (-1,0), (1,0), (1,-1); a single detail gets (-1,-1).
                    int primeirasl = (de.ExtracaoId == rs.Detalhes.First().ExtracaoId) ? -1 : 1;
                    int ultimasl = (de.ExtracaoId == rs.Detalhes.Last().ExtracaoId) ? -1 : 0;
                    await GPrinter.Criar("").Imprimir(de.Slip.Script, false, reimprimindo, primeirasl, ultimasl);
                }

                Aposta.EnviarLog(rs, refazendo + " [fin:ok]", "");
                act.HideProgressDialog();
            }
            catch (Exception err)
            {
                Aposta.EnviarLog(rs, refazendo + " [err:erro imp]", "");
                act.HideProgressDialog();
                Utils.Nada(err);
                GDialog.ShowOptions(act, "Erro Imprimindo Aposta", "PLAY bet",
                        "Repetir", async () =>
                        {
                            act.ShowProgressDialog("Imprimindo a Aposta");
                            await Imprimir(act, rs, true, motivo);
                        },
                        "Desistir", () =>
                        {
                            Aposta.EnviarLog(rs, refazendo + " [fin:desistiu]", "");
                            return;
                        });
            }

        }
    }
}
