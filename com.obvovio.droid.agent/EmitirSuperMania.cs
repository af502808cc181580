/*
 * Holds and sends one Super Mania bet being built on an agent's screen: the chosen band, one or
 * more games of numbers, preferred numbers and the chosen draws. Each change to numbers, band,
 * draws or value ends in Calcular, which derives the amounts from the logged-in agent's standard
 * and refreshes the activity's views and adapters. Sending runs SolicitarConfirmacaox, then
 * EnviarRequisicao, which builds and validates the request and checks a duplicate hash.
 * EnviarRequisicaoCore then posts it, keeps a retry log, stores the last response and hash, resets
 * the screen and routes the slip to printing, image sharing or link sharing. Most methods check
 * the activity for null before touching its views.
 */
using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using Newtonsoft.Json;
using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.Aposta;
using static BelroVan.Pcl.Dto.Impressora;
using System;
using System.Collections.Generic;
using System.Linq;

namespace com.obvovio.droid.agent
{
    public class EmitirSuperMania
    {
        #region Props
        /// <summary>
        /// Owning activity whose views and adapters are refreshed here; the constructor uses it
        /// without a null check, while later methods guard it.
        /// </summary>
        EmitirSuperManiaAct SuperManiaAct;
        public ENOrigem Origem;
        public decimal VlRecebido;
        public BelroVan.Pcl.Dto.FaixaSuperMania Faixa;
        public int QtJogo;
        /// <summary>
        /// Amounts filled by Calcular; VlRepasse is only set in EnviarRequisicao, from the
        /// confirmation's service cost.
        /// </summary>
        public decimal VlApostaBruta, VlComissaoColocacao, VlRepasse, VlApostaLiquida, TxPremioCotado, VlPremioCotado, VlPremioMaximo, VlAPagar;
        /// <summary>
        /// Reference loaded by Recuperar; EnviarRequisicao skips the server existence check when
        /// the reference still equals this value.
        /// </summary>
        private string referenciarecuperada = "";
        /// <summary>
        /// One list per game; every selection method works only on the last list, the game being
        /// edited, and more than one list means several random games. Calls to Last() throw on an
        /// empty outer list, which is why the constructor seeds one empty game.
        /// </summary>
        public List<List<int>> Dezenasx = new List<List<int>>();
        /// <summary>
        /// Preferred numbers; SelecionarPreferida never adds one already in the current game, and
        /// GerarAleatorio places them first.
        /// </summary>
        public List<int> Preferidas = new List<int>();
        public List<ExtracaoWorkForceAux> Extracoes = new List<ExtracaoWorkForceAux>();
        /// <summary>
        /// Trail of send attempts; cleared before each new send, written only after a failure, and
        /// sent to the server when a later attempt succeeds or the user gives up.
        /// </summary>
        private List<string> logsenvio = new List<string>();
        #endregion

        #region Construtor
        /// <summary>
        /// The empty game must exist before SelecionarFaixa, because it calls ClearDezenas, which
        /// reads Dezenasx.Last().
        /// </summary>
        public EmitirSuperMania(EmitirSuperManiaAct act)
        {
            SuperManiaAct = act;
            SuperManiaAct.tvcliente.Text = "";
            Dezenasx.Add(new List<int>());
            Preferidas.Clear();
            // Starts on the first band of the agent's table and the first available draw, so
            // Calcular has a band and a draw count to work with.
            SelecionarFaixa(Contexto.Ctx.PadraoAgenteLogado.TabelaSuperMania.Faixas[0]);
            SelecionarExtracao(Contexto.Ctx.ExtracoesSuperMania[0]);
            Calcular();
        }
        #endregion

        #region Recuperar
        /// <summary>
        /// Rebuilds an earlier bet from a stored response. msg records the last step reached, so an
        /// error toast such as "... 4" shows that the failure happened while rebuilding the games.
        /// </summary>
        public void Recuperar(RecuperarApostaReq r, BelroVan.Pcl.Dto.RecuperarApostaRespDetalhe d)
        {
            string msg = "a";
            try
            {
                // An empty reference leaves the client field as the constructor blanked it.
                if (r.Referencia != "")
                {
                    SuperManiaAct.tvcliente.Text = r.Referencia;
                    referenciarecuperada = r.Referencia;
                }
                msg = "1";
                // Looks up the band by its number count; when no band matches, the current band
                // stays and SelecionarDezena drops numbers beyond its size.
                var faixaselecao = Contexto.Ctx.PadraoAgenteLogado.TabelaSuperMania.Faixas.FirstOrDefault(x => x.QtDezenas == d.SuperMania.FaixaSelecao);
                msg = "2";
                if (faixaselecao != null)
                {
                    SelecionarFaixa(faixaselecao);
                }
                msg = "3";
                // The current game is cleared first so the numbers adapter is notified. Then the
                // whole list is emptied and each stored selection becomes a new last game, filled
                // number by number.
                ClearDezenas();
                msg = "4";
                Dezenasx.Clear();
                foreach (var c in d.SuperMania.Selecoes)
                {
                    Dezenasx.Add(new List<int>());
                    foreach (var n in c)
                    {
                        // SelecionarDezena toggles, so a number repeated within a stored selection
                        // ends up removed.
                        SelecionarDezena(n);
                    }
                }
                msg = "5";
                SuperManiaAct.SurpresinhasAdp.NotifyDataSetChanged();
                // Restores the stored gross value as the received value, which also recomputes.
                SetValorEspecie(d.SuperMania.VlApostaBruta);
                Calcular();
                msg = "6";
            }
            catch(Exception ex)
            {
                GToast.Show(ex.Message+" "+msg, true);
            }
        }
        #endregion

        public void SetValorEspecie(decimal vl)
        {
            VlRecebido = vl;
            Calcular();
        }

        #region SelecionarFaixa
        /// <summary>
        /// Switches band and empties the current game. When the random-games panel is visible, it
        /// regenerates as many random games as existed before, at the new size. The count is read
        /// before clearing; Calcular runs again at the end so the totals reflect the rebuilt games.
        /// </summary>
        public void SelecionarFaixa(FaixaSuperMania fx)
        {
            Faixa = fx;
            Calcular();
            var qtd = Dezenasx.Count;
            ClearDezenas();
            if (SuperManiaAct != null)
            {
                SuperManiaAct.FaixasAdp.NotifyDataSetChanged();
                if (SuperManiaAct.llsurpresinhas.Visibility == ViewStates.Visible)
                {
                    SetSurpresinhas(qtd);
                }
            }
            Calcular();
        }
        #endregion

        #region SE Última Dezena
        /// <summary>
        /// True only when the current game is full and d is the number at its last position in
        /// insertion order, not sorted order. For example, with band 5 and game [7,3,9,1,4], d=4
        /// gives true. Any exception, such as a null band, gives false.
        /// </summary>
        public bool UltimaDezena(int d)
        {
            try
            {
                return Dezenasx.Last().Count == Faixa.QtDezenas && Dezenasx.Last()[Faixa.QtDezenas - 1] == d;
            }
            catch (Exception ex)
            {
            }

            return false;
        }
        #endregion

        #region SelecionarPreferida
        /// <summary>
        /// Toggles a preferred number; a number already in the current game is not added. Only the
        /// numbers grid is refreshed, since the totals do not depend on preferences.
        /// </summary>
        public void SelecionarPreferida(int d)
        {
            if (Preferidas.Contains(d))
            {
                Preferidas.Remove(d);
            }
            else if (!ContemDezena(d))
            {
                Preferidas.Add(d);
            }
            if (SuperManiaAct != null)
            {
                SuperManiaAct.DezenasAdp.NotifyDataSetChanged();
            }
        }
        #endregion

        #region SelecionarDezena
        /// <summary>
        /// Toggles a number in the current game; once the game holds the band's size, further new
        /// numbers are ignored.
        /// </summary>
        public void SelecionarDezena(int d)
        {
            if (ContemDezena(d))
            {
                Dezenasx.Last().Remove(d);
            }
            else if (Dezenasx.Last().Count < Faixa.QtDezenas)
            {
                Dezenasx.Last().Add(d);
            }
            if (SuperManiaAct != null)
            {
                SuperManiaAct.DezenasAdp.NotifyDataSetChanged();
            }
            Calcular();
        }
        #endregion

        #region ClearDezenas
        public void ClearDezenas()
        {
            Dezenasx.Last().Clear();
            if (SuperManiaAct != null)
            {
                SuperManiaAct.DezenasAdp.NotifyDataSetChanged();
            }
        }
        #endregion

        #region GerarAleatorio
        /// <summary>
        /// Fills the current game: preferred numbers first, up to the band size, then random
        /// numbers 0 to 99 (the upper bound of Next is exclusive), skipping repeats. The loop ends
        /// only when the game reaches the band size, so it relies on QtDezenas being at most 100.
        /// </summary>
        public void GerarAleatorio()
        {
            ClearDezenas();
            Dezenasx.Last().AddRange(Preferidas.Take(Faixa.QtDezenas));
            while (true)
            {
                if (Dezenasx.Last().Count >= Faixa.QtDezenas)
                {
                    break;
                }

                var d = Contexto.Ctx.Rnd.Next(0, 100);
                if (!ContemDezena(d))
                {
                    SelecionarDezena(d);
                }
            }
            if (SuperManiaAct != null)
            {
                SuperManiaAct.DezenasAdp.NotifyDataSetChanged();
            }
            Calcular();
        }
        #endregion

        #region SetSurpresinhas
        /// <summary>
        /// Works on the static current activity's bet rather than on this instance. It replaces all
        /// games with qtd random ones; each new empty list becomes Last, so GerarAleatorio fills
        /// it. A qtd of 0 leaves no games at all.
        /// </summary>
        public void SetSurpresinhas(int qtd)
        {
            EmitirSuperManiaAct.Currentx.Aposta.Dezenasx.Clear();
            for (var i = 1; i <= qtd; i++)
            {
                EmitirSuperManiaAct.Currentx.Aposta.Dezenasx.Add(new List<int>());
                EmitirSuperManiaAct.Currentx.Aposta.GerarAleatorio();
            }
            EmitirSuperManiaAct.Currentx.SurpresinhasAdp.NotifyDataSetChanged();
            EmitirSuperManiaAct.Currentx.ApostasAdp.NotifyDataSetChanged();
        }
        #endregion

        #region ContemDezena
        public bool ContemDezena(int d)
        {
            return Dezenasx.Last().Contains(d);
        }
        #endregion

        #region SelecionarExtracao
        /// <summary>
        /// Toggles a draw, matched by EI rather than by reference. Removal is refused when it is
        /// the only draw, so once one is chosen at least one always stays.
        /// </summary>
        public void SelecionarExtracao(ExtracaoWorkForceAux e)
        {
            if (ContemExtracao(e))
            {
                if (Extracoes.Count == 1)
                {
                    return;
                }

                // Removes the stored instance found by EI, since e may be a different object with
                // the same EI.
                Extracoes.Remove(Extracoes.FirstOrDefault(x => x.EI == e.EI));
            }
            else
            {
                Extracoes.Add(e);
            }
            if (SuperManiaAct != null)
            {
                SuperManiaAct.ExtracoesAdp.NotifyDataSetChanged();
            }
            Calcular();
        }
        #endregion

        #region ContemExtracao
        public bool ContemExtracao(ExtracaoWorkForceAux e)
        {
            return Extracoes.FirstOrDefault(x => x.EI == e.EI) != null;
        }
        #endregion

        #region Calcular
        public event CalculoChangedEventHandler CalculoChanged;
        public delegate void CalculoChangedEventHandler(object sender, EventArgs v);
        /// <summary>
        /// Derives all amounts from the received value. Example: value 10, fixed commission 0, rate
        /// 20%, repasse 0 gives commission 2 and net 8. With a first-hit factor of 1000, the prize
        /// is 8000 and the rate 1000. Without a logged-in agent, only the views are refreshed with
        /// the previous values, and no event fires.
        /// </summary>
        public void Calcular()
        {
            var msg = "a";
            try
            {

                if (SuperManiaAct != null)
                {
                    // The finish button appears only when a band is set, the current game is full,
                    // an agent is logged in and the "EMITIRSUPERMANIA_WF" permission is granted.
                    SuperManiaAct.ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Faixa != null && Dezenasx.Last().Count == Faixa.QtDezenas && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRSUPERMANIA_WF"));
                }
                if (!Contexto.Ctx.HasAgente)
                {
                    AtualizarUi();
                }
                else
                {
                    var Padraox = Contexto.Ctx.PadraoAgenteLogado;

                    // The game count is the number of games, not the number of numbers picked.
                    QtJogo = Dezenasx.Count;
                    if (SuperManiaAct != null)
                    {
                        SuperManiaAct.tvfaixa.Text = Dezenasx.Last().Count.ToString("00") + "/" + Faixa.QtDezenas.ToString("00");
                    }
                    VlApostaBruta = VlRecebido;
                    // The agent's fixed commission plus the percentage of the gross value, rounded
                    // to 2 places.
                    VlComissaoColocacao = Padraox.VlComissaoColocacao + Math.Round((VlApostaBruta * Padraox.TxComissaoColocacao) / 100, 2);
                    VlApostaLiquida = VlApostaBruta - VlComissaoColocacao - VlRepasse;
                    // Only the first entry of the band's Acertos sets the prize factor.
                    VlPremioCotado = Math.Round((VlApostaLiquida * (decimal)Faixa.Acertos.First().FtPremio), 2);
                    // Avoids dividing by zero when the net value is 0.
                    TxPremioCotado = VlApostaLiquida == 0 ? 0 : Math.Round((VlPremioCotado / VlApostaLiquida), 2);
                    VlPremioMaximo = VlPremioCotado;
                    // Draws × value per game × games. For example, 2 draws, 3 games and 10 per
                    // game give 60.
                    VlAPagar = (decimal)Extracoes.Count * VlApostaBruta * Dezenasx.Count;
                    AtualizarUi();
                    if (CalculoChanged != null)
                    {
                        CalculoChanged(this, new EventArgs());
                    }
                }
            }
            catch(Exception ex)
            {
                GToast.Show(ex.Message+" "+msg, true);
            }
        }
        #endregion

        #region VlApostaMinima
        public decimal VlApostaMinima()
        {
            if (!Contexto.Ctx.HasAgente)
            {
                return 0;
            }
            return Contexto.Ctx.PadraoAgenteLogado.TabelaSuperMania.VlApostaMinima;
        }
        #endregion

        #region VlApostaMaxima
        public decimal VlApostaMaxima()
        {
            if (!Contexto.Ctx.HasAgente || Faixa == null)
            {
                return 0;
            }
            return Faixa.VlApostaMaxima;
        }
        #endregion

        #region AtualizarUi
        /// <summary>
        /// Writes the amounts and toggles buttons. Delete and finish are hidden while
        /// Aposta.Ocupado is set, and a single game shows the number grid while several show the
        /// list of bets.
        /// </summary>
        private void AtualizarUi()
        {
            if (SuperManiaAct != null)
            {
                SuperManiaAct.tvvaloraposta.Text = "R$ " + VlApostaBruta.ToString("#,##0.00");
                SuperManiaAct.tvvalorpremio.Text = "R$ " + VlPremioMaximo.ToString("#,##0.00");
                SuperManiaAct.tvvalorapagar.Text = "R$ " + VlAPagar.ToString("#,##0.00");
                SuperManiaAct.ivexcluir.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(QtJogo > 0 && !Aposta.Ocupado);
                SuperManiaAct.ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(!Aposta.Ocupado && Faixa != null && Dezenasx.Last().Count == Faixa.QtDezenas && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRSUPERMANIA_WF"));
                SuperManiaAct.gvdezenas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Dezenasx.Count == 1);
                SuperManiaAct.gvapostas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Dezenasx.Count>1);
            }
        }
        #endregion

        #region GetResumo
        /// <summary>
        /// Builds the confirmation text. With several games the value label reads "p/", since the
        /// value applies per game. The bet count is games × draws, and each game is sorted and
        /// printed with two digits, e.g. [9,3,12] as "03 09 12".
        /// </summary>
        public string GetResumo()
        {
            string resumo = "Valor " + (Dezenasx.Count>1 ? "p/" : " da") + " Aposta: " + this.VlApostaBruta.ToString("n2");
            resumo += Environment.NewLine + "Qtd Dezenas: " + Faixa.QtDezenas.ToString("00");
            resumo += Environment.NewLine + "Prêmio Máximo: " + this.VlPremioMaximo.ToString("#,##0.00");
            if (Extracoes.Count > 1)
            {
                resumo += Environment.NewLine + "Qtd.Extrações: " + Extracoes.Count.ToString();
            }
            if(Dezenasx.Count>1 || Extracoes.Count > 1)
            {
                resumo += Environment.NewLine + "Qtd.Apostas: " + (Dezenasx.Count * Extracoes.Count).ToString();
            }            
            resumo += Environment.NewLine + "VALOR A PAGAR: " + this.VlAPagar.ToString("#,##0.00");
            foreach (var d in Dezenasx)
            {
                string num = "";
                foreach (var n in d.OrderBy(x => x))
                {
                    if (num == "")
                    {
                        num += n.ToString("00");
                    }
                    else
                    {
                        num += " " + n.ToString("00");
                    }
                }
                resumo += Environment.NewLine + "Aposta: " + num + Environment.NewLine;
            }
            return resumo;
        }
        #endregion

        #region Validar
        /// <summary>
        /// Recomputes, then throws with a readable message when the request breaks a rule: value
        /// below the table minimum (0 without an agent), value above the band maximum (0 without an
        /// agent or band), prize or rate over the cap, or any game whose size differs from the
        /// band.
        /// </summary>
        public void Validar(EmitirSuperManiaReq r)
        {
            this.Calcular();
            if (r.VlApostaBruta < VlApostaMinima())
            {
                throw new Exception("Vl Aposta Mínima: " + this.VlApostaMinima().ToString("n2"));
            }
            if (r.VlApostaBruta > VlApostaMaxima())
            {
                throw new Exception("Vl Aposta Máxima: " + VlApostaMaxima().ToString("n2"));
            }
            if (r.VlPremioCotado > 999999999999999)
            {
                throw new Exception("Vl Prm Máx Excedido-Reduza A Qtd de Odds");
            }
            if (r.TxPremioCotado > 999999999999999)
            {
                throw new Exception("Tx Prm Máx Excedida-Reduza A Qtd de Odds");
            }
            foreach (var c in Dezenasx)
            {
                if (c.Count != r.FaixaSelecao)
                {
                    throw new Exception("Qtd Dezenas Inválida !!! Fx:" + r.FaixaSelecao.ToString() + "+ Dez:" + c.Count.ToString());
                }
            }
        }
        #endregion

        #region SolicitarConfirmacaox
        /// <summary>
        /// Asks for confirmation with the summary and the table's confirmation threshold; the
        /// callback sends with a repeated bet not yet authorized.
        /// </summary>
        public void SolicitarConfirmacaox(GActivity act)
        {
            Aposta.SolicitarConfirmacaox(BelroVan.Pcl.Dto.TipoAposta.ENTipo.SM, act, GetResumo(), VlApostaBruta, Contexto.Ctx.PadraoAgenteLogado.TabelaSuperMania.VlApostaAConfirmar, async c =>
            {
                await EnviarRequisicao(act, c, false);
            }, "Enviando a Aposta");
        }
        #endregion

        #region EnviarRequisicao
        /// <summary>
        /// Prepares the request, then hands it to EnviarRequisicaoCore. Any failure before that
        /// shows an error, hides the progress dialog, clears Aposta.Ocupado and refreshes the
        /// views.
        /// </summary>
        public async System.Threading.Tasks.Task EnviarRequisicao(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada)
        {
            try
            {
                // Applies the service cost as repasse and recomputes. This also runs when an
                // earlier repasse is nonzero, so a cost that drops to zero resets it.
                if (cfgconf.GetCustoServicos() > decimal.Zero || VlRepasse != 0)
                {
                    VlRepasse = cfgconf.GetCustoServicos();
                    Calcular();
                }
                var Req = new EmitirSuperManiaReq();
                Req.Origem = Origem;
                if (Contexto.Ctx.ModoOperacao == ENModoOperacao.Treinamento)
                {
                    GToast.Show("Aposta Em MODO TREINAMENTO", false);
                }
                // The printer is tested before anything is sent; a failed test throws into the
                // catch, so no request leaves.
                if (cfgconf.DestinoSlip == ENDestinoSlip.Impressao)
                {
                    GToast.Show("Testando Impressora...", true);
                    await GPrinter.Criar("").TesteConexaoz();
                    Req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
                }
                else
                {
                    Req.ModeloImpressora = ENModelo.Nenhuma;
                }
                Req.Localizacao = Utils.CriarLocalizacao();
                Req.ClienteId = 0;
                Req.AgenciaId = Contexto.Ctx.AuthResp.ConfigsAgente.Agencia.AgenciaId;
                Req.AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.Observacao = "";
                Req.ModoOperacao = Contexto.Ctx.ModoOperacao;
                Req.TipoApostaId = BelroVan.Pcl.Dto.TipoAposta.ENTipo.SM;
                Req.DestinoSlip = cfgconf.DestinoSlip;
                if (SuperManiaAct != null)
                {
                    Req.Referencia = SuperManiaAct.tvcliente.Text;
                }
                Req.VlRecebido = this.VlRecebido;
                Req.FinalizadoraId = Finalizadora.FinalizadoraIdEspecie;
                Req.QtJogo = this.QtJogo;
                Req.VlApostaBruta = VlApostaBruta;
                Req.VlComissaoColocacao = VlComissaoColocacao;
                Req.VlRepasse = VlRepasse;
                Req.VlApostaLiquida = VlApostaLiquida;
                Req.TxPremioCotado = TxPremioCotado;
                Req.VlPremioCotado = VlPremioCotado;
                Req.VlPremioMaximo = VlPremioMaximo;
                Req.FaixaSelecao = Faixa.QtDezenas;
                Req.Selecoes = new List<List<int>>();
                foreach (var d in Dezenasx)
                {
                    Req.Selecoes.Add(d.OrderBy(x => x).ToList());
                }
                Req.Extracoes = new List<long>();
                Req.Extracoes.AddRange(Extracoes.Select(x => x.EI));
                Req.Telefone = cfgconf.NumeroTelefone;
                Req.Processamento = cfgconf.GetProcessamento();
                Req.VersaoJogo = "1";
                // A reference containing "..." must not already exist on the server, unless it is
                // the one loaded by Recuperar.
                if (Req.Referencia.Contains("...") && referenciarecuperada != Req.Referencia)
                {
                    if (await Aposta.ReferenciaExiste(Req.Referencia, BelroVan.Pcl.Dto.TipoAposta.ENTipo.SM))
                    {
                        throw new Exception("Cliente...Perfil Já Existe!!!");
                    }
                }
                Validar(Req);
                // Compares the request hash with the hash saved after the last successful Super
                // Mania bet. On a match, an authorized retry is tagged "#igualaut#"; otherwise the
                // user is asked, and acceptance re-enters with apostaigualautorizada true.
                string hashaposta = Req.GetMD5DuplicidadeHash();
                if (Contexto.Ctx.ConfigApp.Load("hashultimasm", "", true) == hashaposta)
                {
                    if (apostaigualautorizada)
                    {
                        Req.Processamento += "#igualaut#";
                    }
                    else
                    {
                        // Busy state and progress are cleared before asking, so the screen stays
                        // usable if the user declines.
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
                // Clears the last-document type; it is set back to "sm" only after a successful
                // send.
                Contexto.Ctx.SaveTpUltDoc("");
                // The NSU is taken once here, so every retry of this request reuses it.
                Req.Nsu2 = Contexto.Ctx.GetNsuNow();
                logsenvio.Clear();
                await EnviarRequisicaoCore(act, cfgconf, apostaigualautorizada, hashaposta, Req, false);
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(act, ex, "Falha Enviando a Aposta");
                act.HideProgressDialog();
                Aposta.Ocupado = false;
                AtualizarUi();
            }
        }
        #endregion
        /// <summary>
        /// Sends the attempt logs newest first; with no response, 0 is passed in place of one.
        /// </summary>
        void EnviarLogsEnvio(EmitirSuperManiaReq Req, EmitirSuperManiaResp resp)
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
        #region EnviarRequisicaoCore
        /// <summary>
        /// enviada separates a failure before the server answered, which offers a retry or give-up
        /// choice, from a failure after it. After an answer the bet is registered, so only a toast
        /// is shown. Retries reuse the same request object.
        /// </summary>
        private async System.Threading.Tasks.Task EnviarRequisicaoCore(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada, string hashaposta, EmitirSuperManiaReq Req, bool retry)
        {
            bool enviada = false;
            try
            {
                if (retry)
                {
                    act.ShowProgressDialog("Enviando a Aposta", true);
                }
                // The log is non-empty only after an earlier failure, so a first attempt that
                // succeeds writes nothing.
                if (logsenvio.Count > 0)
                {
                    logsenvio.Add("Nova tentativa de envio da aposta para o servidor");
                }
                EmitirSuperManiaResp Resp = await Contexto.Ctx.RestClient.Post<EmitirSuperManiaReq, EmitirSuperManiaResp>("api/v1/root/aposta/emitir/SuperMania", Req);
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
                        // Also logs the response stored under "ultimaltresp"; any error here is
                        // only toasted, so the bet flow continues.
                        var ultimaltresp = Utils.DeserializeFromString<EmitirSuperManiaResp>(Contexto.Ctx.ConfigApp.Load("ultimaltresp", null, true));
                        Aposta.EnviarLog(ultimaltresp, "Aposta igual a posterior confirmada p/agente [igualpost:sim]", "");
                    }
                    catch (Exception ex)
                    {
                        GToast.Show(ex, "Logando Igual Autorizada");
                    }
                }
                // Saved only after success, so the next duplicate check compares against this bet.
                Contexto.Ctx.ConfigApp.Save("ultimasmresp", Resp.SerializeToString(), true);
                Contexto.Ctx.SaveTpUltDoc("sm");
                Contexto.Ctx.ConfigApp.Save("hashultimasm", hashaposta, true);
                string localizadores = "Localizadores:" + Environment.NewLine;
                foreach (var r in Resp.Detalhes)
                {
                    localizadores += r.Localizador.GetMascaraLocalizador() + Environment.NewLine;
                }
                GToast.Show("Aposta: " + localizadores + Environment.NewLine + "Sld Disp:" + Resp.SaldoLimite.ToString("n2"), true);
                // The screen is reset before the slip is routed, so a print or share failure does
                // not leave the sent bet open for editing.
                ResetAposta(Req);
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

                logsenvio.Add("Houve um erro enviando a aposta para os nosso servidores." + ex.Message + " " + ex.StackTrace);
                act.HideProgressDialog();
                Aposta.Ocupado = false;
                // "Repetir" re-enters with retry true, which reopens the progress dialog. The
                // other choice flushes the log with no response and resets the screen.
                GDialog.ShowOptions(act, "Houve um erro enviando a aposta para os nosso servidores." + Environment.NewLine + Environment.NewLine + ex.Message, "Atenção!!!", "Repetir", async() =>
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
        #endregion

        #region DirecionarSlip
        /// <summary>
        /// Static so a stored response can be routed again; the destination is read from the first
        /// detail only, and an unknown destination does nothing.
        /// </summary>
        public static async System.Threading.Tasks.Task DirecionarSlip(GActivity act, EmitirSuperManiaResp rs, bool reimprimindo, string motivo)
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
                // Shares one link message listing each detail's draw date and time and its query
                // URL.
                await Aposta.CompartilharLinkx(act, rs.Detalhes.Select(e => e.ApostaId).ToList(), "Super Mania" + "\n" + string.Join("", rs.Detalhes.Select(e => "Extração em " + e.ExtracaoData.ToString("dd/MM HH:mm") + "\n " + e.UrlConsulta + "\n\n").ToList()), reimprimindo);
            }
        }
        #endregion

        #region CompartilharImagem
        /// <summary>
        /// Shares one image per bet, then logs the start, the end and any error. On error it offers
        /// a retry, which calls itself with reimprimindo true, or a give-up that is logged.
        /// </summary>
        static async System.Threading.Tasks.Task CompartilharImagem(GActivity act, EmitirSuperManiaResp rs, bool reimprimindo, string motivo)
        {
            var proc = (reimprimindo ? "Recompartilhamento" : "Compartilhamento") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {
                GToast.Show("Baixando imagens...", true);
                Aposta.EnviarLog(rs, proc + " [selecionou compartilhar imagem]", "");
                Dictionary<string, string> Files = new Dictionary<string, string>();
                foreach (var r in rs.Detalhes)
                {
                    // Keyed by bet id; Dictionary.Add throws on a repeated key, which lands in the
                    // catch.
                    Files.Add(r.ApostaId.ToString(), string.Format("api/v1/resources/apostas/{0}/png", r.ApostaId));
                }
                await Utils.ShareImagesx(act, Files, "Apostas");
                Aposta.EnviarLog(rs, proc + " [fin:ok]", "");
                act.HideProgressDialog();
            }
            catch (Exception ex)
            {
                Aposta.EnviarLog(rs, proc + " [err:erro compartilhando]", "");
                act.HideProgressDialog();
                Utils.Nada(ex);
                GDialog.ShowOptions(act, "Erro Compartilhando Aposta", "Vega Apostas", "Repetir", async () =>
                {
                    act.ShowProgressDialog("Compartilhando a Aposta", true);
                    await CompartilharImagem(act, rs, true, motivo);
                }, "Desistir", () =>
                {
                    Aposta.EnviarLog(rs, proc + " [fin:desistiu]", "");
                });
            }
        }
        #endregion

        #region ResetAposta
        /// <summary>
        /// Restarts the activity's bet entry; without an activity it does nothing.
        /// </summary>
        void ResetAposta(EmitirSuperManiaReq Req)
        {
            if (SuperManiaAct != null)
            {
                SuperManiaAct.EmitirAposta();
            }
        }
        #endregion

        #region Imprimir
        /// <summary>
        /// Prints each detail's slip in order, then logs the result; on error it offers a retry
        /// with reimprimindo true, or a logged give-up.
        /// </summary>
        static async System.Threading.Tasks.Task Imprimir(GActivity act, EmitirSuperManiaResp rs, bool reimprimindo, string motivo)
        {
            var proc = (reimprimindo ? "Reimpressão" : "Impressão") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {
                GToast.Show("Imprimindo...", true);
                foreach (var r in rs.Detalhes)
                {
                    // ip is -1 for a detail of the first draw and 1 otherwise, and uf is -1 for a
                    // detail of the last draw and 0 otherwise. With draws A, B and C the pairs are
                    // (-1,0), (1,0) and (1,-1); a single detail gives (-1,-1).
                    int ip = (r.ExtracaoId == rs.Detalhes.First().ExtracaoId ? -1 : 1);
                    int uf = (r.ExtracaoId == rs.Detalhes.Last().ExtracaoId ? -1 : 0);
                    await GPrinter.Criar("").Imprimir(r.Slip.Script, false, reimprimindo, ip, uf);
                }
                Aposta.EnviarLog(rs, proc + " [fin:ok]", "");
                act.HideProgressDialog();
            }
            catch (Exception ex)
            {
                Aposta.EnviarLog(rs, proc + " [err:erro imp]", "");
                act.HideProgressDialog();
                Utils.Nada(ex);
                GDialog.ShowOptions(act, "Erro Imprimindo", "Vega Apostas", "Repetir", async () =>
                {
                    act.ShowProgressDialog("Imprimindo a Aposta", true);
                    await Imprimir(act, rs, true, motivo);
                }, "Desistir", () =>
                {
                    Aposta.EnviarLog(rs, proc + " [fin:desistiu]", "");
                });
            }
        }
        #endregion
    }
}
