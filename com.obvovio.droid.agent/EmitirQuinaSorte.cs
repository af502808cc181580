/*
 * Holds the state of one Quina bet being built on screen and sends it to the server. The activity
 * feeds it band, number, draw and cash choices, and each change runs Calcular, which derives
 * commission, net value, quoted prize and amount due from the logged agent's settings and then
 * refreshes the screen. Dezenasx holds one list per game, and only its last list is edited, so it
 * must not be empty. Sending runs from confirmation to EnviarRequisicao (validation and duplicate
 * check), then EnviarRequisicaoCore (post with retry), then DirecionarSlip, which prints, shares
 * images or shares links.
 */
using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using Newtonsoft.Json;
using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.Aposta;
using static BelroVan.Pcl.Dto.Impressora;
using static BelroVan.Pcl.Dto.TipoAposta;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;
using System.Threading.Tasks;
using Android.Net;
using Android.Util;

namespace com.obvovio.droid.agent
{
    public class EmitirQuinaSorte
    {
        /// <summary>
        /// Owning activity. Every UI update checks it for null, so the calculations also run
        /// without a screen.
        /// </summary>
        private EmitirQuinaSorteAct QuinaSorteAct;
        public ENOrigem Origem;
        /// <summary>
        /// Cash value per game. Calcular copies it into VlApostaBruta, and VlAPagar multiplies it
        /// by games and draws.
        /// </summary>
        public decimal VlRecebido;
        public FaixaQuinaSorte Faixa;
        /// <summary>
        /// Numbers the user wants in every random game. GerarAleatorio takes them first before
        /// filling the rest at random.
        /// </summary>
        public List<int> Preferidas = new List<int>();
        /// <summary>
        /// One list of numbers per game. ContemDezena, SelecionarDezena, ClearDezenas and
        /// GerarAleatorio all work on the last list only.
        /// </summary>
        public List<List<int>> Dezenasx = new List<List<int>>();
        /// <summary>
        /// Chosen draws, matched by EI. SelecionarExtracao never lets this list drop from one entry
        /// to zero.
        /// </summary>
        public List<ExtracaoWorkForceAux> Extracoes = new List<ExtracaoWorkForceAux>();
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
        /// Reference loaded by Recuperar. EnviarRequisicao skips the server existence check when
        /// the reference is still this one.
        /// </summary>
        private string referenciarecuperada = "";

        public EmitirQuinaSorte(EmitirQuinaSorteAct act)
        {
            QuinaSorteAct = act;
            QuinaSorteAct.tvcliente.Text = "";
            // Adds the first, empty game before SelecionarFaixa runs, because ClearDezenas calls
            // Dezenasx.Last(), which throws on an empty list.
            Dezenasx.Add(new List<int>());
            Preferidas.Clear();
            // Starts with the first band of the agent's table and the first available draw.
            SelecionarFaixa(Contexto.Ctx.PadraoAgenteLogado.TabelaQuinaSorte.Faixas[0]);
            SelecionarExtracao(Contexto.Ctx.ExtracoesQuinaSorte[0]);
            Calcular();
        }

        public void Recuperar(RecuperarApostaReq r, RecuperarApostaRespDetalhe d)
        {
            // A blank recovered reference leaves the customer field empty and referenciarecuperada
            // unchanged.
            if (r.Referencia != "")
            {
                QuinaSorteAct.tvcliente.Text = r.Referencia;
                referenciarecuperada = r.Referencia;
            }
            // Looks up the band whose QtDezenas equals the stored band size. If none matches, the
            // current band is kept.
            FaixaQuinaSorte fx = Contexto.Ctx.PadraoAgenteLogado.TabelaQuinaSorte.Faixas.FirstOrDefault(x => x.QtDezenas == d.QuinaSorte.FaixaSelecao);
            if (fx != null)
            {
                SelecionarFaixa(fx);
            }
            ClearDezenas();
            // Rebuilds the games from the stored selections. SelecionarDezena toggles each number
            // into the newest list and stops adding once the band size is reached.
            Dezenasx.Clear();
            foreach (List<int> l in d.QuinaSorte.Selecoes)
            {
                Dezenasx.Add(new List<int>());
                foreach (int n in l)
                {
                    SelecionarDezena(n);
                }
            }
            QuinaSorteAct.SurpresinhasAdp.NotifyDataSetChanged();
            // Restores the per-game cash value from the stored gross value, which runs Calcular
            // again.
            SetValorEspecie(d.QuinaSorte.VlApostaBruta);
            Calcular();
        }

        public void SetValorEspecie(decimal vl)
        {
            VlRecebido = vl;
            Calcular();
        }

        public void SelecionarFaixa(FaixaQuinaSorte fx)
        {
            Faixa = fx;
            Calcular();
            // Captures the game count before clearing, so a visible surprise panel can regenerate
            // that many random games at the new band size.
            int c = Dezenasx.Count;
            ClearDezenas();
            if (QuinaSorteAct != null)
            {
                QuinaSorteAct.FaixasAdp.NotifyDataSetChanged();
                if (this.QuinaSorteAct.llsurpresinhas.Visibility == ViewStates.Visible)
                {
                    SetSurpresinhas(c);
                }
            }
            // Runs a second time so the totals reflect the games regenerated by SetSurpresinhas.
            Calcular();
        }

        /// <summary>
        /// True only when the last game is full and d was the last number added to it (list order,
        /// not numeric order). For example, with a band of 5 and the game [3,9,1,44,20], only 20
        /// returns true.
        /// </summary>
        public bool UltimaDezena(int d)
        {
            try
            {
                // Any exception, such as a null Faixa or an empty Dezenasx, is swallowed and
                // returns false.
                return Dezenasx.Last().Count == Faixa.QtDezenas && Dezenasx.Last()[Faixa.QtDezenas - 1] == d;
            }
            catch (System.Exception ex)
            {
            }
            return false;
        }

        /// <summary>
        /// Toggles a preferred number. A number already in the current game is not added as
        /// preferred.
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
            if (QuinaSorteAct != null)
            {
                QuinaSorteAct.DezenasAdp.NotifyDataSetChanged();
            }
        }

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
            if (QuinaSorteAct != null)
            {
                QuinaSorteAct.DezenasAdp.NotifyDataSetChanged();
            }
            Calcular();
        }

        public void ClearDezenas()
        {
            Dezenasx.Last().Clear();
            if (QuinaSorteAct != null)
            {
                QuinaSorteAct.DezenasAdp.NotifyDataSetChanged();
            }
        }

        /// <summary>
        /// Refills the current game with the preferred numbers first, truncated to the band size,
        /// then random distinct numbers from 1 to 80 (Random.Next has an exclusive upper bound).
        /// </summary>
        private void GerarAleatorio()
        {
            ClearDezenas();
            Dezenasx.Last().AddRange(Preferidas.Take(Faixa.QtDezenas));
            // The loop ends only once the game holds Faixa.QtDezenas distinct numbers. Each
            // SelecionarDezena also runs Calcular.
            while (Dezenasx.Last().Count < Faixa.QtDezenas)
            {
                int d = Contexto.Ctx.Rnd.Next(1, 81);
                if (!ContemDezena(d))
                {
                    SelecionarDezena(d);
                }
            }
            if (QuinaSorteAct != null)
            {
                QuinaSorteAct.DezenasAdp.NotifyDataSetChanged();
            }
            Calcular();
        }

        /// <summary>
        /// Rebuilds the current activity's bet with qtd random games: it appends an empty list and
        /// fills it, so each game becomes Last() in turn.
        /// </summary>
        public void SetSurpresinhas(int qtd)
        {
            EmitirQuinaSorteAct.Currentx.Aposta.Dezenasx.Clear();
            for (int n = 1; n <= qtd; n++)
            {
                EmitirQuinaSorteAct.Currentx.Aposta.Dezenasx.Add(new List<int>());
                EmitirQuinaSorteAct.Currentx.Aposta.GerarAleatorio();
            }
            EmitirQuinaSorteAct.Currentx.SurpresinhasAdp.NotifyDataSetChanged();
            EmitirQuinaSorteAct.Currentx.ApostasAdp.NotifyDataSetChanged();
        }

        public bool ContemDezena(int d)
        {
            return Dezenasx.Last().Contains(d);
        }

        /// <summary>
        /// Toggles a draw by EI. Asking to remove the only selected draw returns without change, so
        /// at least one draw stays selected.
        /// </summary>
        public void SelecionarExtracao(ExtracaoWorkForceAux e)
        {
            if (ContemExtracao(e))
            {
                if (Extracoes.Count == 1)
                {
                    return;
                }
                // Removes the stored entry with the same EI, which can be a different object from
                // e.
                Extracoes.Remove(Extracoes.FirstOrDefault(x => x.EI == e.EI));
            }
            else
            {
                Extracoes.Add(e);
            }
            if (QuinaSorteAct != null)
            {
                QuinaSorteAct.ExtracoesAdp.NotifyDataSetChanged();
            }
            Calcular();
        }

        public bool ContemExtracao(ExtracaoWorkForceAux e)
        {
            return Extracoes.FirstOrDefault(x => x.EI == e.EI) != null;
        }

        /// <summary>
        /// Derives every value from VlRecebido and the agent's settings, then raises
        /// CalculoChanged. Any exception is shown as a toast instead of propagating.
        /// </summary>
        public void Calcular()
        {
            string step = "a";
            try
            {
                if (QuinaSorteAct != null)
                {
                    // The finish button appears only when the last game is full, an agent is
                    // logged in and the permission is granted.
                    QuinaSorteAct.ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Faixa != null && Dezenasx.Last().Count == Faixa.QtDezenas && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRQuinaSorte_WF"));
                }
                // Without an agent, only the screen is refreshed and the stored values keep their
                // previous numbers.
                if (!Contexto.Ctx.HasAgente)
                {
                    AtualizarUi();
                    return;
                }
                PadraoAgenteWorkForce pap = Contexto.Ctx.PadraoAgenteLogado;
                QtJogo = Dezenasx.Count;
                if (QuinaSorteAct != null)
                {
                    QuinaSorteAct.tvfaixa.Text = Dezenasx.Last().Count.ToString("00") + "/" + Faixa.QtDezenas.ToString("00");
                }
                VlApostaBruta = VlRecebido;
                // Commission is a fixed part plus a rounded percentage. For example, 10.00
                // received, 0.50 fixed and 10% gives 0.50 + 1.00 = 1.50, and with no repasse the
                // net value is 8.50.
                VlComissaoColocacao = pap.VlComissaoColocacao + Math.Round(VlApostaBruta * pap.TxComissaoColocacao / 100, 2);
                VlApostaLiquida = VlApostaBruta - VlComissaoColocacao - VlRepasse;
                // The quoted prize is the net value times the band's factor. A factor of 100 turns
                // 8.50 into 850.00, giving a rate of 100.00. A zero net value yields a zero rate
                // instead of dividing by zero.
                VlPremioCotado = Math.Round(VlApostaLiquida * (decimal)Faixa.FtPremio, 2);
                TxPremioCotado = VlApostaLiquida == 0 ? 0 : Math.Round(VlPremioCotado / VlApostaLiquida, 2);
                VlPremioMaximo = VlPremioCotado;
                // The amount due multiplies draws, per-game value and games. For example, 2 draws
                // × 10.00 × 3 games = 60.00.
                VlAPagar = Extracoes.Count * VlApostaBruta * Dezenasx.Count;
                AtualizarUi();
                if (this.CalculoChanged != null)
                {
                    CalculoChanged(this, new EventArgs());
                }
            }
            catch (System.Exception ex)
            {
                GToast.Show(ex.Message + " " + step, true);
            }
        }

        public event CalculoChangedEventHandler CalculoChanged;
        public delegate void CalculoChangedEventHandler(object sender, EventArgs v);

        /// <summary>
        /// Returns 0 without a logged agent, so validation then accepts any minimum.
        /// </summary>
        public decimal VlApostaMinima()
        {
            if (!Contexto.Ctx.HasAgente)
            {
                return 0;
            }
            return Contexto.Ctx.PadraoAgenteLogado.TabelaQuinaSorte.VlApostaMinima;
        }

        /// <summary>
        /// Returns 0 without an agent or band, so Validar rejects any positive bet.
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
        /// Shows values as "R$ #,##0.00". The number grid is shown for a single game and the games
        /// list for several. Both buttons hide while Aposta.Ocupado is set.
        /// </summary>
        private void AtualizarUi()
        {
            if (QuinaSorteAct != null)
            {
                QuinaSorteAct.tvvaloraposta.Text = "R$ " + VlApostaBruta.ToString("#,##0.00");
                QuinaSorteAct.tvpremio.Text = "R$ " + VlPremioMaximo.ToString("#,##0.00");
                QuinaSorteAct.tvvalorapagar.Text = "R$ " + VlAPagar.ToString("#,##0.00");
                QuinaSorteAct.ivexcluir.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(QtJogo > 0 && !Aposta.Ocupado);
                QuinaSorteAct.ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(!Aposta.Ocupado && Faixa != null && Dezenasx.Last().Count == Faixa.QtDezenas && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EmitirQuinaSorte_WF"));
                QuinaSorteAct.gvdezenas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Dezenasx.Count == 1);
                QuinaSorteAct.gvapostas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Dezenasx.Count > 1);               
            }
        }

        /// <summary>
        /// Throws on the first broken rule: value outside the min/max range, prize value or rate
        /// above the ceiling, or any game whose count differs from the request's band size.
        /// </summary>
        public void Validar(EmitirQuinaSorteReq r)
        {
            if (r.VlApostaBruta < VlApostaMinima())
            {
                throw new System.Exception("Vl Aposta Mínima: " + VlApostaMinima().ToString("n2"));
            }
            if (r.VlApostaBruta > VlApostaMaxima())
            {
                throw new System.Exception("Vl Aposta Máxima: " + VlApostaMaxima().ToString("n2"));
            }
            if (r.VlPremioCotado > 999999999999999m)
            {
                throw new System.Exception("Vl Prm Máx Excedido-Reduza A Qtd de Odds");
            }
            if (r.TxPremioCotado > 999999999999999m)
            {
                throw new System.Exception("Tx Prm Máx Excedida-Reduza A Qtd de Odds");
            }
            foreach (List<int> s in Dezenasx)
            {
                if (s.Count != r.FaixaSelecao)
                {
                    throw new System.Exception("Qtd Dezenas Inválida !!! Fx:" + r.FaixaSelecao + "+ Dez:" + s.Count);
                }
            }
        }

        /// <summary>
        /// Builds the confirmation text. With several games, values read "p/" (per bet). The bet
        /// count is games × draws, and each game is listed in ascending order with two digits, for
        /// example [7,3,45] as "03 07 45".
        /// </summary>
        public string GetResumo()
        {
            string s = "Valor " + (Dezenasx.Count > 1 ? "p/" : " da") + " Aposta: " + VlApostaBruta.ToString("n2");
            s += Environment.NewLine + "Qtd Dezenas: " + Faixa.QtDezenas.ToString("00");
            s += Environment.NewLine + "Prêmio Máximo " + (Dezenasx.Count > 1 ? "p/" : " da") + " Aposta: " + VlPremioMaximo.ToString("#,##0.00");
            if (Extracoes.Count > 1)
            {
                s += Environment.NewLine + "Qtd.Extrações: " + Extracoes.Count;
            }
            if (Dezenasx.Count > 1 || Extracoes.Count > 1)
            {
                s += Environment.NewLine + "Qtd.Apostas: " + (Dezenasx.Count * Extracoes.Count);
            }
            s += Environment.NewLine + "VALOR A PAGAR: " + VlAPagar.ToString("#,##0.00") + Environment.NewLine;
            foreach (List<int> l in Dezenasx)
            {
                string di = "";
                foreach (int d in l.OrderBy(x => x))
                {
                    if (di == "")
                    {
                        di += d.ToString("00");
                    }
                    else
                    {
                        di += " " + d.ToString("00");
                    }
                }
                s += Environment.NewLine + "Aposta: " + di + Environment.NewLine;
            }
            return s;
        }

        /// <summary>
        /// Passes the summary, gross value and the table's confirmation threshold to the shared
        /// confirmation flow. On confirmation it sends with the duplicate flag off.
        /// </summary>
        public void SolicitarConfirmacaox(GActivity act)
        {
           
            Aposta.SolicitarConfirmacaox(ENTipo.QS, act, GetResumo(), VlApostaBruta, Contexto.Ctx.PadraoAgenteLogado.TabelaQuinaSorte.VlApostaAConfirmar, async (ConfigConfirmacaoAposta c) =>
            {
                await EnviarRequisicao(act, c, false);
                return;
            }, "Enviando a Aposta");

        }

        public async Task EnviarRequisicao(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada)
        {
            try
            {
                // When the confirmation carries a service cost, or a previous one was applied,
                // VlRepasse is reset to the current cost and Calcular lowers the net value and
                // prize before they are copied into the request.
                if (cfgconf.GetCustoServicos() > 0 || VlRepasse != 0)
                {
                    VlRepasse = cfgconf.GetCustoServicos();
                    Calcular();
                }
                EmitirQuinaSorteReq Req = new EmitirQuinaSorteReq();
                Req.Origem = Origem;
                // Printing first tests the printer connection. A failure jumps to the catch, so
                // nothing is sent.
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
                Req.TipoApostaId = ENTipo.QS;
                Req.DestinoSlip = cfgconf.DestinoSlip;
                if (QuinaSorteAct != null)
                {
                    Req.Referencia = QuinaSorteAct.tvcliente.Text;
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
                Req.VersaoJogo = "1";
                Req.Selecoes = new List<List<int>>();
                foreach (List<int> d in Dezenasx)
                {
                    Req.Selecoes.Add(d.OrderBy(x => x).ToList());
                }
                Req.Extracoes = new List<long>();
                Req.Extracoes.AddRange(Extracoes.Select(x => x.EI));
                Req.Telefone = cfgconf.NumeroTelefone;
                Req.Processamento = cfgconf.GetProcessamento();
                // A reference containing "..." that differs from the recovered one is checked on
                // the server, and sending stops if it already exists.
                if (Req.Referencia.Contains("...") && referenciarecuperada != Req.Referencia)
                {
                    if (await Aposta.ReferenciaExiste(Req.Referencia, ENTipo.QS))
                    {
                        throw new System.Exception("Cliente...Perfil Já Existe!!!");
                    }
                }                
                Validar(Req);
                // The duplicate hash is taken before any marker is added to Processamento. It is
                // compared with the hash of the last successful Quina bet.
                string hashaposta = Req.GetMD5DuplicidadeHash();
                // The same hash without authorization hides progress and asks the user. Confirming
                // re-runs this method with the flag on, which rebuilds the request and tags
                // Processamento with "#igualaut#".
                if (Contexto.Ctx.ConfigApp.Load("hashultimaQS", "", true) == hashaposta)
                {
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
                            return;
                        }, async (int c) =>
                        {
                            return;
                        });
                        return;
                    }
                }
                // Clears the last-document type before sending. Only a successful post sets it
                // back to "QS".
                Contexto.Ctx.SaveTpUltDoc("");
                Req.Nsu2 = Contexto.Ctx.GetNsuNow();
                // Starts a fresh log for this send. Entries are added only after a failed attempt.
                logsenvio.Clear();
                await EnviarRequisicaoCore(act, cfgconf, apostaigualautorizada, hashaposta, Req, false);             
            }
            catch (System.Exception ex)
            {
                act.HideProgressDialog();
                Aposta.Ocupado = false;
                AtualizarUi();
                GDialog.ShowErrorx(act, ex, "Falha Enviando a Aposta", "");
            }
        }

        /// <summary>
        /// Messages about failed attempts and retries for the current send. They are reported only
        /// when the list is not empty, which means at least one attempt failed.
        /// </summary>
        List<string> logsenvio = new List<string>();

        private void EnviarLogsEnvio(EmitirQuinaSorteReq Req, EmitirQuinaSorteResp resp)
        {
            // Reports the entries from newest to oldest. Without a response, it uses the overload
            // that takes 0.
            for (int x = logsenvio.Count - 1; x >= 0; x--)
            {
                if (resp == null)
                {
                    Aposta.EnviarLog(0, logsenvio[x], Req.Nsu2);
                }
                else
                {
                    Aposta.EnviarLog(resp, logsenvio[x], Req.Nsu2);
                }
            }
        }

        /// <summary>
        /// Posts the request and handles success or failure. Retries reuse the same request, Nsu2
        /// and hash, and reopen the progress dialog.
        /// </summary>
        private async Task EnviarRequisicaoCore(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada, string hashaposta, EmitirQuinaSorteReq Req, bool retry)
        {
            bool enviada = false;
            try
            {
                if (retry)
                {
                    act.ShowProgressDialog("Enviando a Aposta", true);
                }
                if (logsenvio.Count > 0)
                {
                    logsenvio.Add("Nova tentativa de envio da aposta para o servidor");
                }
                EmitirQuinaSorteResp Resp = await Contexto.Ctx.RestClient.Post<EmitirQuinaSorteReq, EmitirQuinaSorteResp>("api/v1/root/aposta/emitir/QuinaSorte", Req);
                // Set right after the server answers, so later failures are told apart from a
                // failed post.
                enviada = true;
                Aposta.Ocupado = false;
                if (logsenvio.Count > 0)
                {
                    logsenvio.Add("Resposta do servidor agora chegou no tablet ok");
                    EnviarLogsEnvio(Req, Resp);
                }
                // When a duplicate was approved, this logs the new response and the previous
                // stored one. It must run before the stored response is overwritten below.
                if (apostaigualautorizada)
                {
                    try
                    {
                        Aposta.EnviarLog(Resp, "Aposta igual a anterior confirmada p/agente [igualant:sim]", "");
                        EmitirQuinaSorteResp r2 = Utils.DeserializeFromString<EmitirQuinaSorteResp>(Contexto.Ctx.ConfigApp.Load("ultimaQSresp", null, true));
                        Aposta.EnviarLog(r2, "Aposta igual a posterior confirmada p/agente [igualpost:sim]", "");
                    }
                    catch (System.Exception ex)
                    {
                        GToast.Show(ex, "Logando Igual Autorizada", true, true);
                    }
                }
                // Saves the response, document type and hash only after success, so a failed send
                // never triggers the duplicate prompt on the next attempt.
                Contexto.Ctx.ConfigApp.Save("ultimaQSresp", Utils.SerializeToString(Resp), true);
                Contexto.Ctx.SaveTpUltDoc("QS");
                Contexto.Ctx.ConfigApp.Save("hashultimaQS", hashaposta, true);
                string loc = "Localizadores:" + Environment.NewLine;
                foreach (EmitirQuinaSorteRespDetalhe jrd in Resp.Detalhes)
                {
                    loc += jrd.Localizador.GetMascaraLocalizador() + Environment.NewLine;
                }
                GToast.Show("Aposta: " + loc + Environment.NewLine + "Sld Disp:" + Resp.SaldoLimite.ToString("n2"), true);
                // Resets the screen for a new bet before the slip is printed or shared.
                ResetAposta(Req);
                await DirecionarSlip(act, Resp, false, "");
                act.HideProgressDialog();
                Aposta.TratarRetornoProcessamento(Resp.Detalhes[0]);
                return;
            }
            catch (System.Exception ex)
            {
                // Once the server has answered, errors only show a toast and no resend is offered.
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

                // Lets the user retry the same request or give up. Giving up sends the pending log
                // with a cancel note and resets the bet.
                GDialog.ShowOptions(act, "Houve um erro enviando a aposta para os nosso servidores." + Environment.NewLine + Environment.NewLine + ex.Message, "Atenção!!!", "Repetir", async () =>
                {
                    await EnviarRequisicaoCore(act, cfgconf, apostaigualautorizada, hashaposta, Req, true);
                    return;
                }, "Desistir\nExcluir Jogo", () =>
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
        private void ResetAposta(EmitirQuinaSorteReq Req)
        {
            if (QuinaSorteAct != null)
            {
                QuinaSorteAct.EmitirAposta();
            }
        }

        /// <summary>
        /// Picks the output from the first detail's DestinoSlip. Link sharing sends every ApostaId
        /// with a text listing each draw's date ("dd/MM HH:mm") and query URL.
        /// </summary>
        public static async Task DirecionarSlip(GActivity act, EmitirQuinaSorteResp rs, bool reimprimindo, string motivo)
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

                await Aposta.CompartilharLinkx(act, rs.Detalhes.ToList().Select(e => e.ApostaId).ToList(), "Quina do Sortudo\n" + string.Join("", rs.Detalhes.ToList().Select(e => "Extração em " + e.ExtracaoData.ToString("dd/MM HH:mm") + "\n " + e.UrlConsulta + "\n\n")), reimprimindo, "");
            }
        }

        /// <summary>
        /// Shares one image per bet, keyed by ApostaId as a string. Any failure, including a
        /// repeated key, is logged and offers a retry that runs again as a reshare.
        /// </summary>
        private static async Task CompartilharImagem(GActivity act, EmitirQuinaSorteResp rs, bool reimprimindo, string motivo)
        {
            string logtxt = (reimprimindo == false ? "Compartilhamento" : "Recompartilhamento") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {
                GToast.Show("Baixando imagens...", true);
                Aposta.EnviarLog(rs, logtxt + " [selecionou compartilhar imagem]", "");
                Dictionary<string, string> imgs = new Dictionary<string, string>();
                foreach (EmitirQuinaSorteRespDetalhe d in rs.Detalhes)
                {
                    imgs.Add(d.ApostaId.ToString(), string.Format("api/v1/resources/apostas/{0}/png", d.ApostaId));
                }
                await Utils.ShareImagesx(act, imgs, "Apostas", "");
                Aposta.EnviarLog(rs, logtxt + " [fin:ok]", "");
                act.HideProgressDialog();
                return;
            }
            catch (System.Exception ex)
            {
                Aposta.EnviarLog(rs, logtxt + " [err:erro compartilhando]", "");
                act.HideProgressDialog();
                Utils.Nada(ex);
                GDialog.ShowOptions(act, "Erro Compartilhando Aposta", "PLAY bet", "Repetir", async () =>
                    {
                        act.ShowProgressDialog("Compartilhando a Aposta", true);
                        await CompartilharImagem(act, rs, true, motivo);
                        return;
                    }, "Desistir", () =>
                    {
                        Aposta.EnviarLog(rs, logtxt + " [fin:desistiu]", "");
                        return;
                    });

            }
        }

        /// <summary>
        /// Prints each detail's slip script in order. A failure logs the error and offers a retry
        /// that prints every slip again as a reprint.
        /// </summary>
        public static async Task Imprimir(GActivity act, EmitirQuinaSorteResp rs, bool reimprimindo, string motivo)
        {
            string logtxt = (reimprimindo == false ? "Impressão" : "Reimpressão") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {
                GToast.Show("Imprimindo...", true);
                foreach (EmitirQuinaSorteRespDetalhe rd in rs.Detalhes)
                {
                    // Details from the first detail's draw get corte -1 and the others 1. Details
                    // from the last detail's draw get along -1 and the others 0. With draws A, B,
                    // C, that gives A (-1,0), B (1,0), C (1,-1), and a single detail gets (-1,-1).
                    int corte = rd.ExtracaoId == rs.Detalhes.First().ExtracaoId ? -1 : 1;
                    int along = rd.ExtracaoId == rs.Detalhes.Last().ExtracaoId ? -1 : 0;
                    await GPrinter.Criar("").Imprimir(rd.Slip.Script, false, reimprimindo, corte, along);
                }
                Aposta.EnviarLog(rs, logtxt + " [fin:ok]", "");
                act.HideProgressDialog();
                return;
            }
            catch (System.Exception ex)
            {
                Aposta.EnviarLog(rs, logtxt + " [err:erro imp]", "");
                act.HideProgressDialog();
                Utils.Nada(ex);
                GDialog.ShowOptions(act, "Erro Imprimindo Aposta", "PLAY bet", "Repetir", async () =>
                {
                    act.ShowProgressDialog("Imprimindo a Aposta", true);
                    await Imprimir(act, rs, true, motivo);
                    return;
                }, "Desistir", () =>
                {
                    Aposta.EnviarLog(rs, logtxt + " [fin:desistiu]", "");
                    return;
                });

            }
        }


    }
}
