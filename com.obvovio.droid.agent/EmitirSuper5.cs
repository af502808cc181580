/*
 * Holds and prices one Super5 bet on the agent screen, then sends it to the server and delivers
 * the resulting slip. `Dezenasx` holds one list of numbers per game, and the last list is always
 * the one being edited. The selection methods edit that list, the range (`Faixa`) or the draws,
 * then call `Calcular`, which recomputes the amounts and refreshes the bound activity's views.
 * Sending runs from `SolicitarConfirmacaox` to `EnviarRequisicao`, then `EnviarRequisicaoCore`,
 * then `DirecionarSlip`. It shares state with the activity through `Aposta.Ocupado` and two stored
 * keys: the hash and the response of the last successful send.
 */
using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.Aposta;
using static BelroVan.Pcl.Dto.Impressora;
using System;
using System.Collections.Generic;
using System.Linq;
using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using System.Threading.Tasks;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// Every method that reads `Dezenasx.Last()` expects at least one game in the list.
    /// </summary>
    public class EmitirSuper5
    {
        /// <summary>
        /// Activity whose views and adapters are refreshed; each UI step checks it for null.
        /// </summary>
        EmitirSuper5Act Super5Act;
        public ENOrigem Origem;
        /// <summary>
        /// Customer reference loaded by `Recuperar`; `EnviarRequisicao` skips the server check that
        /// a reference already exists when the text still equals it.
        /// </summary>
        string referenciarecuperada = "";

        //Solicitacao
        public List<List<int>> Dezenasx = new List<List<int>>();
        /// <summary>
        /// Numbers the user wants in every random game; `GerarAleatorio` seeds each game with them
        /// before filling the rest.
        /// </summary>
        public List<int> Preferidas = new List<int>();
        /// <summary>
        /// Draws the bet is placed on; `SelecionarExtracao` never removes the last one.
        /// </summary>
        public List<ExtracaoWorkForceAux> Extracoes = new List<ExtracaoWorkForceAux>();

        /// <summary>
        /// Cash amount entered per game; `Calcular` copies it into `VlApostaBruta`.
        /// </summary>
        public decimal VlRecebido;
        public FaixaQuininha Faixa;
        public int QtJogo;
        public decimal VlApostaBruta;
        public decimal VlComissaoColocacao;
        /// <summary>
        /// Service cost taken off the gross amount; it is set only from the confirmation settings
        /// in `EnviarRequisicao`.
        /// </summary>
        public decimal VlRepasse;
        public decimal VlApostaLiquida;
        public decimal TxPremioCotado;
        public decimal VlPremioCotado;
        public decimal VlPremioMaximo;
        public decimal VlAPagar;

        /// <summary>
        /// The empty game must be added before `SelecionarFaixax`, because that call clears
        /// `Dezenasx.Last()`. Default values are the first range of the agent's table and the first
        /// Super5 draw in the context.
        /// </summary>
        public EmitirSuper5(EmitirSuper5Act act)
        {
            Super5Act = act;
            Super5Act.tvcliente.Text = "";

            Dezenasx.Add(new List<int>());
            Preferidas.Clear();
            SelecionarFaixax(Contexto.Ctx.PadraoAgenteLogado.TabelaQuininha.Faixas[0]);
            SelecionarExtracao(Contexto.Ctx.ExtracoesSuper5x[0]);
            Calcular();
        }

        /// <summary>
        /// Rebuilds the screen from a bet read back from the server: the reference, the range
        /// matching the stored selection size, each stored game and the gross amount.
        /// </summary>
        public void Recuperar(RecuperarApostaReq r, RecuperarApostaRespDetalhe d)
        {
            // The reference is kept so that a resend under the same name is not rejected as an
            // existing customer.
            if (r.Referencia != "")
            {
                    Super5Act.tvcliente.Text = r.Referencia;
                    referenciarecuperada = r.Referencia;
            }
            // If no range has the stored size, the current range stays, and numbers beyond its
            // size are dropped by `SelecionarDezena`.
            var fx = Contexto.Ctx.PadraoAgenteLogado.TabelaQuininha.Faixas.FirstOrDefault(x => x.QtDezenas == d.Quininha.FaixaSelecao);
            if (fx != null)
                SelecionarFaixax(fx);
            // The current game is cleared before the list is emptied; clearing afterwards would
            // fail on `Last()` of an empty list.
            ClearDezenas();
            Dezenasx.Clear();
            foreach (var sel in d.Quininha.Selecoes)
            {
                // Each stored selection gets a fresh game so that `SelecionarDezena`, which edits
                // only the last game, fills it. A number repeated within one selection is toggled
                // off again.
                Dezenasx.Add(new List<int>());
                foreach (var dez in sel)
                {
                    SelecionarDezena(dez);
                }
            }
            Super5Act.SurpresinhasAdp.NotifyDataSetChanged();
            SetValorEspecie(d.Quininha.VlApostaBruta);
            Calcular();
        }

        /// <summary>
        /// `VlRecebido` is the per-game stake; for example, 5.00 with 3 games and 2 draws gives
        /// 30.00 to pay.
        /// </summary>
        public void SetValorEspecie(decimal vl)
        {
            VlRecebido = vl;
            Calcular();
        }
        /// <summary>
        /// Changing the range empties the current game. When the random-games panel is visible, it
        /// also regenerates as many random games as existed before.
        /// </summary>
        public void SelecionarFaixax(FaixaQuininha fx)
        {
            Faixa = fx;
            Calcular();
            // The count is read before `SetSurpresinhas` clears and refills the game list.
            var qtdap = Dezenasx.Count;
            ClearDezenas();
            if (Super5Act != null)
            {
                Super5Act.FaixasAdp.NotifyDataSetChanged();
                if (Super5Act.llsurpresinhas.Visibility == ViewStates.Visible)
                {
                    SetSurpresinhas(qtdap);
                }
            }
            // Recomputed again because the numbers and game count may have changed since the first
            // `Calcular`.
            Calcular();
        }
        /// <summary>
        /// True when the current game is full and `d` sits in its final position, that is, the
        /// number that completed it. Any exception, such as a null range, yields false.
        /// </summary>
        public bool UltimaDezena(int d)
        {
            try
            {
                return Dezenasx.Last().Count == Faixa.QtDezenas && Dezenasx.Last()[Faixa.QtDezenas - 1] == d;
            }
            catch (Exception ex)
            { }
            return false;
        }

        /// <summary>
        /// Toggles a preferred number. A number already in the current game is not added, so
        /// preferences never duplicate a manual pick.
        /// </summary>
        public void SelecionarPreferida(int d)
        {
            if (Preferidas.Contains(d))
            {
                Preferidas.Remove(d);
            }
            else
            {
                if (!ContemDezena(d))
                    Preferidas.Add(d);
            }
            if (Super5Act != null)
            {
                Super5Act.DezenasAdp.NotifyDataSetChanged();
            }
        }

        /// <summary>
        /// Toggles `d` in the current game. Adding is ignored once the game holds `Faixa.QtDezenas`
        /// numbers, so a game never exceeds its range.
        /// </summary>
        public void SelecionarDezena(int d)
        {
            if (ContemDezena(d))
            {
                Dezenasx.Last().Remove(d);
            }
            else
            {
                if (Dezenasx.Last().Count < Faixa.QtDezenas)
                    Dezenasx.Last().Add(d);
            }
            if (Super5Act != null)
            {
                Super5Act.DezenasAdp.NotifyDataSetChanged();
            }
            Calcular();
        }
        public void ClearDezenas()
        {
            Dezenasx.Last().Clear();
            if (Super5Act != null)
            {
                Super5Act.DezenasAdp.NotifyDataSetChanged();
            }
        }

        /// <summary>
        /// Fills the current game with up to `QtDezenas` preferred numbers, then draws random
        /// numbers from 1 to 80 (`Next`'s upper bound is exclusive) until full. Drawn numbers
        /// already in the game are skipped and redrawn, so the loop ends only when the range size
        /// can be reached with distinct values.
        /// </summary>
        private void GerarAleatorio()
        {
            ClearDezenas();
            Dezenasx.Last().AddRange(Preferidas.Take(Faixa.QtDezenas));
            while (Dezenasx.Last().Count < Faixa.QtDezenas)
            {
                var num = Contexto.Ctx.Rnd.Next(1, 81);
                if (!ContemDezena(num))
                    SelecionarDezena(num);
            }
            if (Super5Act != null)
            {
                Super5Act.DezenasAdp.NotifyDataSetChanged();
            }
            Calcular();
        }

        /// <summary>
        /// Works on the `Aposta` of the static current activity rather than on `this`. It replaces
        /// all games with `qtdap` random ones; for example, `qtdap` = 3 yields three independently
        /// drawn games.
        /// </summary>
        public void SetSurpresinhas(int qtdap)
        {
            EmitirSuper5Act.Currentx.Aposta.Dezenasx.Clear();
            for (int i = 1; i <= qtdap; i++)
            {
                EmitirSuper5Act.Currentx.Aposta.Dezenasx.Add(new List<int>());
                EmitirSuper5Act.Currentx.Aposta.GerarAleatorio();
            }
            EmitirSuper5Act.Currentx.SurpresinhasAdp.NotifyDataSetChanged();
            EmitirSuper5Act.Currentx.ApostasAdp.NotifyDataSetChanged();
        }

        /// <summary>
        /// Checks only the game being edited, not earlier ones.
        /// </summary>
        public bool ContemDezena(int d)
        {
            return Dezenasx.Last().Contains(d);
        }

        /// <summary>
        /// Toggles a draw, matched by `EI` rather than by reference. Removing the only remaining
        /// draw is refused and returns before any refresh or recalculation.
        /// </summary>
        public void SelecionarExtracao(ExtracaoWorkForceAux e)
        {
            if (ContemExtracao(e))
            {
                if (Extracoes.Count == 1)
                    return;
                Extracoes.Remove(Extracoes.FirstOrDefault(x => x.EI == e.EI));
            }
            else
            {
                Extracoes.Add(e);
            }
            if (Super5Act != null)
            {
                Super5Act.ExtracoesAdp.NotifyDataSetChanged();
            }
            Calcular();
        }

        public bool ContemExtracao(ExtracaoWorkForceAux e)
        {
            return Extracoes.FirstOrDefault(x => x.EI == e.EI) != null;
        }

        /// <summary>
        /// Recomputes every amount from `VlRecebido`, the agent's commission settings, the range's
        /// prize factor and the counts of games and draws. It then updates the views and raises
        /// `CalculoChangedx`. Any exception is shown as a toast instead of propagating.
        /// </summary>
        public void Calcular()
        {
            string str = "a";
            try
            {
                if (Super5Act != null)
                {
                    Super5Act.ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Faixa != null && Dezenasx.Last().Count == Faixa.QtDezenas && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRQUININHA_WF"));
                }
                // Without a logged agent there are no commission rates, so only the views are
                // refreshed with the previous amounts.
                if (!Contexto.Ctx.HasAgente)
                {
                    AtualizarUi();
                    return;
                }
                var Current = Contexto.Ctx.PadraoAgenteLogado;
                QtJogo = Dezenasx.Count;

                if (Super5Act != null)
                {
                    Super5Act.tvfaixa.Text = Dezenasx.Last().Count.ToString("00") + "/" + Faixa.QtDezenas.ToString("00");
                }

                VlApostaBruta = VlRecebido;
                // Commission is a fixed amount plus a percentage of the gross, rounded to cents.
                // Example: gross 10.00, fixed 0, rate 20 gives 2.00.
                VlComissaoColocacao = Current.VlComissaoColocacao + Math.Round(VlApostaBruta * Current.TxComissaoColocacao / 100, 2);
                // Continuing the example, with no service cost the net is 10.00 - 2.00 = 8.00.
                VlApostaLiquida = VlApostaBruta - VlComissaoColocacao - VlRepasse;

                // Prize per game is the net times the range factor; for example, 8.00 × 500 =
                // 4000.00. The rate is prize over net, 500.00, and it is forced to 0 when the net
                // is zero to avoid dividing by zero.
                VlPremioCotado = Math.Round(VlApostaLiquida * (decimal)Faixa.FtPremio, 2);
                TxPremioCotado = VlApostaLiquida == 0 ? 0 : Math.Round(VlPremioCotado / VlApostaLiquida, 2);
                VlPremioMaximo = VlPremioCotado;
                // Total due multiplies the per-game stake by both counts; for example, 2 draws ×
                // 10.00 × 3 games = 60.00.
                VlAPagar = Extracoes.Count * VlApostaBruta * Dezenasx.Count;
                AtualizarUi();

                // Raised only after a successful calculation with an agent logged in.
                if (CalculoChangedx != null)
                    CalculoChangedx(this, new EventArgs());
            }
            catch (Exception ex)
            {
                GToast.Show(ex.Message + " " + str, true, ToastLength.Short);
            }
        }

        /// <summary>
        /// Minimum stake from the agent's table, or 0 when no agent is logged in.
        /// </summary>
        public decimal VlApostaMinima()
        {
            if (!Contexto.Ctx.HasAgente)
            {
                return 0;
            }
            return Contexto.Ctx.PadraoAgenteLogado.TabelaQuininha.VlApostaMinima;
        }

        /// <summary>
        /// Maximum stake comes from the selected range. With no agent or no range it is 0, so
        /// `Validar` rejects any positive stake.
        /// </summary>
        public decimal VlApostaMaxima()
        {
            if (!Contexto.Ctx.HasAgente || Faixa == null)
            {
                return 0;
            }
            return Faixa.VlApostaMaxima;
        }

        /// <summary>
        /// The visibility set here replaces the one set at the start of `Calcular`. It also hides
        /// the finish and delete buttons while `Aposta.Ocupado` is set, which covers a send in
        /// progress.
        /// </summary>
        private void AtualizarUi()
        {
            if (Super5Act != null)
            {
                Super5Act.tvvaloraposta.Text = "R$ " + VlApostaBruta.ToString("#,##0.00");
                Super5Act.tvpremio.Text = "R$ " + VlPremioMaximo.ToString("#,##0.00");
                Super5Act.tvvalorapagar.Text = "R$ " + VlAPagar.ToString("#,##0.00");
                Super5Act.ivexcluir.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(QtJogo > 0 && !Aposta.Ocupado);
                Super5Act.ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(!Aposta.Ocupado && Faixa != null && Dezenasx.Last().Count == Faixa.QtDezenas && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EmitirQuininha_WF"));
                // The number grid shows only for a single game; a list of games replaces it when
                // there are several.
                Super5Act.gvdezenas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Dezenasx.Count == 1);
                Super5Act.gvapostas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Dezenasx.Count > 1);
            }
        }

        public event CalculoChangedxEventHandler CalculoChangedx;
        public delegate void CalculoChangedxEventHandler(object sender, EventArgs v);

        /// <summary>
        /// Throws with a user-facing message on the first rule broken: stake limits, prize and rate
        /// caps, and every game having exactly `FaixaSelecao` numbers.
        /// </summary>
        public void Validar(EmitirQuininhaReq r)
        {
            if (r.VlApostaBruta < VlApostaMinima())
            {
                throw new Exception("Vl Aposta Mínima: " + VlApostaMinima().ToString("n2"));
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

            // Checks the live `Dezenasx`, not `r.Selecoes`; both hold the same games when called
            // from `EnviarRequisicao`.
            foreach (var dz in Dezenasx)
            {
                if (dz.Count != r.FaixaSelecao)
                {
                    throw new Exception($"Qtd Dezenas Inválida !!! Fx:{r.FaixaSelecao}+ Dez:{dz.Count}");
                }
            }
        }

        /// <summary>
        /// Builds the confirmation text: per-game amounts, range size, total due and each game's
        /// numbers sorted and zero-padded. With 3 games and 2 draws it shows "Qtd.Apostas: 6".
        /// </summary>
        public string GetResumo()
        {
            var txt = "Valor " + ((Dezenasx.Count > 1) ? "p/" : " da") + " Aposta: " + VlApostaBruta.ToString("n2");

            txt += System.Environment.NewLine + "Qtd Dezenas: " + Faixa.QtDezenas.ToString("00");

            txt += System.Environment.NewLine + "Prêmio Máximo " + ((Dezenasx.Count > 1) ? "p/" : " da") + " Aposta: " + VlPremioMaximo.ToString("#,##0.00");
            if (Extracoes.Count > 1)
            {
                txt += System.Environment.NewLine + "Qtd.Extrações: " + Extracoes.Count;
            }
            if (Dezenasx.Count > 1 || Extracoes.Count > 1)
            {
                txt += System.Environment.NewLine + "Qtd.Apostas: " + (Dezenasx.Count * Extracoes.Count);
            }

            txt += System.Environment.NewLine + "VALOR A PAGAR: " + VlAPagar.ToString("#,##0.00") + System.Environment.NewLine;
            foreach (var dz in Dezenasx)
            {
                string aposta = "";
                // Numbers are joined with single spaces; a game 7, 3, 12 prints as "03 07 12".
                foreach (var d in dz.OrderBy(x => x))
                {
                    if (aposta == "")
                    {
                        aposta += d.ToString("00");
                    }
                    else
                    {
                        aposta += " " + d.ToString("00");
                    }
                }
                txt += System.Environment.NewLine + "Aposta: " + aposta + System.Environment.NewLine;
            }
            return txt;
        }

        /// <summary>
        /// Asks the user to confirm with the summary; `VlApostaAConfirmar` is passed alongside the
        /// gross amount. A confirmed send starts with repeated bets not yet authorized.
        /// </summary>
        public void SolicitarConfirmacaox(GActivity act)
        {
            Aposta.SolicitarConfirmacaox(TipoAposta.ENTipo.S5, act, GetResumo(),
                VlApostaBruta, Contexto.Ctx.PadraoAgenteLogado.TabelaQuininha.VlApostaAConfirmar, async (c) =>
                {
                    await EnviarRequisicao(act, c, false);
                }, "Enviando a Aposta");            
        }
        /// <summary>
        /// Messages collected across failed send attempts. They are flushed to the server only once
        /// a send succeeds or the user gives up.
        /// </summary>
        List<string> logsenvio = new List<string>();

        /// <summary>
        /// Prepares and validates the request, then blocks an unauthorized resend of the last
        /// successful bet, then hands off to `EnviarRequisicaoCore`. Any failure here shows an
        /// error, releases `Aposta.Ocupado` and refreshes the buttons.
        /// </summary>
        public async Task EnviarRequisicao(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada)
        {
            try
            {
                // The service cost becomes `VlRepasse`, and amounts are recalculated so the net
                // and prize reflect it. Checking a non-zero `VlRepasse` also resets it to zero
                // when the cost has dropped.
                if (cfgconf.GetCustoServicos() > 0 || VlRepasse != 0)
                {
                    VlRepasse = cfgconf.GetCustoServicos();
                    Calcular();
                }
                
                var Req = new EmitirQuininhaReq();
                Req.Origem = Origem;

                // The printer is tested before sending, so a printing failure surfaces before the
                // bet is registered.
                if (cfgconf.DestinoSlip == ENDestinoSlip.Impressao)
                {
                    GToast.Show("Testando Impressora...", true, ToastLength.Short);
                    await GPrinter.Criar("").TesteConexaoz();
                    Req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
                }
                else
                {
                    Req.ModeloImpressora = ENModelo.Nenhuma;
                }

                GToast.Show("Testando Internet...", true, ToastLength.Short);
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
                Req.TipoApostaId = TipoAposta.ENTipo.S5;
                Req.DestinoSlip = cfgconf.DestinoSlip;
                if (Super5Act != null)
                {
                    Req.Referencia = Super5Act.tvcliente.Text;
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
                Req.FaixaSelecao = Faixa.QtDezenas;
                Req.Selecoes = new List<List<int>>();
                // Each game is sent sorted ascending, so the order in which numbers were picked
                // does not affect the request.
                foreach (var d in Dezenasx)
                {
                    Req.Selecoes.Add(d.OrderBy(x => x).ToList());
                }

                Req.Extracoes = new List<long>();
                Req.Extracoes.AddRange(Extracoes.Select(x => x.EI));

                Req.Telefone = cfgconf.NumeroTelefone;
                Req.Processamento = cfgconf.GetProcessamento();
                Req.VersaoJogo = "1";

                // A reference containing "..." is checked against the server unless it is the one
                // loaded by `Recuperar`.
                if (Req.Referencia.Contains("...") && referenciarecuperada != Req.Referencia)
                {
                    if (await Aposta.ReferenciaExiste(Req.Referencia, TipoAposta.ENTipo.S5))
                    {
                        throw new Exception("Cliente...Perfil Já Existe!!!");
                    }
                }                
                Validar(Req);
                // The hash is compared with that of the last successful Super5 send. A match
                // without authorization hands control to a confirmation dialog, whose accept path
                // re-enters this method with authorization set.
                var hashaposta = Req.GetMD5DuplicidadeHash();
                if (Contexto.Ctx.ConfigApp.Load("hashultimas5") == hashaposta)
                {
                    if (apostaigualautorizada)
                    {
                        // Marks the processing field so the server receives the authorized repeat.
                        Req.Processamento += "#igualaut#";
                    }
                    else
                    {
                        // Releases the busy flag and progress dialog before returning, so the UI
                        // is usable while the user decides.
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
                {
                    GToast.Show("Aposta Em MODO TREINAMENTO", false, ToastLength.Short);
                }

                // The last-document type is cleared before sending and set to "s5" only after
                // success.
                Contexto.Ctx.SaveTpUltDoc("");
                Req.Nsu2 = Contexto.Ctx.GetNsuNow();
                // Cleared only here, so the log accumulates over retries of this one request.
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

        /// <summary>
        /// Sends the collected messages newest first, tagged with the request's NSU. Without a
        /// response, the overload taking 0 is used.
        /// </summary>
        private void EnviarLogsEnvio(EmitirQuininhaReq Req, EmitirQuininhaResp resp)
        {
            for (int i = (logsenvio.Count - 1); i >= 0; i--)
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
        /// Posts the request. Success stores the state for duplicate detection, shows the locators
        /// and resets the screen before delivering the slip. On failure, `enviada` separates errors
        /// after the server accepted the bet from errors during the post itself.
        /// </summary>
        private async Task EnviarRequisicaoCore(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada, string hashaposta, EmitirQuininhaReq Req, bool retry)
        {
            bool enviada = false;
            try
            {
                if (retry)
                {
                    act.ShowProgressDialog("Enviando a Aposta", true);
                }
                // A non-empty log means an earlier attempt failed, so this attempt is recorded as
                // a retry.
                if (logsenvio.Count > 0)
                {
                    logsenvio.Add("Nova tentativa de envio da aposta para o servidor");
                }
                var Resp = await Contexto.Ctx.RestClient.Post<EmitirQuininhaReq, EmitirQuininhaResp>("api/v1/root/aposta/emitir/Quininha", Req);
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
                        var igualanterior = Utils.DeserializeFromString<EmitirQuininhaResp>(Contexto.Ctx.ConfigApp.Load("ultimas5resp"));
                        Aposta.EnviarLog(igualanterior, "Aposta igual a posterior confirmada p/agente [igualpost:sim]", "");
                    }
                    catch (Exception exg)
                    {
                        GToast.Show(exg, "Logando Igual Autorizada");
                    }
                }
                Contexto.Ctx.ConfigApp.Save("ultimas5resp", Utils.SerializeToString(Resp, Newtonsoft.Json.Formatting.None));
                
                Contexto.Ctx.SaveTpUltDoc("s5");
                // The hash is stored only after a successful post, so failed attempts never
                // trigger the repeated-bet prompt.
                Contexto.Ctx.ConfigApp.Save("hashultimas5", hashaposta);
                var locs = "Localizadores:" + System.Environment.NewLine;
                foreach (var ar in Resp.Detalhes)
                {
                    locs += Utils.GetMascaraLocalizador(ar.Localizador) + System.Environment.NewLine;
                }
                GToast.Show("Aposta: " + locs + System.Environment.NewLine + "Sld Disp:" + Resp.SaldoLimite.ToString("n2"), true, ToastLength.Short);
                ResetAposta(Req);
                await DirecionarSlip(act, Resp, false, "");
                act.HideProgressDialog();
                // Only the first detail's processing result is handled.
                Aposta.TratarRetornoProcessamento(Resp.Detalhes[0]);
            }
            catch (Exception ex)
            {
                // The bet is already registered, so no retry is offered; a retry would post it
                // again.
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
                GDialog.ShowOptions(act, "Houve um erro enviando a aposta para os nosso servidores." + Environment.NewLine + Environment.NewLine + ex.Message, "Atenção!!!",
                     "Repetir", async () =>
                     {
                         // A retry reuses the same request, including its NSU and hash.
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
        /// `Req` is not used; the activity's `EmitirAposta` performs the reset.
        /// </summary>
        private void ResetAposta(EmitirQuininhaReq Req)
        {
            if (Super5Act != null)
            {
                Super5Act.EmitirAposta();
            }
        }

        /// <summary>
        /// Delivers the slip according to the first detail's destination, and that destination
        /// applies to every detail. It is static so it can also run with `reimprimindo` set.
        /// </summary>
        public static async Task DirecionarSlip(GActivity act, EmitirQuininhaResp rs, bool reimprimindo, string motivo)
        {
            if (rs.Detalhes[0].DestinoSlip == ENDestinoSlip.Impressao)
            {
                await Imprimirw(act, rs, reimprimindo, "");
            }
            else if (rs.Detalhes[0].DestinoSlip == ENDestinoSlip.CompartilhamentoImagem)
            {
                await CompartilharImagem(act, rs, reimprimindo, "");
            }
            else if (rs.Detalhes[0].DestinoSlip == ENDestinoSlip.CompartilhamentoLink)
            {
                // One link message lists every draw's date and query URL under a "Super5" header.
                await Aposta.CompartilharLinkx(act, rs.Detalhes.Select(e => e.ApostaId).ToList(), "Super5\n" + string.Join("", rs.Detalhes.Select(e => "Extração em " + e.ExtracaoData.ToString("dd/MM HH:mm") + "\n " + e.UrlConsulta + "\n\n").ToList()), reimprimindo, "");
            }
        }

        /// <summary>
        /// Shares one server-rendered image per bet, keyed by bet ID. A repeated ID would throw
        /// from `Dictionary.Add`, which leads to the retry dialog.
        /// </summary>
        private static async Task CompartilharImagem(GActivity act, EmitirQuininhaResp rs, bool reimprimindo, string motivo)
        {
            var logkey = (reimprimindo ? "Recompartilhamento" : "Compartilhamento") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {
                GToast.Show("Baixando imagens...", true, ToastLength.Short);
                Aposta.EnviarLog(rs, logkey + " [selecionou compartilhar imagem]");
                
                Dictionary<string, string> cimgs = new Dictionary<string, string>();
                foreach (var r in rs.Detalhes)
                {
                    cimgs.Add(r.ApostaId.ToString(), $"api/v1/resources/apostas/{r.ApostaId}/png");
                }

                await Utils.ShareImagesx(act, cimgs, "Apostas", "");                
                Aposta.EnviarLog(rs, logkey + " [fin:ok]");
                act.HideProgressDialog();
            }
            catch (Exception ex)
            {
                Aposta.EnviarLog(rs, logkey + " [err:erro compartilhando]");
                act.HideProgressDialog();
                Utils.Nada(ex);
                // Retrying always sets `reimprimindo`, so later log entries read
                // "Recompartilhamento".
                GDialog.ShowOptions(act, "Erro Compartilhando Aposta", "PLAY bet", "Repetir", async () =>
                {
                    act.ShowProgressDialog("Compartilhando a Aposta", true);
                    await CompartilharImagem(act, rs, true, motivo);
                },
                    "Desistir", () =>
                    {
                        Aposta.EnviarLog(rs, logkey + " [fin:desistiu]");
                    });
            }
        }

        /// <summary>
        /// Prints each detail's slip script in turn. Choosing retry reprints every detail, marked
        /// as a reprint.
        /// </summary>
        private static async Task Imprimirw(GActivity act, EmitirQuininhaResp rs, bool reimprimindo, string motivo)
        {
            var logkey = (reimprimindo ? "Reimpressão" : "Impressão") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {
                GToast.Show("Imprimindo...", true, ToastLength.Short);
                Aposta.EnviarLog(rs, logkey + " [selecionou imprimir]");
                foreach (var r in rs.Detalhes)
                {
                    // Flags come from comparing draw IDs with the first and last details. For
                    // draws A, B and C the pairs are (-1,0), (1,0) and (1,-1); a single detail
                    // gets (-1,-1).
                    int ehprimeiro = r.ExtracaoId == rs.Detalhes.First().ExtracaoId ? -1 : 1;
                    int ehultimo = r.ExtracaoId == rs.Detalhes.Last().ExtracaoId ? -1 : 0;
                    await GPrinter.Criar("").Imprimir(r.Slip.Script, false, reimprimindo, ehprimeiro, ehultimo);
                }
                Aposta.EnviarLog(rs, logkey + " [fin:ok]");
                act.HideProgressDialog();
            }
            catch (Exception ex)
            {
                Aposta.EnviarLog(rs, logkey + " [err:erro imp]");
                act.HideProgressDialog();
                Utils.Nada(ex);
                GDialog.ShowOptions(act, "Erro Imprimindo Aposta", "PLAY bet", "Repetir", async () =>
                {
                    act.ShowProgressDialog("Imprimindo a Aposta", true);
                    await Imprimirw(act, rs, true, motivo);
                },
                    "Desistir", () =>
                    {
                        Aposta.EnviarLog(rs, logkey + " [fin:desistiu]");
                    });
            }
        }
    }
}
