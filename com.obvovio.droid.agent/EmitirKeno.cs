/*
 * Holds a Keno bet while it is being built on an Android screen: one or more games of numbers,
 * preferred numbers and the chosen draws. Every edit reruns Calcular, which derives the amounts,
 * updates the activity's views and raises CalculoChanged. Sending runs SolicitarConfirmacaox, then
 * EnviarRequisicao, which builds and validates an EmitirKenoReq and checks its hash against the
 * last accepted one. EnviarRequisicaoCore then posts the request, stores the response and hash,
 * resets the screen and routes the slip through DirecionarSlip. Agent settings, the Keno table,
 * the random source and the persisted app config all come from the shared Contexto.Ctx.
 */
using Android.Widget;
using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.TipoAposta;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using static BelroVan.Pcl.Dto.Aposta;

namespace com.obvovio.droid.agent
{
    public class EmitirKeno
    {
        /// <summary>
        /// Activity whose views are updated; the selection and calculation methods check it for
        /// null before touching the UI.
        /// </summary>
        EmitirKenoAct KenoAct;

        /// <summary>
        /// Each inner list is one game. Every selection method acts only on the last list, so the
        /// outer list must hold at least one entry whenever Last() is called.
        /// </summary>
        public List<List<int>> Dezenasx = new List<List<int>>();
        /// <summary>
        /// Numbers that GerarAleatorio places first in each random game; SelecionarPreferida
        /// toggles them, so the list holds no duplicates.
        /// </summary>
        public List<int> Preferidas = new List<int>();
        /// <summary>
        /// Draws the bet covers, matched by EI rather than by reference; SelecionarExtracao keeps
        /// at least one here.
        /// </summary>
        public List<ExtracaoWorkForceAux> Extracoes = new List<ExtracaoWorkForceAux>();

        public BelroVan.Pcl.Dto.Aposta.ENOrigem Origem;

        public delegate void CalculoChangedEventHandler(object sender, EventArgs v);
        public event CalculoChangedEventHandler CalculoChanged;

        /// <summary>
        /// Stake per game per draw as entered; Calcular copies it into VlApostaBruta and derives
        /// the other amounts below from it.
        /// </summary>
        public decimal VlRecebido;
        public int QtJogo;
        public decimal VlApostaBruta;
        public decimal VlComissaoColocacao;
        /// <summary>
        /// Set only in EnviarRequisicao from the confirmation's service cost, and subtracted from
        /// the net amount in Calcular.
        /// </summary>
        public decimal VlRepasse;
        public decimal VlApostaLiquida;
        public decimal TxPremioCotado;
        public decimal VlPremioCotado;
        public decimal VlPremioMaximo;
        public decimal VlAPagar;
      
        /// <summary>
        /// Cache for FtPremioMaximo; zero means not yet loaded.
        /// </summary>
        int ftpremiomaximo;
      
        /// <summary>
        /// Reference of a recovered bet, so resending it under the same reference skips the
        /// existence check in EnviarRequisicao.
        /// </summary>
        string referenciarecuperada = "";

        /// <summary>
        /// Messages gathered across failed send attempts of one request; cleared when a new send
        /// starts and flushed by EnviarLogsEnvio.
        /// </summary>
        List<string> logsenvio = new List<string>();
      
        /// <summary>
        /// The order matters here. The first empty game must exist before SetValorEspecie, because
        /// Calcular reads Dezenasx.Last(). The draw is added while Extracoes is still empty, so it
        /// cannot be toggled off.
        /// </summary>
        public EmitirKeno(EmitirKenoAct act)
        {
            KenoAct = act;
            KenoAct.tvcliente.Text = "";
            Dezenasx.Add(new List<int>());
            Preferidas.Clear();
            SetValorEspecie(VlApostaMinima());
            SelecionarExtracao(Contexto.Ctx.ExtracoesKeno[0]);
            Calcular();
        }

        /// <summary>
        /// Rebuilds the screen from a recovered bet. The reference is kept only when non-empty.
        /// Each recovered selection becomes a new last game, and SelecionarDezena fills it, so that
        /// game is capped at QtDezenas and a repeated number toggles itself off. The stake is taken
        /// from the recovered gross amount.
        /// </summary>
        public void Recuperar(RecuperarApostaReq r, RecuperarApostaRespDetalhe d)
        {
            if (r.Referencia != "")
            {
                KenoAct.tvcliente.Text = r.Referencia;
                referenciarecuperada = r.Referencia;
            }

            // Empties the game being edited and refreshes the grid before all games are dropped.
            ClearDezenas();
            Dezenasx.Clear();

            foreach (var item in d.Keno.Selecoes)
            {
                Dezenasx.Add(new List<int>());
                foreach (var item2 in item)
                {
                    this.SelecionarDezena(item2);
                };
            }
            KenoAct.SurpresinhasAdp.NotifyDataSetChanged();

            SetValorEspecie(d.Keno.VlApostaBruta);
            Calcular();
        }

        /// <summary>
        /// Sets the stake and recalculates at once, so the displayed amounts always follow it.
        /// </summary>
        public void SetValorEspecie(decimal vl)
        {
            VlRecebido = vl;
            Calcular();
        }

        /// <summary>
        /// Read from the agent's Keno table on each access, not cached.
        /// </summary>
        public int QtDezenas
        {
            get
            {
                return Contexto.Ctx.PadraoAgenteLogado.TabelaKeno.QtDezenas;
            }
        }

        /// <summary>
        /// True only when the game being edited is full and d sits at its final index; the list
        /// keeps insertion order. Any exception, such as missing agent data, yields false.
        /// </summary>
        public bool UltimaDezena(int d)
        {
            try
            {
                return Dezenasx.Last().Count == QtDezenas && Dezenasx.Last()[QtDezenas - 1] == d;
            }
            catch (Exception)
            {

            }

            return false;
        }

        /// <summary>
        /// Toggles a preferred number. A number already in the game being edited cannot be added as
        /// preferred. No recalculation follows, because amounts do not depend on preferences.
        /// </summary>
        public void SelecionarPreferida(int d)
        {
            if (Preferidas.Contains(d))
                Preferidas.Remove(d);
            else if (!ContemDezena(d))
                this.Preferidas.Add(d);

            if (KenoAct != null)
                KenoAct.DezenasAdp.NotifyDataSetChanged();
        }

        /// <summary>
        /// Toggles d in the game being edited. An add is ignored once the game holds QtDezenas
        /// numbers. Recalculating refreshes the counter and the finalize button.
        /// </summary>
        public void SelecionarDezena(int d)
        {
            if (ContemDezena(d))
                Dezenasx.Last().Remove(d);
            else if (Dezenasx.Last().Count < QtDezenas)
                Dezenasx.Last().Add(d);

            if (KenoAct != null)
                KenoAct.DezenasAdp.NotifyDataSetChanged();

            this.Calcular();
        }

        /// <summary>
        /// Clears only the last game; earlier games stay intact.
        /// </summary>
        public void ClearDezenas()
        {
            this.Dezenasx.Last().Clear();
            if (KenoAct != null)
                KenoAct.DezenasAdp.NotifyDataSetChanged();
        }

        /// <summary>
        /// Works on the bet of the static EmitirKenoAct.Currentx rather than on this instance. It
        /// replaces all games with qtd random ones. Each empty list is appended first, because
        /// GerarAleatorio fills the last list. A qtd of 0 leaves Dezenasx empty, and later Last()
        /// calls would then fail.
        /// </summary>
        public void SetSurpresinhas(int qtd)
        {
            EmitirKenoAct.Currentx.Aposta.Dezenasx.Clear();
            for (int i = 1; i <= qtd; i++)
            {
                EmitirKenoAct.Currentx.Aposta.Dezenasx.Add(new List<int>());
                EmitirKenoAct.Currentx.Aposta.GerarAleatorio();
            }
            EmitirKenoAct.Currentx.SurpresinhasAdp.NotifyDataSetChanged();
            EmitirKenoAct.Currentx.ApostasAdp.NotifyDataSetChanged();
        }

        /// <summary>
        /// Fills the game with preferred numbers first, then tops it up with random numbers.
        /// Example: QtDezenas 10 with 3 preferred gives 7 random picks. The loop ends only if
        /// QtDezenas is at most 80.
        /// </summary>
        public void GerarAleatorio()
        {
            ClearDezenas();
            this.Dezenasx.Last().AddRange(Preferidas.Take(QtDezenas));
            while (this.Dezenasx.Last().Count < QtDezenas)
            {
                // Random.Next's upper bound is exclusive, so n lies in 1–80; numbers already
                // present are retried.
                int n = Contexto.Ctx.Rnd.Next(1, 81);
                if (!this.ContemDezena(n))
                    this.SelecionarDezena(n);
            }

            if (KenoAct != null)
                KenoAct.DezenasAdp.NotifyDataSetChanged();
            this.Calcular();
        }

        public bool ContemDezena(int d)
        {
            return Dezenasx.Last().Contains(d);
        }

        /// <summary>
        /// Toggles a draw by EI. Removing the only remaining draw is refused, so at least one draw
        /// always stays. Removal looks the draw up by EI, because the passed instance may differ
        /// from the stored one.
        /// </summary>
        public void SelecionarExtracao(ExtracaoWorkForceAux e)
        {
            if (ContemExtracao(e))
            {
                if (this.Extracoes.Count == 1)
                    return;

                this.Extracoes.Remove(Extracoes.FirstOrDefault(x => x.EI == e.EI));
            }
            else
                this.Extracoes.Add(e);

            if (KenoAct != null)
                KenoAct.ExtracoesAdp.NotifyDataSetChanged();
            this.Calcular();
        }

        public bool ContemExtracao(ExtracaoWorkForceAux e)
        {
            return this.Extracoes.FirstOrDefault(x => x.EI == e.EI) != null;
        }

        /// <summary>
        /// Derives every amount from VlRecebido and the agent settings. The step marker is appended
        /// to the toast so a failure shows how far the method got. Without an agent it refreshes
        /// the UI only and raises no event.
        /// </summary>
        public void Calcular()
        {
            string step = "a";
            try
            {
                // The finalize button shows only when the game being edited is full, an agent is
                // present and the permission is granted.
                if (KenoAct != null)
                    KenoAct.ivfinalizar.Visibility = (Dezenasx.Last().Count == QtDezenas && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRKENO_WF")).ViewStateTrueVisibleFalseInvisible();

                step = "2";

                if (!Contexto.Ctx.HasAgente)
                {
                    this.AtualizarUi();
                    return;
                }
                step = "3";

                PadraoAgenteWorkForce p = Contexto.Ctx.PadraoAgenteLogado;
                step = "4";
                // One game counts as one QtJogo, regardless of how many draws are chosen.
                this.QtJogo = this.Dezenasx.Count;
                step = "5";
                if (KenoAct != null)
                    KenoAct.tvfaixa.Text = Dezenasx.Last().Count.ToString("00") + "/" + this.QtDezenas.ToString("00");

                this.VlApostaBruta = VlRecebido;
                // Commission is a fixed part plus a percentage rounded to cents. Example: stake
                // 10.00, fixed 0.50 and rate 20 give 0.50 + 2.00 = 2.50. With VlRepasse 0, the net
                // amount is 7.50.
                VlComissaoColocacao = p.VlComissaoColocacao + Math.Round((this.VlApostaBruta * p.TxComissaoColocacao) / 100, 2);
                VlApostaLiquida = VlApostaBruta - VlComissaoColocacao - VlRepasse;
                // The prize is the net amount times the highest table factor. Example: net 7.50
                // with factor 5000 gives 37500.00, and TxPremioCotado becomes 5000.00.
                this.VlPremioCotado = Math.Round(this.VlApostaLiquida * FtPremioMaximo, 2);
                // The zero check avoids a DivideByZeroException when commission and transfer
                // consume the whole stake.
                TxPremioCotado = VlApostaLiquida == 0 ? 0 : Math.Round((VlPremioCotado / VlApostaLiquida), 2);
                this.VlPremioMaximo = VlPremioCotado;
                // The total multiplies draws, stake and games. Example: 2 draws × 10.00 × 3 games
                // = 60.00.
                VlAPagar = this.Extracoes.Count * VlApostaBruta * Dezenasx.Count;
                step = "55";
                this.AtualizarUi();

                // Raised only after a successful calculation; an exception skips it.
                if (this.CalculoChanged != null)
                    CalculoChanged(this, new EventArgs());
            }
            catch (Exception ex)
            {
                GToast.Show(ex.Message + " " + step, true);
            }
        }

        /// <summary>
        /// Takes the largest FtPremio among the table's FaixasAcerto and caches it. Without an
        /// agent it returns 0, and a cached 0 is re-queried on the next access. An empty
        /// FaixasAcerto throws from First(), which Calcular catches and shows.
        /// </summary>
        public int FtPremioMaximo
        {
            get
            {
                if (ftpremiomaximo == 0 && Contexto.Ctx.HasAgente)
                    ftpremiomaximo = Contexto.Ctx.PadraoAgenteLogado.TabelaKeno.FaixasAcerto.OrderByDescending(x => x.FtPremio).ToList().First().FtPremio;

                return ftpremiomaximo;
            }
        }

        /// <summary>
        /// Returns 0 when no agent is logged in.
        /// </summary>
        public decimal VlApostaMinima()
        {
            if (!Contexto.Ctx.HasAgente)
                return 0;
            return Contexto.Ctx.PadraoAgenteLogado.TabelaKeno.VlApostaMinima;
        }

        /// <summary>
        /// Returns 0 without an agent, so Validar then rejects any positive stake.
        /// </summary>
        public decimal VlApostaMaxima()
        {
            if (!Contexto.Ctx.HasAgente)
                return 0;
            return Contexto.Ctx.PadraoAgenteLogado.TabelaKeno.VlApostaMaxima;
        }
     
        /// <summary>
        /// Shows the number grid only for a single game and the game list only for several. Delete
        /// and finalize are hidden while Aposta.Ocupado is set.
        /// </summary>
        void AtualizarUi()
        {
            if (KenoAct != null)
            {
                KenoAct.tvvaloraposta.Text = "R$ " + this.VlApostaBruta.ToString("#,##0.00");
                KenoAct.tvpremio.Text = "R$ " + this.VlPremioMaximo.ToString("#,##0.00");
                KenoAct.tvvalorapagar.Text = "R$ " + this.VlAPagar.ToString("#,##0.00");
                KenoAct.ivexcluir.Visibility = (QtJogo > 0 && !Aposta.Ocupado).ViewStateTrueVisibleFalseInvisible();
                KenoAct.ivfinalizar.Visibility = (!Aposta.Ocupado && Dezenasx.Last().Count == QtDezenas && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EmitirKeno_WF")).ViewStateTrueVisibleFalseInvisible();
                KenoAct.gvdezenas.Visibility = (Dezenasx.Count == 1).ViewStateTrueVisibleFalseGone();
                KenoAct.gvapostas.Visibility = (Dezenasx.Count > 1).ViewStateTrueVisibleFalseGone();
            }
        }

        /// <summary>
        /// Throws on the first rule that fails; the message reaches the user through
        /// EnviarRequisicao's catch. Every game, not just the last, must hold exactly QtDezenas
        /// numbers.
        /// </summary>
        public void Validar(EmitirKenoReq r)
        {
            if (r.VlApostaBruta < this.VlApostaMinima())
                throw new Exception("Vl Aposta Mínima: " + this.VlApostaMinima().ToString("n2"));
            if (r.VlApostaBruta > this.VlApostaMaxima())
                throw new Exception("Vl Aposta Máxima: " + this.VlApostaMaxima().ToString("n2"));
            if (r.VlPremioCotado > 999999999999999)
                throw new Exception("Vl Prm Máx Excedido-Reduza A Qtd de Odds");
            if (r.TxPremioCotado > 999999999999999)
                throw new Exception("Tx Prm Máx Excedida-Reduza A Qtd de Odds");

            foreach (var item in Dezenasx)
            {
                if (item.Count != QtDezenas)
                    throw new Exception("Qtd Dezenas Inválida !!! Fx:" + QtDezenas.ToString() + "+ Dez:" + item.Count.ToString());
            }
        }

        /// <summary>
        /// Builds the confirmation text. The wording switches to "p/" when there are several games.
        /// The bet count is games × draws and appears only when either exceeds one. Each game is
        /// sorted and padded, so [7, 23, 5] prints as "05 07 23".
        /// </summary>
        public string GetResumo()
        {
            string s = "Valor " + (this.Dezenasx.Count > 1 ? "p/" : " da") + " Aposta: " + this.VlApostaBruta.ToString("n2");
            s += Environment.NewLine + "Qtd Dezenas: " + this.QtDezenas.ToString("00");
            s += Environment.NewLine + "Prêmio Máximo " + (this.Dezenasx.Count > 1 ? "p/" : " da") + " Aposta: " + this.VlPremioMaximo.ToString("#,##0.00");
            if (Extracoes.Count > 1)
                s += Environment.NewLine + "Qtd.Extrações: " + this.Extracoes.Count.ToString();
            if (Dezenasx.Count > 1 || Extracoes.Count > 1)
                s += Environment.NewLine + "Qtd.Apostas: " + (this.Dezenasx.Count * Extracoes.Count).ToString();

            s += Environment.NewLine + "VALOR A PAGAR: " + VlAPagar.ToString("#,##0.00");

            s += Environment.NewLine;
            foreach (var v in Dezenasx)
            {
                string a = "";
                foreach (var x in v.OrderBy(x => x))
                {
                    if (a == "")
                        a += x.ToString("00");
                    else
                        a += " " + x.ToString("00");
                }
                s += Environment.NewLine + "Aposta: " + a + Environment.NewLine;
            }

            return s;
        }

        /// <summary>
        /// Passes the summary, the stake and the table's confirmation threshold to the shared
        /// Aposta helper. Once the user confirms, it sends with the resend authorisation set to
        /// false.
        /// </summary>
        public void SolicitarConfirmacaox(GActivity act)
        {
            Aposta.SolicitarConfirmacaox(BelroVan.Pcl.Dto.TipoAposta.ENTipo.KE, act, GetResumo(), this.VlApostaBruta, Contexto.Ctx.PadraoAgenteLogado.TabelaKeno.VlApostaAConfirmar, async c =>
            {
                await EnviarRequisicao(act, c, false);
            }, "Enviando a Aposta");
        }

        /// <summary>
        /// Builds the request from the current state, runs the reference and validation checks, and
        /// blocks an exact repeat of the last accepted bet unless the user authorises it. It then
        /// hands over to EnviarRequisicaoCore. Any failure here clears the busy flag and shows an
        /// error dialog.
        /// </summary>
        public async Task EnviarRequisicao(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada)
        {
            try
            {
                // Also runs when the cost is now 0 but an earlier send set VlRepasse. Example: an
                // earlier 1.00 goes back to 0, and the amounts are recalculated.
                if (cfgconf.GetCustoServicos() > 0 || VlRepasse != 0)
                {
                    VlRepasse = cfgconf.GetCustoServicos();
                    Calcular();
                }

                EmitirKenoReq Req = new EmitirKenoReq();
                Req.Origem = Origem;

                // The printer is tested before anything is posted, so a failed connection ends the
                // send through the catch.
                if (cfgconf.DestinoSlip == ENDestinoSlip.Impressao)
                {
                    GToast.Show("Testando Impressora...", true);
                    await GPrinter.Criar("").TesteConexaoz();
                    Req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
                }
                else
                    Req.ModeloImpressora = BelroVan.Pcl.Dto.Impressora.ENModelo.Nenhuma;
                Req.Localizacao = Utils.CriarLocalizacao();
                Req.ClienteId = 0;
                Req.AgenciaId = Contexto.Ctx.AuthResp.ConfigsAgente.Agencia.AgenciaId;
                Req.AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.Observacao = "";
                Req.ModoOperacao = Contexto.Ctx.ModoOperacao;

                Req.TipoApostaId = BelroVan.Pcl.Dto.TipoAposta.ENTipo.KE;

                Req.DestinoSlip = cfgconf.DestinoSlip;

                if (KenoAct != null)
                    Req.Referencia = KenoAct.tvcliente.Text;

                Req.VlRecebido = this.VlRecebido;

                Req.FinalizadoraId = BelroVan.Pcl.Dto.Finalizadora.FinalizadoraIdEspecie;
                Req.QtJogo = QtJogo;

                Req.VlApostaBruta = VlApostaBruta;
                Req.VlComissaoColocacao = VlComissaoColocacao;
                Req.VlRepasse = VlRepasse;

                Req.VlApostaLiquida = VlApostaLiquida;
                Req.TxPremioCotado = TxPremioCotado;
                Req.VlPremioCotado = VlPremioCotado;
                Req.VlPremioMaximo = VlPremioMaximo;

                Req.Selecoes = new List<List<int>>();

                // Each game is sent sorted ascending; Dezenasx itself keeps its order.
                foreach (var item in Dezenasx)
                {
                    Req.Selecoes.Add(item.OrderBy(x => x).ToList());
                }

                Req.Extracoes = new List<long>();
                Req.Extracoes.AddRange(this.Extracoes.Select(x => x.EI));

                Req.Telefone = cfgconf.NumeroTelefone;
                Req.Processamento = cfgconf.GetProcessamento();
                Req.VersaoJogo = "1";
               
                // The existence check runs only for references containing "..." that differ from
                // the recovered one.
                if (Req.Referencia.Contains("...") && referenciarecuperada != Req.Referencia)
                {
                    if (await Aposta.ReferenciaExiste(Req.Referencia, ENTipo.KE))
                        throw new Exception("Cliente...Perfil Já Existe!!!");
                }

                Validar(Req);
                // Compared with the hash that EnviarRequisicaoCore stores after each accepted bet.
                string hashAposta = Req.GetMD5DuplicidadeHash();

                if (Contexto.Ctx.ConfigApp.Load("hashultimake", "") == hashAposta)
                {
                    // With authorisation, a marker is added to Processamento. Otherwise the
                    // progress is cleared and the user is asked. Accepting re-enters this method
                    // with authorisation true; declining does nothing.
                    if (apostaigualautorizada)
                    {
                        Req.Processamento += "#igualaut#";
                    }
                    else
                    {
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

                // The stored document type is cleared before posting and set to "ke" only after
                // success.
                Contexto.Ctx.SaveTpUltDoc("");
                // Assigned once per request, so retries from EnviarRequisicaoCore reuse the same
                // Req and Nsu2.
                Req.Nsu2 = Contexto.Ctx.GetNsuNow();

                logsenvio.Clear();

                await EnviarRequisicaoCore(act, cfgconf, apostaigualautorizada, hashAposta, Req, false);

            }
            catch (Exception ex)
            {
                act.HideProgressDialog();
                Aposta.Ocupado = false;
                GDialog.ShowErrorx(act, ex, "Falha Enviando a Aposta");
            }
        }

        /// <summary>
        /// Sends the collected messages newest first. With no response, it uses the overload that
        /// takes 0.
        /// </summary>
        void EnviarLogsEnvio(EmitirKenoReq Req, EmitirKenoResp resp)
        {
            for (int i = this.logsenvio.Count-1; i >= 0 ; i--)
            {
                if (resp == null)
                    Aposta.EnviarLog(0, this.logsenvio[i], Req.Nsu2);
                else
                    Aposta.EnviarLog(resp, this.logsenvio[i], Req.Nsu2);
            }
        }
        /// <summary>
        /// The enviada flag separates failures before the post from failures after the server
        /// answered. Only the first kind offers a retry, so an accepted bet is not posted twice.
        /// </summary>
        async Task EnviarRequisicaoCore(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada, string hashaposta, EmitirKenoReq Req, bool retry)
        {
            bool enviada = false;
            try
            {
                if (retry)
                    act.ShowProgressDialog("Enviando a Aposta");

                // The list is non-empty only after an earlier failed attempt, so a first attempt
                // logs nothing.
                if (logsenvio.Count > 0)
                    this.logsenvio.Add("Nova tentativa de envio da aposta para o servidor");

                EmitirKenoResp Resp = await Contexto.Ctx.RestClient.Post<EmitirKenoReq, EmitirKenoResp>("api/v1/root/aposta/emitir/Keno", Req, true);
                enviada = true;

                Aposta.Ocupado = false;

                if (logsenvio.Count > 0)
                {
                    this.logsenvio.Add("Resposta do servidor agora chegou no tablet ok");
                    EnviarLogsEnvio(Req, Resp);
                }

                if (apostaigualautorizada)
                {
                    try
                    {
                        Aposta.EnviarLog(Resp, "Aposta igual a anterior confirmada p/agente [igualant:sim]", "");
                        // Loads the previously stored response so that both bets of the authorised
                        // pair are logged.
                        EmitirKenoResp oldr = Utils.DeserializeFromString<EmitirKenoResp>(Contexto.Ctx.ConfigApp.Load("ultimaKEresp"));
                        Aposta.EnviarLog(oldr, "Aposta igual a posterior confirmada p/agente [igualpost:sim]", "");
                    }
                    catch (Exception ex)
                    {
                        GToast.Show(ex, "Logando Igual Autorizada");
                    }
                }

                // Stored only after success, so the next identical request is caught by the hash
                // check in EnviarRequisicao.
                Contexto.Ctx.ConfigApp.Save("ultimakeresp", Utils.SerializeToString(Resp));
                Contexto.Ctx.SaveTpUltDoc("ke");
                Contexto.Ctx.ConfigApp.Save("hashultimake", hashaposta);

                string locs = "Localizadores:" + Environment.NewLine;
                foreach (EmitirKenoRespDetalhe rs in Resp.Detalhes)
                    locs += rs.Localizador.GetMascaraLocalizador() + Environment.NewLine;
                GToast.Show("Aposta: " + locs + Environment.NewLine + "Sld Disp:" + Resp.SaldoLimite.ToString("n2"), true);
                // The screen is reset before the slip is routed, so a later slip failure does not
                // leave the sent bet on screen.
                ResetAposta(Req);
                await DirecionarSlip(act, Resp, false, "");
                act.HideProgressDialog();
                // Assumes the response holds at least one detail, as DirecionarSlip does.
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

                this.logsenvio.Add("Houve um erro enviando a aposta para os nosso servidores."+ex.Message +" "+ex.StackTrace);
                act.HideProgressDialog();
                Aposta.Ocupado = false;
                // "Repetir" re-posts the same request with retry set. Giving up flushes the logs
                // without a response and resets the screen.
                GDialog.ShowOptions(act, "Houve um erro enviando a aposta para os nosso servidores." + Environment.NewLine + Environment.NewLine + ex.Message, "Atenção!!!", "Repetir", async () =>
                {
                    await EnviarRequisicaoCore(act, cfgconf, apostaigualautorizada, hashaposta, Req, true);
                }, "Desistir\nExcluir Jogo", () =>
                {
                    if (this.logsenvio.Count > 0)
                    {
                        this.logsenvio.Add("Usuario desistiu de enviar aposta ao servidor[cancnsu:ok]");
                        EnviarLogsEnvio(Req, null);
                    }
                    ResetAposta(Req);
                });
            }
        }

        /// <summary>
        /// Delegates to the activity, which starts a new bet; nothing happens without an activity.
        /// </summary>
        void ResetAposta(EmitirKenoReq Req)
        {
            if (this.KenoAct != null)
                this.KenoAct.EmitirAposta();
        }

        /// <summary>
        /// The destination is read from the first detail only; other destination values do nothing.
        /// The link text holds one entry per detail, with its draw time in dd/MM HH:mm and its
        /// query URL.
        /// </summary>
        public static async Task DirecionarSlip(GActivity act, EmitirKenoResp rs, bool reimprimindo, string motivo)
        {
            if (rs.Detalhes[0].DestinoSlip == ENDestinoSlip.Impressao)
                await Imprimir(act, rs, reimprimindo, "");
            else if (rs.Detalhes[0].DestinoSlip == ENDestinoSlip.CompartilhamentoImagem)
                await CompartilharImagem(act, rs, reimprimindo, "");
            else if (rs.Detalhes[0].DestinoSlip == ENDestinoSlip.CompartilhamentoLink)
                await Aposta.CompartilharLinkx(act, rs.Detalhes.Select(e => e.ApostaId).ToList(), "Keno do Zenvivik\n" + string.Join("", rs.Detalhes.Select(e => "Extração em " + e.ExtracaoData.ToString("dd/MM HH:mm") + "\n " + e.UrlConsulta + "\n\n").ToList()), reimprimindo, "");
        }

        /// <summary>
        /// Maps each ApostaId to its PNG resource path. A repeated ApostaId would make
        /// Dictionary.Add throw into the catch. The retry calls itself with reimprimindo true, so
        /// later log entries use the re-share wording.
        /// </summary>
        static async Task CompartilharImagem(GActivity act, EmitirKenoResp rs, bool reimprimindo, string motivo)
        {
            string logintro = (reimprimindo ? "Recompartilhamento" : "Compartilhamento") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {
                GToast.Show("Baixando imagens...", true);
                Aposta.EnviarLog(rs, logintro + " [selecionou compartilhar imagem]", "");
                Dictionary<string, string> l = new Dictionary<string, string>();
                foreach (EmitirKenoRespDetalhe i in rs.Detalhes)
                {
                    l.Add(i.ApostaId.ToString(), string.Format("api/v1/resources/apostas/{0}/png", i.ApostaId));
                }
                await Utils.ShareImagesx(act, l, "Apostas");
                Aposta.EnviarLog(rs, logintro + " [fin:ok]", "");
                act.HideProgressDialog();
            }
            catch (Exception ex)
            {
                Aposta.EnviarLog(rs, logintro + " [err:erro compartilhando]", "");
                act.HideProgressDialog();
                Utils.Nada(ex);
                GDialog.ShowOptions(act, "Erro Compartilhando Aposta", "PLAY bet", "Repetir", async () =>
                {
                    act.ShowProgressDialog("Compartilhando a Aposta");
                    await CompartilharImagem(act, rs, true, motivo);
                }, "Desistir", () =>
                {
                    Aposta.EnviarLog(rs, logintro + " [fin:desistiu]", "");
                }, "", null);
            }
        }
        /// <summary>
        /// Prints one script per detail. Example with draws A, B, C: A gets (-1, 0), B gets (1, 0)
        /// and C gets (1, -1); a single detail gets (-1, -1). A failure on any detail stops the
        /// loop and offers to reprint all of them.
        /// </summary>
        static async Task Imprimir(GActivity act, EmitirKenoResp rs, bool reimprimindo, string motivo)
        {
            string logintro = (reimprimindo ? "Reimpressão" : "Impressão") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {
                GToast.Show("Imprimindo...", true);

                foreach (var rd in rs.Detalhes)
                {
                    int a = rd.ExtracaoId == rs.Detalhes.First().ExtracaoId ? -1 : 1;
                    int d = rd.ExtracaoId == rs.Detalhes.Last().ExtracaoId ? -1 : 0;
                    await GPrinter.Criar("").Imprimir(rd.Slip.Script, false, reimprimindo, a, d);
                }

                Aposta.EnviarLog(rs, logintro + " [fin:ok]", "");
                act.HideProgressDialog();
            }
            catch (Exception ex)
            {
                Aposta.EnviarLog(rs, logintro + " [err:erro imp]", "");
                act.HideProgressDialog();
                Utils.Nada(ex);
                GDialog.ShowOptions(act, "Erro Imprimindo Aposta", "PLAY bet", "Repetir", async () =>
                {
                    act.ShowProgressDialog("Imprimindo a Aposta");
                    await Imprimir(act, rs, true, motivo);
                }, "Desistir", () =>
                {
                    Aposta.EnviarLog(rs, logintro + " [fin:desistiu]", "");
                }, "", null);
            }
        }
    }
}
