/*
 * Holds the state of a group raffle bet being built on an agent's screen and turns it into a
 * server request. Every selection method (groups, extractions, prize positions, amount) updates
 * its list or value and then calls Calcular, which recomputes commission, net bet, quoted prize
 * and total to pay, refreshes the bound activity's views and raises CalculoChanged.
 * SolicitarConfirmacaox asks for confirmation, then EnviarRequisicao fills an EmitirRifaGrupoReq,
 * validates it and compares it with the hash of the last bet sent. EnviarRequisicaoCore posts it,
 * stores the response and hash, marks the chosen groups unavailable and routes the slip to
 * printing, image sharing or link sharing. Failed posts offer a retry that reuses the same request
 * and collects log lines in logsenvio.
 */
using Android.App;
using Android.Content;
using Android.Graphics;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.Aposta;
using static BelroVan.Pcl.Dto.Impressora;
using static BelroVan.Pcl.Dto.TipoAposta;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// Model behind the group raffle screen; most public members end by calling Calcular so totals
    /// and views stay in step with the selections.
    /// </summary>
    public class EmitirRifaGrupo
    {
        /// <summary>
        /// Raised only at the end of a Calcular run that did not throw and found a logged-in agent.
        /// </summary>
        public delegate void CalculoChangedEventHandler(object sender, EventArgs v);
        public event CalculoChangedEventHandler CalculoChanged;
        /// <summary>
        /// Bound activity whose views are written directly; several methods check it for null, but
        /// the constructor and SelecionarExtracao dereference it unconditionally.
        /// </summary>
        EmitirRifaGrupoAct RifaGrupoAct;
        public ENOrigem Origem;
        /// <summary>
        /// Amount entered per group, per extraction and per prize position; persisted under "rgvl"
        /// by SetValorEspecie.
        /// </summary>
        public decimal VlRecebido;
        public int QtJogo;
        /// <summary>
        /// The fields from here down to VlAPagar are outputs of Calcular and are copied into the
        /// request when sending.
        /// </summary>
        public decimal VlApostaBruta;
        public decimal VlComissaoColocacao;
        /// <summary>
        /// Service cost from the confirmation step; it is subtracted from the net bet in Calcular.
        /// </summary>
        public decimal VlRepasse;
        public decimal VlApostaLiquida;
        public decimal TxPremioCotado;
        public decimal VlPremioCotado;
        public decimal VlPremioMaximo;
        public decimal VlAPagar;
        /// <summary>
        /// Reference of a recovered bet, so resending under that same reference skips the server
        /// existence check.
        /// </summary>
        string referenciarecuperada = "";
        /// <summary>
        /// Prize position codes such as "1", "1a5" or "1aN"; SelecionarCorrida never lets this list
        /// become empty.
        /// </summary>
        public List<string> Corridas = new List<string>();
        /// <summary>
        /// Selected groups in insertion order, capped at 20; SelecionarGrupoDouble and non-agency
        /// surprise picks can add the same group more than once.
        /// </summary>
        public List<int> Grupos = new List<int>();
        /// <summary>
        /// Selected extractions, matched by EI rather than by reference.
        /// </summary>
        public List<ExtracaoWorkForceAux> Extracoes = new List<ExtracaoWorkForceAux>();
        /// <summary>
        /// Log lines gathered across send attempts of one bet; cleared only when a new bet starts
        /// sending.
        /// </summary>
        List<string> logsenvio = new List<string>();
        /// <summary>
        /// Starts with no client reference, the default amount, the first group raffle extraction
        /// (that list must not be empty) and prize position "1". Corridas is cleared first so the
        /// toggle in SelecionarCorrida adds "1" instead of removing it.
        /// </summary>
        public EmitirRifaGrupo(EmitirRifaGrupoAct act)
        {
            RifaGrupoAct = act;
            RifaGrupoAct.tvcliente.Text = "";
            Grupos.Clear();
            SetValorEspecie(GetVlRecebidoDefault());
            SelecionarExtracao(Contexto.Ctx.ExtracoesRifaGrupo()[0]);
            Corridas.Clear();
            SelecionarCorrida("1");
            Calcular();
        }

        /// <summary>
        /// Refills the screen from a recovered bet. The reference is kept only when non-empty.
        /// Groups go through SelecionarGrupoDouble, so in agency mode none are restored; the amount
        /// becomes the recovered gross bet.
        /// </summary>
        public void Recuperar(RecuperarApostaReq r, RecuperarApostaRespDetalhe d)
        {
            if (r.Referencia != "")
            {
                RifaGrupoAct.tvcliente.Text = r.Referencia;
                referenciarecuperada = r.Referencia;
            }
            Grupos.Clear();
            foreach (int dz in d.RifaGrupo.Selecoes)
            {
                SelecionarGrupoDouble(dz);
            }
            RifaGrupoAct.SurpresinhasAdp.NotifyDataSetChanged();
            SetValorEspecie(d.RifaGrupo.VlApostaBruta);
            Calcular();
        }
        /// <summary>
        /// Toggles a prize position. The last remaining one is never removed, and a newly added one
        /// is removed again when it is not offered by every selected extraction.
        /// </summary>
        public void SelecionarCorrida(string c)
        {
            if (Corridas.Contains(c))
            {
                if (Corridas.Count == 1) return;
                Corridas.Remove(c);
            }
            else
            {
                Corridas.Add(c);
                if (!Contexto.Ctx.ValidarCorridaDisponivelEmTodasAsExtracoes(Extracoes, c))
                    Corridas.Remove(c);
            }
            RefreshCorridas();
            Calcular();
        }
        /// <summary>
        /// qtca is the largest Qtc among group raffle extractions. For qtca 7, "1" and "1a5" show
        /// (7 &gt; 4) and a third button "1a7" labelled "1º ao 7º" shows (7 &gt; 5); for qtca 5 the
        /// third button stays hidden.
        /// </summary>
        public void RefreshCorridas()
        {
            int qtca = Contexto.Ctx.ExtracoesRifaGrupo().Max(e => e.Qtc);
            RefreshCorridaButtom(EmitirRifaGrupoAct.Currentx.bt1corridas, "1", "1º", true);
            RefreshCorridaButtom(EmitirRifaGrupoAct.Currentx.bt1a5corridas, "1a5", "1º ao 5º", qtca > 4);
            RefreshCorridaButtom(EmitirRifaGrupoAct.Currentx.bt1axcorridas, string.Format("1a{0}", qtca), string.Format("1º ao {0}º", qtca), qtca > 5);
        }
        /// <summary>
        /// Draws a prize position button as pressed when its code is in Corridas and stores the
        /// code in Tag. A hidden button keeps its earlier text and tag.
        /// </summary>
        public void RefreshCorridaButtom(Button b, string corrida, string label, bool visible)
        {
            b.Visibility = visible ? ViewStates.Visible : ViewStates.Invisible;
            if (visible)
            {
                b.SetBackgroundResource(Corridas.Contains(corrida) ? Resource.Drawable.bgbuttonpostepressed : Resource.Drawable.bgbuttoncorrida);
                b.SetTextColor(Corridas.Contains(corrida) ? EmitirRifaGrupoAct.CorForeSelecionada : EmitirRifaGrupoAct.CorForeNaoSelecionada);
                b.Text = label;
                b.Tag = corrida;
            }
        }
        /// <summary>
        /// Agency mode reuses the last saved amount under "rgvl", falling back to zero; otherwise
        /// it starts at the table's minimum bet.
        /// </summary>
        public decimal GetVlRecebidoDefault()
        {
            if (Contexto.Ctx.isGrupoRifaAgencia) return Contexto.Ctx.ConfigApp.Load("rgvl", default(decimal), true);
            else return Contexto.Ctx.PadraoAgenteLogado.TabelaRifaGrupo.VlApostaMinima;
        }
        /// <summary>
        /// Every change is saved so the next screen in agency mode starts from it.
        /// </summary>
        public void SetValorEspecie(decimal vl)
        {
            VlRecebido = vl;
            Contexto.Ctx.ConfigApp.Save("rgvl", vl, true);
            Calcular();
        }
        /// <summary>
        /// Toggles a group. Adding needs fewer than 20 groups and the number free in every selected
        /// extraction; a refusal for availability shows a toast, while the cap is silent.
        /// </summary>
        public void SelecionarGrupo(int d)
        {
            if (ContemGrupo(d))
            {
                Grupos.Remove(d);
            }
            else
            {
                if (Grupos.Count < 20)
                    if (NumeroDisponivelEmTodasAsExtracoes(d))
                        Grupos.Add(d);
            }
            if (RifaGrupoAct != null)
                RifaGrupoAct.GruposAdp.NotifyDataSetChanged();
            Calcular();
        }
        public bool ContemGrupo(int d)
        {
            return Grupos.Contains(d);
        }
        /// <summary>
        /// Adds a group without toggling, so repeats are allowed; agency mode ignores it entirely.
        /// </summary>
        public void SelecionarGrupoDouble(int d)
        {
            if (Contexto.Ctx.isGrupoRifaAgencia) return;
            if (Grupos.Count < 20)
                if (NumeroDisponivelEmTodasAsExtracoes(d))
                    Grupos.Add(d);
            if (RifaGrupoAct != null)
                RifaGrupoAct.GruposAdp.NotifyDataSetChanged();
            Calcular();
        }
        /// <summary>
        /// Does not call Calcular, so totals keep their previous values until the next
        /// recalculation.
        /// </summary>
        public void ClearGrupos()
        {
            Grupos.Clear();
            if (RifaGrupoAct != null)
                RifaGrupoAct.GruposAdp.NotifyDataSetChanged();
        }
        /// <summary>
        /// Asks the context for the unavailable group numbers of each selected extraction. The
        /// first extraction that holds the number triggers a toast with its date and a false
        /// result; with no extractions selected it returns true.
        /// </summary>
        public bool NumeroDisponivelEmTodasAsExtracoes(int numero)
        {
            foreach (var ed in Extracoes)
            {
                var indisponiveis = Contexto.Ctx.GetRifaJBNumerosIndisponiveis(ENTipo.RG, ed.EI);
                if (indisponiveis.Contains(numero))
                {
                    GToast.Show(string.Format("Número {0} - não disponível na extração {1}", numero, ed.DL.ToString("dd/MM HH:mm")));
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// Replaces the selection with up to qtd random groups from 1 to 25.
        /// </summary>
        public void SetSurpresinhas(int qtd)
        {
            Grupos.Clear();
            for (int i = 1; i <= qtd; i++)
            {
                int sorteado = 0;
                if (Contexto.Ctx.isGrupoRifaAgencia)
                {
                    // Stops early when every group from 1 to 25 is either already picked or
                    // unavailable in some selected extraction; without this the draw loop below
                    // could never end.
                    if (!Enumerable.Range(1, 25).Except(Grupos).Except(Extracoes.SelectMany(ed => Contexto.Ctx.GetRifaJBNumerosIndisponiveis(ENTipo.RG, ed.EI))).Any())
                        break;
                    do
                    {
                        // Groups are drawn in the range 1 to 25. In agency mode the draw repeats
                        // until it gets a new group that is available in all draws. Picking stops
                        // once none remain.
                        sorteado = Contexto.Ctx.Rnd.Next(1, 26);
                    }
                    while (ContemGrupo(sorteado) || !NumeroDisponivelEmTodasAsExtracoes(sorteado));
                }
                else sorteado = Contexto.Ctx.Rnd.Next(1, 26);

                // The cap means a request above 20 still yields at most 20 groups.
                if (Grupos.Count < 20)
                    Grupos.Add(sorteado);
            }
            // Goes through the static Currentx activity rather than RifaGrupoAct, and without a
            // null check.
            EmitirRifaGrupoAct.Currentx.SurpresinhasAdp.NotifyDataSetChanged();
            if (RifaGrupoAct != null)
                RifaGrupoAct.GruposAdp.NotifyDataSetChanged();
            Calcular();
        }
        /// <summary>
        /// Counts how many times a group appears; values above one come only from the
        /// duplicate-adding paths.
        /// </summary>
        public int QuantidadeGrupo(int d)
        {
            return Grupos.Where(x => x == d).Count();
        }
        /// <summary>
        /// Toggles an extraction by EI; the last one is never removed. An added extraction is taken
        /// back out if any selected group is unavailable in it, or if any chosen prize position is
        /// not offered across all extractions.
        /// </summary>
        public void SelecionarExtracao(ExtracaoWorkForceAux e)
        {
            if (ContemExtracao(e))
            {
                if (Extracoes.Count == 1)
                    return;
                // Removes the stored item with the same EI, which may be a different object from
                // e.
                Extracoes.Remove(Extracoes.Where(x => x.EI == e.EI).FirstOrDefault());
                EmitirRifaGrupoAct.Currentx.GruposAdp.RefreshNumeros(true);
            }
            else
            {
                Extracoes.Add(e); //adicionado uma extracao numerica precisa ser verificada sua disponibilidade
                if (!Contexto.Ctx.ValidarNumerosDisponiveisEmTodasAsExtracoes(ENTipo.RG, this.Extracoes, this.Grupos))
                    Extracoes.Remove(e);//nao disponivel removo a extracao em questao
                foreach (string c in Corridas)
                {
                    if (!Contexto.Ctx.ValidarCorridaDisponivelEmTodasAsExtracoes(this.Extracoes, c))
                        Extracoes.Remove(e);
                }
            }
            EmitirRifaGrupoAct.Currentx.GruposAdp.RefreshNumeros(true);
            RifaGrupoAct.ExtracoesAdp.NotifyDataSetChanged();
            Calcular();
        }
        /// <summary>
        /// Matches on EI, so a fresh object for an already selected extraction counts as selected.
        /// </summary>
        public bool ContemExtracao(ExtracaoWorkForceAux e)
        {
            return Extracoes.Where(x => x.EI == e.EI).FirstOrDefault() != null;
        }
        /// <summary>
        /// Worked example: amount 10.00, fixed commission 0, rate 20 gives commission 2.00; with no
        /// repasse the net bet is 8.00; a prize factor of 50 gives a quoted prize of 400.00 and a
        /// rate of 50.00. Two extractions, three groups and one prize position give 2 × 10.00 × 3 ×
        /// 1 = 60.00 to pay.
        /// </summary>
        public void Calcular()
        {
            string mensagem = "a";
            try
            {
                // Set before the agent check so the finish button is updated even when there is no
                // agent.
                if (RifaGrupoAct != null) RifaGrupoAct.ivfinalizar.Visibility = (Grupos.Count > 0 && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRRG_WF")) ? ViewStates.Visible : ViewStates.Invisible;
                // Without an agent only the views are refreshed with the previous totals and no
                // event is raised.
                if (!Contexto.Ctx.HasAgente) { AtualizarUi(); return; };
                PadraoAgenteWorkForce pad = Contexto.Ctx.PadraoAgenteLogado;
                QtJogo = Grupos.Count;
                if (RifaGrupoAct != null) RifaGrupoAct.tvfaixa.Text = Grupos.Count.ToString("00");
                VlApostaBruta = VlRecebido;
                VlComissaoColocacao = pad.VlComissaoColocacao + Math.Round((VlApostaBruta) * pad.TxComissaoColocacao / 100, 2);
                VlApostaLiquida = VlApostaBruta - VlComissaoColocacao - VlRepasse;
                VlPremioCotado = Math.Round(VlApostaLiquida * (decimal)Contexto.Ctx.PadraoAgenteLogado.TabelaRifaGrupo.FtPremio, 2);
                // Guards against dividing by zero when commission and repasse consume the whole
                // bet.
                TxPremioCotado = VlApostaLiquida == 0 ? 0 : Math.Round(VlPremioCotado / VlApostaLiquida, 2);
                VlPremioMaximo = VlPremioCotado;
                VlAPagar = (((decimal)Extracoes.Count) * VlApostaBruta) * (decimal)Grupos.Count * (decimal)Corridas.Count;
                AtualizarUi();
                if (CalculoChanged != null)
                    CalculoChanged(this, new EventArgs());
            }
            catch (Exception e)
            {
                // Errors are shown as a toast and not rethrown, so the event is skipped and fields
                // may be half updated.
                GToast.Show(e.Message + " " + mensagem);
            }
        }
        /// <summary>
        /// Also hides the delete and finish buttons while Aposta.Ocupado is set, which blocks
        /// actions during a send.
        /// </summary>
        private void AtualizarUi()
        {
            if (RifaGrupoAct != null)
            {
                RifaGrupoAct.tvvaloraposta.Text = "R$ " + VlApostaBruta.ToString("#,##0.00");
                RifaGrupoAct.tvpremio.Text = "R$ " + VlPremioMaximo.ToString("#,##0.00");
                RifaGrupoAct.tvvalorapagar.Text = "R$ " + VlAPagar.ToString("#,##0.00");
                RifaGrupoAct.ivexcluir.Visibility = (QtJogo > 0 && !Aposta.Ocupado) ? ViewStates.Visible : ViewStates.Invisible;
                RifaGrupoAct.ivfinalizar.Visibility = (!Aposta.Ocupado && Grupos.Count > 0 && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRRG_WF")) ? ViewStates.Visible : ViewStates.Invisible;
                RifaGrupoAct.gvdezenas.Visibility = ViewStates.Visible;
            }

        }
        /// <summary>
        /// Throws on an amount outside the table rules or on a group count outside 1 to 20.
        /// </summary>
        public void Validar(EmitirRifaGrupoReq r)
        {
            ValidarValor(r.VlApostaBruta, true);
            if (this.Grupos.Count == 0 || this.Grupos.Count > 20) throw new Exception("Qtd Grupos Inválida !!!");
        }
        /// <summary>
        /// Checks minimum, maximum and step in that order. With minimum 2.00 and step 0.50, an
        /// amount of 3.25 gives 1.25 / 0.50 = 2.5, and Convert.ToInt32 rounds that to 2, so it is
        /// invalid; 3.50 gives exactly 3 and passes. A step of zero or less skips the step check.
        /// </summary>
        public bool ValidarValor(decimal vl, bool throwError)
        {
            string ret = "";
            if (vl < Contexto.Ctx.PadraoAgenteLogado.TabelaRifaGrupo.VlApostaMinima)
                ret = "Vl Aposta Mínima: " + Contexto.Ctx.PadraoAgenteLogado.TabelaRifaGrupo.VlApostaMinima.ToString("n2");
            else if (vl > Contexto.Ctx.PadraoAgenteLogado.TabelaRifaGrupo.VlApostaMaxima)
                ret = "Vl Aposta Máxima: " + Contexto.Ctx.PadraoAgenteLogado.TabelaRifaGrupo.VlApostaMaxima.ToString("n2");
            else if (Contexto.Ctx.PadraoAgenteLogado.TabelaRifaGrupo.VlIncremento > 0)
            {
                decimal dif = vl - Contexto.Ctx.PadraoAgenteLogado.TabelaRifaGrupo.VlApostaMinima;
                decimal div = dif / Contexto.Ctx.PadraoAgenteLogado.TabelaRifaGrupo.VlIncremento;
                if (div != ((decimal)Convert.ToInt32(div)))
                    ret = "Vl Aposta Inválido";
            }
            if (ret == "")
                return true;
            else
            {
                if (throwError) throw new Exception(ret);
                else return false;
            }
        }
        /// <summary>
        /// Builds the confirmation text: amount wording switches to "p/" with more than one group,
        /// and the prize and extraction counts appear only when above one.
        /// </summary>
        public string GetResumo()
        {
            string resumo = "Valor " + (Grupos.Count > 1 ? "p/" : " da") + " Aposta: " + VlApostaBruta.ToString("n2");
            resumo += Environment.NewLine + "Qtd Grupos: " + QtJogo.ToString("00");
            if (Corridas.Count > 1) resumo += Environment.NewLine + "Qtd Prêmios: " + Corridas.Count.ToString("00");
            if (Extracoes.Count > 1)
                resumo += Environment.NewLine + "Qtd.Extrações: " + Extracoes.Count.ToString();

            resumo += Environment.NewLine + "VALOR A PAGAR: " + VlAPagar.ToString("#,##0.00") + Environment.NewLine;

            string selecoes = "Prêmios: " + string.Join(",", Corridas) + Environment.NewLine;
            // Groups are listed in ascending order as two digits, each preceded by a space.
            foreach (int gp in Grupos.OrderBy(X => X).ToList())
            {
                if (selecoes == "")
                    selecoes += gp.ToString("00");
                else
                    selecoes += " " + gp.ToString("00");
            }

            resumo += Environment.NewLine + "Aposta: " + Environment.NewLine + selecoes + Environment.NewLine;
            return resumo;
        }
        /// <summary>
        /// Hands the summary, the gross amount and the table's confirmation threshold to the shared
        /// confirmation flow; confirming sends with the duplicate flag off.
        /// </summary>
        public void SolicitarConfirmacaox(GActivity act)
        {
            Aposta.SolicitarConfirmacaox(ENTipo.RG, act, GetResumo(), VlApostaBruta,
                Contexto.Ctx.PadraoAgenteLogado.TabelaRifaGrupo.VlApostaAConfirmar, 
                async (c) =>
                {
                    await EnviarRequisicao(act, c, false);
                }, "Enviando a Aposta");
        }

        /// <summary>
        /// Builds and validates the request, then either sends it or stops to ask about a
        /// duplicate. Any exception before the post clears the busy flag and shows an error dialog.
        /// </summary>
        public async Task EnviarRequisicao(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada)
        {
            try
            {
                // The confirmation's service cost becomes VlRepasse and totals are recalculated so
                // net bet and prize include it; the nonzero check also resets a leftover repasse
                // when the cost is now zero.
                if (cfgconf.GetCustoServicos() > 0 || VlRepasse != 0)
                {
                    VlRepasse = cfgconf.GetCustoServicos();
                    Calcular();
                }
                EmitirRifaGrupoReq Req = new EmitirRifaGrupoReq();
                Req.Origem = Origem;
                if (Contexto.Ctx.ModoOperacao == ENModoOperacao.Treinamento)
                    GToast.Show("Aposta Em MODO TREINAMENTO", false);
                // For printed slips the printer connection is tested first; a failure throws into
                // the catch below and nothing is sent.
                if (cfgconf.DestinoSlip == ENDestinoSlip.Impressao)
                {
                    GToast.Show("Testando Impressora...");
                    await GPrinter.Criar("").TesteConexaoz();
                    Req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
                }
                else
                    Req.ModeloImpressora = ENModelo.Nenhuma;

                Req.Localizacao = Utils.CriarLocalizacao();
                Req.ClienteId = 0;
                Req.AgenciaId = Contexto.Ctx.AuthResp.ConfigsAgente.Agencia.AgenciaId;
                Req.AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.Observacao = "";
                Req.ModoOperacao = Contexto.Ctx.ModoOperacao;
                Req.TipoApostaId = ENTipo.RG;
                Req.DestinoSlip = cfgconf.DestinoSlip;
                // Without a bound activity Referencia is left as the request's default.
                if (RifaGrupoAct != null)
                {
                    Req.Referencia = RifaGrupoAct.tvcliente.Text;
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
                Req.Selecoes = Grupos.OrderBy(x => x).ToList();
                Req.Extracoes = new List<long>();
                Req.Extracoes.AddRange(Extracoes.Select(x => x.EI));
                Req.Telefone = cfgconf.NumeroTelefone;
                Req.Processamento = cfgconf.GetProcessamento();
                Req.VersaoJogo = "1";

                // A reference containing "..." that differs from the recovered one must not
                // already exist on the server for this bet type.
                if (Req.Referencia.Contains("...") && referenciarecuperada != Req.Referencia)
                {
                    if (await Aposta.ReferenciaExiste(Req.Referencia, ENTipo.RG))
                        throw new Exception("Cliente...Perfil Já Existe!!!");
                }
                Validar(Req);
                // The hash is compared with the one saved after the last successful group raffle
                // send to catch an accidental repeat.
                string hashaposta = Req.GetMD5DuplicidadeHash();
                GToast.Show(hashaposta + "<>" + Contexto.Ctx.ConfigApp.Load("hashultimarg", ""));
                if (Contexto.Ctx.ConfigApp.Load("hashultimarg", "") == hashaposta)
                {
                    // An authorized repeat is flagged in Processamento so it can be told apart
                    // from a normal bet.
                    if (apostaigualautorizada)
                    {
                        Req.Processamento += "#igualaut#";
                    }
                    else
                    {
                        // Clears the busy state and asks the agent; accepting resends through this
                        // method with the flag set, refusing does nothing.
                        Aposta.Ocupado = false;
                        act.HideProgressDialog();
                        Aposta.SolicitarConfirmacaoApostaIgual(act,
                                    async (c) =>
                                    {
                                        await EnviarRequisicao(act, cfgconf, true);
                                    },
                                    async (c) =>
                                    {
                                    }
                                    );
                        return;
                    }
                }

                // The last document type is cleared here and set to "rg" only after a successful
                // send.
                Contexto.Ctx.SaveTpUltDoc("");
                // Nsu2 is taken once per bet, so every retry in EnviarRequisicaoCore sends the
                // same value.
                Req.Nsu2 = Contexto.Ctx.GetNsuNow();

                logsenvio.Clear();

                await EnviarRequisicaoCore(act, cfgconf, apostaigualautorizada, hashaposta, Req, false);

            }
            catch (Exception e2)
            {
                act.HideProgressDialog();
                Aposta.Ocupado = false;
                GDialog.ShowErrorx(act, e2, "Falha Enviando a Aposta");
            }
        }
        /// <summary>
        /// Sends the gathered lines newest first; without a server response the lines are logged
        /// against a zero id.
        /// </summary>
        private void EnviarLogsEnvio(EmitirRifaGrupoReq Req, EmitirRifaGrupoResp resp)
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
        /// Posts the request and handles the result; the retry dialog calls this method again with
        /// the same request, hash and Nsu2.
        /// </summary>
        private async Task EnviarRequisicaoCore(GActivity act, ConfigConfirmacaoAposta cfgconf,
            bool apostaigualautorizada, string hashaposta, EmitirRifaGrupoReq Req, bool retry)
        {
            // Separates failures after the server accepted the bet, which must not be retried,
            // from failures of the post itself.
            bool enviada = false;
            try
            {
                if (retry) act.ShowProgressDialog("Enviando a Aposta", true);

                // Lines accumulate only after a first failure wrote one, so a bet that succeeds on
                // the first try sends no attempt logs.
                if (logsenvio.Count > 0)
                    logsenvio.Add("Nova tentativa de envio da aposta para o servidor");

                EmitirRifaGrupoResp Resp = await Contexto.Ctx.RestClient.Post<EmitirRifaGrupoReq, EmitirRifaGrupoResp>
                                    ("api/v1/root/aposta/emitir/RifaGrupo", Req, true);
                enviada = true;
                Aposta.Ocupado = false;

                if (logsenvio.Count > 0)
                {
                    logsenvio.Add("Resposta do servidor agora chegou no tablet ok");
                    EnviarLogsEnvio(Req, Resp);
                }

                // For an authorized repeat both the new response and the stored previous one are
                // logged; errors here only show a toast.
                if (apostaigualautorizada)
                {
                    try
                    {
                        Aposta.EnviarLog(Resp, "Aposta igual a anterior confirmada p/agente [igualant:sim]");
                        var anterior = Utils.DeserializeFromString<EmitirRifaGrupoResp>(Contexto.Ctx.ConfigApp.Load("ultimargresp", (string)null, true));
                        Aposta.EnviarLog(anterior, "Aposta igual a posterior confirmada p/agente [igualpost:sim]");
                    }
                    catch (Exception e)
                    {
                        GToast.Show(e, "Logando Igual Autorizada");
                    }
                }
                // Saves the response, document type and hash that the next send uses for duplicate
                // detection and repeat logging.
                Contexto.Ctx.ConfigApp.Save("ultimargresp", Utils.SerializeToString(Resp), true);
                Contexto.Ctx.SaveTpUltDoc("rg");
                Contexto.Ctx.ConfigApp.Save("hashultimarg", hashaposta, true);
                string apostas = "Localizadores:" + Environment.NewLine;
                foreach (var det in Resp.Detalhes)
                {
                    // Marks the sent groups unavailable locally for each extraction in the
                    // response, so later selections of them are refused.
                    Contexto.Ctx.AddRifaJBNumeroIndisponivel(ENTipo.RG, det.ExtracaoId, Req.Selecoes);
                    apostas += det.Localizador.GetMascaraLocalizador() + Environment.NewLine;
                }
                GToast.Show("Aposta: " +
                    apostas + Environment.NewLine + "Sld Disp:" + Resp.SaldoLimite.ToString("n2"));
                ResetAposta(Req);
                await DirecionarSlip(act, Resp, false, "");
                act.HideProgressDialog();
                // Only the first detail's processing result is handled.
                Aposta.TratarRetornoProcessamento(Resp.Detalhes[0]);
            }

            catch (Exception e2)
            {
                // The bet already exists on the server, so the error is only reported and no retry
                // is offered.
                if (enviada)
                {
                    act.HideProgressDialog();
                    Aposta.Ocupado = false;
                    GToast.Show(e2, "Aposta registrada no servidor", true);
                    return;
                }

                // Logs the failure, then lets the agent retry with the same request or give up,
                // which sends the logs without a response and resets the screen.
                logsenvio.Add("Houve um erro enviando a aposta para os nosso servidores." + e2.Message + " " + e2.StackTrace.ToString());
                GDialog.ShowErrorx(e2,"aaaa");
                act.HideProgressDialog();
                Aposta.Ocupado = false;
                GDialog.ShowOptions(act, "Houve um erro enviando a aposta para os nosso servidores." + Environment.NewLine + Environment.NewLine + e2.Message, "Atenção!!!",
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
        /// Delegates the reset to the activity's EmitirAposta when one is bound.
        /// </summary>
        private void ResetAposta(EmitirRifaGrupoReq Req)
        {
            if (RifaGrupoAct != null) RifaGrupoAct.EmitirAposta();
        }
        /// <summary>
        /// Chooses the slip channel from the first detail's DestinoSlip. The link message holds the
        /// bet type label followed by each extraction's date and consultation URL.
        /// </summary>
        public static async Task DirecionarSlip(GActivity act, EmitirRifaGrupoResp rs, bool reimprimindo, string motivo)
        {
            if (rs.Detalhes[0].DestinoSlip == ENDestinoSlip.Impressao)
                await Imprimir(act, rs, reimprimindo, "");
            else if (rs.Detalhes[0].DestinoSlip == ENDestinoSlip.CompartilhamentoImagem)
                await CompartilharImagem(act, rs, reimprimindo, "");
            else if (rs.Detalhes[0].DestinoSlip == ENDestinoSlip.CompartilhamentoLink)
                await Aposta.CompartilharLinkx(act, rs.Detalhes.Select(e => e.ApostaId).ToList(),
                        Extensions.GetLabel(ENTipo.RG) + "\n" +
                        string.Join("", rs.Detalhes.Select(e => "Extração em " + e.ExtracaoData.ToString("dd/MM HH:mm") + "\n " +
                        e.UrlConsulta + "\n\n").ToList()), reimprimindo, "");
        }
        /// <summary>
        /// Builds one download per bet, keyed by ApostaId and pointing at that bet's png resource.
        /// Each outcome is logged with a tag, and a retry reruns the method as a reshare.
        /// </summary>
        private static async Task CompartilharImagem(GActivity act, EmitirRifaGrupoResp rs, bool reimprimindo, string motivo)
        {
            string acao = (reimprimindo ? "Recompartilhamento" : "Compartilhamento") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {
                GToast.Show("Baixando imagens...");
                Aposta.EnviarLog(rs, acao + " [selecionou compartilhar imagem]");
                Dictionary<string, string> files = new Dictionary<string, string>();
                foreach (var det in rs.Detalhes)
                    files.Add(det.ApostaId.ToString(), string.Format("api/v1/resources/apostas/{0}/png", det.ApostaId));
                await Utils.ShareImagesx(act, files, "Apostas");
                Aposta.EnviarLog(rs, acao + " [fin:ok]");
                act.HideProgressDialog();
            }
            catch (Exception e2)
            {
                Aposta.EnviarLog(rs, acao + " [err:erro compartilhando]");
                act.HideProgressDialog();
                Utils.Nada(e2);
                GDialog.ShowOptions(act, "Erro Compartilhando Aposta", "PLAY bet",
                    "Repetir", async () =>
                    {
                        act.ShowProgressDialog("Compartilhando a Aposta", true);
                        await CompartilharImagem(act, rs, true, motivo);
                    },
                    "Desistir", () =>
                    {
                        Aposta.EnviarLog(rs, acao + " [fin:desistiu]");
                    }
                    );
            }

        }
        /// <summary>
        /// Prints each detail's slip script in response order and logs the result; a retry reruns
        /// it as a reprint.
        /// </summary>
        private static async Task Imprimir(GActivity act, EmitirRifaGrupoResp rs, bool reimprimindo, string motivo)
        {
            string acao = (reimprimindo ? "Reimpressão" : "Impressão") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {
                GToast.Show("Imprimindo...");
                foreach (var det in rs.Detalhes)
                {
                    // For three details with different extractions the pairs passed are (-1, 0),
                    // (1, 0) and (1, -1); a single detail gets (-1, -1).
                    int a = det.ExtracaoId == rs.Detalhes.First().ExtracaoId ? -1 : 1;
                    int b = det.ExtracaoId == rs.Detalhes.Last().ExtracaoId ? -1 : 0;
                    await GPrinter.Criar("").Imprimir(det.Slip.Script, false, reimprimindo, a, b);
                }
                Aposta.EnviarLog(rs, acao + " [fin:ok]");
                act.HideProgressDialog();
            }
            catch (Exception e2)
            {
                Aposta.EnviarLog(rs, acao + " [err:erro imp]");
                act.HideProgressDialog();
                Utils.Nada(e2);
                GDialog.ShowOptions(act, "Erro Imprimindo Aposta", "PLAY bet",
                    "Repetir", async () =>
                    {
                        act.ShowProgressDialog("Imprimindo a Aposta", true);
                        await Imprimir(act, rs, true, motivo);
                    },
                    "Desistir", () =>
                    {
                        Aposta.EnviarLog(rs, acao + " [fin:desistiu]");
                    }
                    );
            }

        }
    }
}
