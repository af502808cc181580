/*
 * Holds the state and pricing of a Super6 bet being built on an EmitirSuper6Act screen. The state
 * is a list of number selections in Dezenasx, where the last list is the one being edited, plus a
 * chosen tier (Faixa) and one or more draws (Extracoes). Every edit ends in Calcular, which
 * recomputes the money fields from VlRecebido and the logged agent's defaults and refreshes the
 * screen. Sending runs SolicitarConfirmacaox, then EnviarRequisicao, which builds and validates
 * the request and checks it against the last sent hash. EnviarRequisicaoCore then posts it, saves
 * the response and hash, resets the screen and hands the response to DirecionarSlip for printing
 * or sharing. The static flag Aposta.Ocupado is set back to false when the send completes or
 * fails.
 */
using Android.Graphics;
using Android.OS;
using Android.Views;
using Android.Widget;

using Java.Interop;
using Newtonsoft.Json;
using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.Impressora;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Threading.Tasks;
using static Android.Content.ClipData;


namespace com.obvovio.droid.agent
{
    public class EmitirSuper6
	{
        /// <summary>
        /// Screen whose widgets and adapters are refreshed here; every UI touch is guarded by a
        /// null check on it.
        /// </summary>
        private EmitirSuper6Act Super6Act;
        public BelroVan.Pcl.Dto.Aposta.ENOrigem Origem;    
        public decimal VlRecebido;
        public BelroVan.Pcl.Dto.FaixaSeninha Faixa;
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
        /// Each inner list is one game; nearly every method works on Last(), so the constructor
        /// adds an empty list before anything reads it.
        /// </summary>
        public List<List<int>> Dezenasx = new List<List<int>>();
        /// <summary>
        /// Numbers pinned by the user; GerarAleatorio places them first in each random game.
        /// </summary>
        public List<int> Preferidas = new List<int>();
     
        public List<ExtracaoWorkForceAux> Extracoes = new List<ExtracaoWorkForceAux>();
        /// <summary>
        /// Reference loaded by Recuperar; EnviarRequisicao skips the server existence check while
        /// the client text still equals it.
        /// </summary>
        private string referenciarecuperada = "";
        /// <summary>
        /// Messages gathered across send attempts. The first attempt adds nothing, so these logs
        /// are only sent to the server after at least one failure.
        /// </summary>
        private List<string> logsenvio = new List<string>();


        public EmitirSuper6(EmitirSuper6Act act)
        {
            Super6Act = act;
       
            // Clears the client reference so a new bet starts blank.
            Super6Act.tvcliente.Text = "";

            // Must come before SelecionarFaixa, which calls ClearDezenas and so reads
            // Dezenasx.Last().
            Dezenasx.Add(new List<int>());

            Preferidas.Clear();

            SelecionarFaixa(Contexto.Ctx.PadraoAgenteLogado.TabelaSeninha.Faixas[0]);
           
         

            // Extracoes is empty here, so the toggle in SelecionarExtracao adds the first
            // available draw.
            SelecionarExtracao(Contexto.Ctx.ExtracoesSuper6x[0]);


            Calcular();
        }

        /// <summary>
        /// Rebuilds the screen from a previously recovered bet; etapa records the last step reached
        /// so an error toast shows where it stopped.
        /// </summary>
        public void Recuperar(RecuperarApostaReq r, RecuperarApostaRespDetalhe d)
        {
            string etapa = "a";
            try
            {
                if (r.Referencia != "")
                {
                    Super6Act.tvcliente.Text = r.Referencia;
                    referenciarecuperada = r.Referencia;
                }

                etapa = "1";
                // Tier is matched by number count; if no tier matches, the current tier stays
                // selected.
                var fx = Contexto.Ctx.PadraoAgenteLogado.TabelaSeninha.Faixas.FirstOrDefault(x => x.QtDezenas == d.Seninha.FaixaSelecao);
                etapa = "2";
                if (fx != null)
                {
                    SelecionarFaixa(fx);
                }

                etapa = "3";
                // ClearDezenas refreshes the grid before the whole list is dropped and rebuilt one
                // game per saved selection.
                ClearDezenas();
                etapa = "4";
                Dezenasx.Clear();
                foreach (var l in d.Seninha.Selecoes)
                {
                    Dezenasx.Add(new List<int>());
                    foreach (var x in l)
                    {
                        // Goes through the toggle, so a number repeated in a saved selection is
                        // removed again, and numbers beyond the tier size are ignored.
                        SelecionarDezena(x);
                    }
                }

                etapa = "5";

                Super6Act.SurpresinhasAdp.NotifyDataSetChanged();

                // Only the gross value is taken from the recovered bet; commission, net and prize
                // are recomputed from current agent settings.
                SetValorEspecie(d.Seninha.VlApostaBruta);

                Calcular();

                etapa = "6";

            }
            catch (Exception ex)
            {
                GToast.Show(ex.Message + " " + etapa,true);
            }
        }
        /// <summary>
        /// The received cash amount becomes the gross bet value per game and draw in Calcular.
        /// </summary>
        public void SetValorEspecie(decimal vl)
        {
            VlRecebido = vl;

            Calcular();
        }
        public void SelecionarFaixa(FaixaSeninha fx)
        {
            Faixa = fx;
            Calcular();

            // ClearDezenas only empties the last game, so this count is still the number of games
            // to regenerate below.
            var qtd = Dezenasx.Count;

            ClearDezenas();
   
            if (Super6Act != null)
            {
                Super6Act.FaixasAdp.NotifyDataSetChanged();

                if (Super6Act.llsurpresinhas.Visibility == ViewStates.Visible)
                {
                    // With the surprise panel open, changing tier rebuilds that many random games
                    // sized for the new tier.
                    SetSurpresinhas(qtd);
                }
              
            }

            Calcular();
        }
        /// <summary>
        /// True when the last game is complete and d was the final number added (insertion order,
        /// not sorted). Any exception, such as a null Faixa, yields false.
        /// </summary>
        public bool UltimaDezena(int d)
        {
            try
            {
                return
                        Dezenasx.Last().Count == Faixa.QtDezenas
                        && Dezenasx.Last()[Faixa.QtDezenas - 1] == d;
            }
            catch (Exception) { }
            return false;
        }
        /// <summary>
        /// Toggles a pinned number; a number already in the current game is not pinned.
        /// </summary>
        public void SelecionarPreferida(int d)
        {
            if (Preferidas.Contains(d))
            {
                Preferidas.Remove(d);
            }
            else if (ContemDezena(d) == false)
            {
                Preferidas.Add(d);
            } 
            

            if (Super6Act != null)
            {
                Super6Act.DezenasAdp.NotifyDataSetChanged();
            }
        }
        /// <summary>
        /// Toggles d in the current game. When the game is full, a new number is ignored but a
        /// chosen one can still be removed; for example, with a tier of 6 and 6 picked, tapping a
        /// seventh does nothing.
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

            if (Super6Act != null)
            {
                Super6Act.DezenasAdp.NotifyDataSetChanged();
            }



            Calcular();
        }
        public void ClearDezenas()
        {
            Dezenasx.Last().Clear();

            if (Super6Act != null)
            {
                Super6Act.DezenasAdp.NotifyDataSetChanged();
            }
        }



        public void GerarAleatorio()
        {
            ClearDezenas();

            // Take caps the pinned numbers at the tier size, so extra pins are left out.
            Dezenasx.Last().AddRange(Preferidas.Take(Faixa.QtDezenas));


            // Random.Next(1, 61) yields 1 to 60 and repeats are skipped, so the loop ends only
            // while the tier size is at most 60.
            while (Dezenasx.Last().Count < Faixa.QtDezenas)
            {
                var dez = Contexto.Ctx.Rnd.Next(1, 61);

                if (ContemDezena(dez) == false)
                {
                    SelecionarDezena(dez);
                }
            }

            if (Super6Act != null)
            {
                Super6Act.DezenasAdp.NotifyDataSetChanged();
            }

            Calcular();
        }

   

        /// <summary>
        /// Works on the bet of the static EmitirSuper6Act.Currentx, not on this instance's fields.
        /// It replaces all games with qtd fresh random ones; for example, qtd 3 gives three games.
        /// </summary>
        public void SetSurpresinhas(int qtd)
        {
            EmitirSuper6Act.Currentx.Aposta.Dezenasx.Clear();

            for (int i = 1; i <= qtd; i++)
            {
                EmitirSuper6Act.Currentx.Aposta.Dezenasx.Add(new List<int>());
                EmitirSuper6Act.Currentx.Aposta.GerarAleatorio();
            }

            EmitirSuper6Act.Currentx.SurpresinhasAdp.NotifyDataSetChanged();
            EmitirSuper6Act.Currentx.ApostasAdp.NotifyDataSetChanged();
        }
         

        /// <summary>
        /// Only the game being edited is checked, so the same number may appear in earlier games.
        /// </summary>
        public bool ContemDezena(int d)
        {
            return Dezenasx.Last().Contains(d);
        }



        /// <summary>
        /// Toggles a draw by its EI. Removing the only selected draw is refused, so at least one
        /// draw stays chosen.
        /// </summary>
        public void SelecionarExtracao(ExtracaoWorkForceAux e)
        {
            if (ContemExtracao(e) == true)
            {
                if (Extracoes.Count == 1)
                { return; }

                Extracoes.Remove(Extracoes.FirstOrDefault(x => x.EI == e.EI));
            }
            else
            {
                Extracoes.Add(e);
            }

            if (Super6Act != null)
            {
                Super6Act.ExtracoesAdp.NotifyDataSetChanged();
            }

            Calcular();
        }
        public bool ContemExtracao(ExtracaoWorkForceAux e)
        {
            return Extracoes.FirstOrDefault(x => x.EI == e.EI) != null;
        }



        /// <summary>
        /// Recomputes all money fields and updates the screen, then raises CalculoChanged. Without
        /// a logged agent only the UI is refreshed and the previous values stay.
        /// </summary>
        public void Calcular()
        {
            var etapa = "a";
            try
            {
                if (Super6Act != null)
                {
                    // Finish button shows only when the current game is complete, an agent is
                    // logged in and the EMITIRSENINHA_WF permission is granted; AtualizarUi
                    // repeats this with the extra busy check.
                    Super6Act.ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Faixa != null
                        && Dezenasx.Last().Count == Faixa.QtDezenas
                        && Contexto.Ctx.HasAgente == true
                        && Contexto.Ctx.PermissaoLiberada("EMITIRSENINHA_WF"));
                }


                if (Contexto.Ctx.HasAgente == false)
                {
                    AtualizarUi();
                    return;
                }

                var p = Contexto.Ctx.PadraoAgenteLogado;

                QtJogo = Dezenasx.Count;

                if (Super6Act != null)
                {
                    Super6Act.tvfaixa.Text = Dezenasx.Last().Count.ToString("00") + "/" + Faixa.QtDezenas.ToString("00");

                }

                VlApostaBruta = VlRecebido;
                // Commission is a fixed amount plus a percentage of gross rounded to cents.
                // Example: gross 10.00, fixed 0.50, rate 10 gives 0.50 + 1.00 = 1.50.
                VlComissaoColocacao = p.VlComissaoColocacao + Math.Round((VlApostaBruta * p.TxComissaoColocacao) / 100, 2);

                // Continuing the example with VlRepasse 0, net is 10.00 - 1.50 = 8.50.
                VlApostaLiquida = VlApostaBruta - VlComissaoColocacao - VlRepasse;

                // With FtPremio 100, the quoted prize is 850.00 and TxPremioCotado is 850.00 /
                // 8.50 = 100.00; a zero net gives a rate of 0 instead of dividing by zero.
                VlPremioCotado = Math.Round(VlApostaLiquida * Faixa.FtPremio, 2);
                TxPremioCotado = VlApostaLiquida == 0 ? 0 : Math.Round(VlPremioCotado / VlApostaLiquida, 2);

                VlPremioMaximo = VlPremioCotado;

                // Gross applies per game per draw; for example, 2 draws, 3 games and 10.00 gives
                // 60.00 to pay.
                VlAPagar = Extracoes.Count * VlApostaBruta * Dezenasx.Count;





                AtualizarUi();

                if (CalculoChanged != null)
                {
                    CalculoChanged(this, new EventArgs());
                }

            }
            catch (Exception ex)
            {
                GToast.Show(ex.Message+" "+etapa,true);
            }
        }

        /// <summary>
        /// Returns 0 without an agent; otherwise the minimum comes from the agent's Seninha table.
        /// </summary>
        public decimal VlApostaMinima()
        {
            if (Contexto.Ctx.HasAgente == false)
            {
                return 0;
            }

            return Contexto.Ctx.PadraoAgenteLogado.TabelaSeninha.VlApostaMinima;
        }
        /// <summary>
        /// Returns 0 without an agent or tier, so Validar then rejects any positive gross as above
        /// the maximum.
        /// </summary>
        public decimal VlApostaMaxima()
        {
            if (Contexto.Ctx.HasAgente == false || Faixa == null)
            {
                return 0;
            }

            return Faixa.VlApostaMaxima;
        }

        private void AtualizarUi()
        {
            if (Super6Act != null)
            {
                Super6Act.tvvaloraposta.Text = "R$ " + VlApostaBruta.ToString("#,##0.00");
                Super6Act.tvvalorpremio.Text = "R$ " + VlPremioMaximo.ToString("#,##0.00");
                Super6Act.tvvalorapagar.Text = "R$ " + VlAPagar.ToString("#,##0.00");
                // Buttons stay hidden while Aposta.Ocupado marks a send in progress.
                Super6Act.ivexcluir.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(QtJogo > 0 && Aposta.Ocupado == false);
                Super6Act.ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Aposta.Ocupado == false 
                    && Faixa != null 
                    && Dezenasx.Last().Count == Faixa.QtDezenas 
                    && Contexto.Ctx.HasAgente == true
                    && Contexto.Ctx.PermissaoLiberada("EMITIRSENINHA_WF"));
                // A single game shows the number grid; several games show the list of games
                // instead.
                Super6Act.gvdezenas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Dezenasx.Count == 1);
                Super6Act.gvapostas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Dezenasx.Count > 1);
               
            }
        }

        /// <summary>
        /// Builds the confirmation text. Games are listed sorted and zero-padded, for example "03
        /// 17 42", and the bet count is games times draws.
        /// </summary>
        public string GetResumo()
        {
            var resumo = "Valor " +(Dezenasx.Count > 1 ? "p/" : " da") +" Aposta: " + VlApostaBruta.ToString("n2");
            resumo += System.Environment.NewLine + "Qtd Dezenas: " + Faixa.QtDezenas.ToString("00");
            resumo += System.Environment.NewLine + "Prêmio Máximo: " + VlPremioMaximo.ToString("#,##0.00");
            if (Extracoes.Count > 1)
            {
                resumo += System.Environment.NewLine + "Qtd.Extrações: " + Extracoes.Count;
            }
            if (Dezenasx.Count > 1 || Extracoes.Count > 1)
            {
                resumo += System.Environment.NewLine + "Qtd.Apostas: " + (Dezenasx.Count * Extracoes.Count);
            }
            resumo += System.Environment.NewLine + "VALOR A PAGAR: " + VlAPagar.ToString("#,##0.00");

            foreach (var l in Dezenasx)
            {
                string str = "";
                foreach (var d in l.OrderBy(x => x))
                {
                    if (str == "")
                    { str += d.ToString("00"); }
                    else
                    { str += " " + d.ToString("00"); }
                }
                resumo += System.Environment.NewLine + "Aposta: " + str + System.Environment.NewLine;
            }
            return resumo;
        }
        /// <summary>
        /// Refreshes the calculation, then checks the request's gross against the limits, caps the
        /// prize value and rate, and requires every game to have exactly FaixaSelecao numbers. The
        /// first failure is thrown as an exception with its message.
        /// </summary>
        public void Validar(EmitirSeninhaReq r)
        {
            Calcular();

            if (r.VlApostaBruta < VlApostaMinima())
            {
                throw new Exception("Vl Aposta Mínima: " + VlApostaMinima().ToString("n2"));
            }

            if (r.VlApostaBruta > VlApostaMaxima())
            {
                throw new Exception("Vl Aposta Máxima: " + VlApostaMaxima().ToString("n2"));
            }

            if (r.VlPremioCotado > 999999999999999m)
            {
                throw new Exception("Vl Prm Máx Excedido-Reduza A Qtd de Odds");
            }

            if (r.TxPremioCotado > 999999999999999m)
            {
                throw new Exception("Tx Prm Máx Excedida-Reduza A Qtd de Odds");
            }

            foreach (var l in Dezenasx)
            {
                if (l.Count != r.FaixaSelecao)
                {
                    throw new Exception("Qtd Dezenas Inválida !!! Fx:" + r.FaixaSelecao + "+ Dez:" + l.Count);
                }
            }

        }

        public event CalculoChangedEventHandler CalculoChanged;

        public delegate void CalculoChangedEventHandler(object sender, EventArgs v);

        /// <summary>
        /// Shows the summary for confirmation. The callback sends with duplicate approval off, so
        /// an identical bet triggers the duplicate prompt.
        /// </summary>
        public void SolicitarConfirmacaox(GActivity act)
        {
            Aposta.SolicitarConfirmacaox(BelroVan.Pcl.Dto.TipoAposta.ENTipo.S6, act,
                GetResumo(),
                VlApostaBruta,
                Contexto.Ctx.PadraoAgenteLogado.TabelaSeninha.VlApostaAConfirmar,
                async (c) => await EnviarRequisicao(act, c, false),"Enviando a Aposta");
        }

        /// <summary>
        /// Builds the request from the current state and validates it. It blocks a reused client
        /// reference and asks before resending a bet identical to the last one, then hands off to
        /// EnviarRequisicaoCore. Any exception shows an error, clears the busy flag and refreshes
        /// buttons.
        /// </summary>
        public async Task EnviarRequisicao(GActivity act,ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada)
        {
           
            try {

                // Takes service costs from the confirmation into VlRepasse and recalculates so net
                // and prize include them. The second condition resets a previous nonzero value
                // when the cost is now 0.
                if (cfgconf.GetCustoServicos() > 0 || VlRepasse != 0)
                {
                    VlRepasse = cfgconf.GetCustoServicos();
                    Calcular();
                }




                EmitirSeninhaReq Req = new EmitirSeninhaReq();
                Req.Origem = Origem;

                if (Contexto.Ctx.ModoOperacao == ENModoOperacao.Treinamento)
                {
                    GToast.Show("Aposta Em MODO TREINAMENTO",false);
                }


                if (cfgconf.DestinoSlip == Aposta.ENDestinoSlip.Impressao)
                {
                     GToast.Show("Testando Impressora...", true);
                    // The printer connection is tested before anything is sent to the server.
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
                Req.TipoApostaId = BelroVan.Pcl.Dto.TipoAposta.ENTipo.S6;
                Req.DestinoSlip = cfgconf.DestinoSlip;
                if (Super6Act != null)
                {
                    Req.Referencia = Super6Act.tvcliente.Text; 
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
                
                foreach (var l in Dezenasx)
                {
                    Req.Selecoes.Add(l.OrderBy(x => x).ToList());
                }

                Req.Extracoes = new List<long>();
                Req.Extracoes.AddRange(Extracoes.Select(x => x.EI));



                Req.Telefone = cfgconf.NumeroTelefone;

                Req.Processamento = cfgconf.GetProcessamento();

                Req.VersaoJogo = "1";


                // A reference containing "..." that differs from the recovered one is checked on
                // the server, and an existing one aborts the send.
                if (Req.Referencia.Contains("...") && referenciarecuperada != Req.Referencia)
                {
                    var e = await Aposta.ReferenciaExiste(Req.Referencia, BelroVan.Pcl.Dto.TipoAposta.ENTipo.S6);

                    if (e == true)
                    {
                        throw new Exception("Cliente...Perfil Já Existe!!!");
                    }
                }

                Validar(Req);

                var hashaposta = Req.GetMD5DuplicidadeHash();
                //necessariamente antes de NSU, pois hash não contempla nsu
                if (Contexto.Ctx.ConfigApp.Load("hashultimas6") == hashaposta)
                {
                    // A matching hash means this bet equals the last one sent. After the user
                    // approves, the method runs again with approval on and tags Processamento with
                    // "#igualaut#"; declining does nothing further.
                    if (apostaigualautorizada == true)
                    {
                        Req.Processamento +="#igualaut#";
                    }
                    else
                    {
                        Aposta.Ocupado = false;

                        act.HideProgressDialog();

                        Aposta.SolicitarConfirmacaoApostaIgual(act, 
                            async (c) => await EnviarRequisicao(act, cfgconf, true),
                            async (c) => { });

                        return;
                    }
                }


                // Last document type is cleared before sending and set to "s6" only after a
                // successful response.
                Contexto.Ctx.SaveTpUltDoc("");
                Req.Nsu2 = Contexto.Ctx.GetNsuNow();
                // A new submission starts a fresh log; retries from EnviarRequisicaoCore keep
                // adding to the same list.
                logsenvio.Clear();
                await EnviarRequisicaoCore(act, cfgconf, apostaigualautorizada,hashaposta, Req,false);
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
        /// Sends the gathered messages from newest to oldest; without a response it uses the
        /// overload taking 0.
        /// </summary>
        private void EnviarLogsEnvio(EmitirSeninhaReq Req, EmitirSeninhaResp resp)
        {
            for (var i = (logsenvio.Count - 1); i >= 0; i--)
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
        /// Posts the request and handles the response. enviada separates failures before the server
        /// answered, which offer a retry, from failures after it, which only warn because the bet
        /// is already registered.
        /// </summary>
        private async Task EnviarRequisicaoCore(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada, string hashaposta, EmitirSeninhaReq Req, bool retry)
        {
            bool enviada = false;
            try
            {

                if (retry == true)
                {
                    // Retries come from the error dialog, which closed the progress dialog, so it
                    // is shown again here.
                    act.ShowProgressDialog("Enviando a Aposta", true);
                }

                if (logsenvio.Count > 0)
                {
                    logsenvio.Add("Nova tentativa de envio da aposta para o servidor");
                }

                // A retry reuses the same Req, so Nsu2 and the duplicate hash stay the same across
                // attempts.
                var Resp = await Contexto.Ctx.RestClient.Post<EmitirSeninhaReq, EmitirSeninhaResp>("api/v1/root/aposta/emitir/seninha", Req, true);
                enviada = true;
                Aposta.Ocupado = false;

                if (logsenvio.Count > 0)
                {
                    logsenvio.Add("Resposta do servidor agora chegou no tablet ok");
                    EnviarLogsEnvio(Req, Resp);
                }
                
                if (apostaigualautorizada == true)
                {
                    try
                    {
                        // With an approved duplicate, both the new response and the previously
                        // saved one are logged as confirmed.
                        Aposta.EnviarLog(Resp, "Aposta igual a anterior confirmada p/agente [igualant:sim]", "");
                        var ultimaapostaresp = Utils.DeserializeFromString<EmitirSeninhaResp>(Contexto.Ctx.ConfigApp.Load("ultimas6resp"));
                        Aposta.EnviarLog(ultimaapostaresp, "Aposta igual a posterior confirmada p/agente [igualpost:sim]", "");
                    }
                    catch (Exception ex)
                    {
                        GToast.Show(ex, "Logando Igual Autorizada",true);
                    }
                }


                // The saved response and hash are what the next send compares against for
                // duplicates.
                Contexto.Ctx.ConfigApp.Save("ultimas6resp", Utils.SerializeToString(Resp, Formatting.None));
                Contexto.Ctx.SaveTpUltDoc("s6");

                Contexto.Ctx.ConfigApp.Save("hashultimas6", hashaposta);

                var locals = "Localizadores:" + System.Environment.NewLine;
                foreach (var d in Resp.Detalhes)
                {
                    locals += d.Localizador.GetMascaraLocalizador() + System.Environment.NewLine;
                }

                GToast.Show("Aposta: " + locals + System.Environment.NewLine + "Sld Disp:" + Resp.SaldoLimite.ToString("n2"),true);

                // The screen is reset before slip output, so printing or sharing errors do not
                // keep the old bet on screen.
                ResetAposta(Req);
       


                await DirecionarSlip(act, Resp,false,"");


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

                // The exception text and stack trace are recorded so they reach the server after a
                // later retry or cancellation.
                logsenvio.Add("Houve um erro enviando a aposta para os nosso servidores."+ex.Message+" "+ex.StackTrace.ToString());

                act.HideProgressDialog();
                Aposta.Ocupado = false;
              

                GDialog.ShowOptions(act, "Houve um erro enviando a aposta para os nosso servidores." +System.Environment.NewLine+System.Environment.NewLine+ex.Message,"Atenção!!!",
                    "Repetir", async () =>
                    {
                        await EnviarRequisicaoCore(act, cfgconf, apostaigualautorizada, hashaposta, Req, true);
                    }, "Desistir\nExcluir Jogo", () => 
                    {
                        if (logsenvio.Count > 0)
                        {
                            logsenvio.Add("Usuario desistiu de enviar aposta ao servidor[cancnsu:ok]");
                            EnviarLogsEnvio(Req, null);
                        }

                        // Giving up logs the cancellation if any attempt failed, then resets the
                        // screen.
                        ResetAposta(Req);
                    },"", null, 0, 0, false);
            }
        }
        /// <summary>
        /// Chooses the output from the first detail's DestinoSlip: print, share images, or share
        /// one text with each draw's date (dd/MM HH:mm) and query URL. Any other value produces no
        /// output.
        /// </summary>
        public static async Task DirecionarSlip(GActivity act, EmitirSeninhaResp rs,bool reimprimindo,string motivo)
        {

            if (rs.Detalhes[0].DestinoSlip == Aposta.ENDestinoSlip.Impressao)
            {
                await Imprimir(act, rs, reimprimindo, "");
            }
            else if (rs.Detalhes[0].DestinoSlip == Aposta.ENDestinoSlip.CompartilhamentoImagem)
            {
                await CompartilharImagem(act, rs, reimprimindo,"");
            }
            else if (rs.Detalhes[0].DestinoSlip == Aposta.ENDestinoSlip.CompartilhamentoLink)
            {
                await Aposta.CompartilharLinkx(act, 
                    rs.Detalhes.Select(e => e.ApostaId).ToList(),
                    "Super6\n" + String.Join("", rs.Detalhes.Select(e => "Extração em " + e.ExtracaoData.ToString("dd/MM HH:mm") + "\n " + e.UrlConsulta + "\n\n").ToList()),
                    reimprimindo, "");
            }
        }
        /// <summary>
        /// Shares one image per bet, keyed by ApostaId, pointing at its relative png resource path.
        /// Start, success, failure and giving up are each logged.
        /// </summary>
        private static async Task CompartilharImagem(GActivity act, EmitirSeninhaResp rs, bool reimprimindo,string motivo)
        {
            string lmen = (reimprimindo ? "Recompartilhamento" : "Compartilhamento") + (motivo == "" ? "" : " [mot:" + motivo + "]");

            try
            {
                
                var imagesx = new Dictionary<string, string>();

                GToast.Show("Baixando imagens...", true);

                Aposta.EnviarLog(rs, lmen + " [selecionou compartilhar imagem]", "");

                foreach (var d in rs.Detalhes)
                {
                    imagesx.Add(d.ApostaId.ToString(), string.Format("api/v1/resources/apostas/{0}/png", d.ApostaId)); //name, uri
                }

                await Utils.ShareImagesx(act, imagesx,"Apostas", "");


                Aposta.EnviarLog(rs, lmen + " [fin:ok]", "");

                act.HideProgressDialog();
            }
            catch (Exception ex)
            {

                Aposta.EnviarLog(rs, lmen + " [err:erro compartilhando]", "");

                act.HideProgressDialog();

                Utils.Nada(ex);

                GDialog.ShowOptions(act, "Erro Compartilhando Aposta", "Sorte Certa", "Repetir", async () =>
                {
                    act.ShowProgressDialog("Compartilhando a Aposta", true);
                    // Retrying passes reimprimindo true, so the log label becomes
                    // Recompartilhamento.
                    await CompartilharImagem(act, rs, true, motivo);

                }, "Desistir", () =>
                {
                    Aposta.EnviarLog(rs, lmen + " [fin:desistiu]", "");
                }, "", null, 0, 0, false);

            }
        }
        private void ResetAposta(EmitirSeninhaReq Req)
        {
 
            
            if (Super6Act != null)
            {
 
                // The activity's EmitirAposta starts a new bet.
                Super6Act.EmitirAposta();
            }
        }
 
        /// <summary>
        /// Prints each detail's slip script in turn and logs the result. On failure it offers a
        /// retry, logged as a reprint, or giving up.
        /// </summary>
        private static async Task Imprimir(GActivity act, EmitirSeninhaResp rs,bool reimprimindo, string motivo)
        {
            string lmen = (reimprimindo ? "Reimpressão" : "Impressão") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            
            try
            {
                GToast.Show("Imprimindo...", true);

                foreach (var l in rs.Detalhes)
                {

                    // Cut values depend on the draw. Details with the first detail's ExtracaoId
                    // get -1 on top and the rest get 1; details with the last detail's ExtracaoId
                    // get -1 at the bottom and the rest get 0.
                    int cortarcima = l.ExtracaoId == rs.Detalhes.First().ExtracaoId ? -1 : 1;
                    int cortarbaixo = l.ExtracaoId == rs.Detalhes.Last().ExtracaoId ? -1 : 0;

                    await GPrinter.Criar("").Imprimir(l.Slip.Script,false, reimprimindo, cortarcima, cortarbaixo);
                }


                Aposta.EnviarLog(rs, lmen + " [fin:ok]", "");

                act.HideProgressDialog();
            }
            catch (Exception ex)
            {

                Aposta.EnviarLog(rs, lmen + " [err:erro imp]", "");

                act.HideProgressDialog();

                Utils.Nada(ex);

                GDialog.ShowOptions(act, "Erro Imprimindo", "Sorte Certa", "Repetir", async () =>
                {
                    act.ShowProgressDialog("Imprimindo a Aposta", true);
                    await Imprimir(act, rs, true, motivo);

                }, "Desistir", () =>
                {
                    Aposta.EnviarLog(rs, lmen + " [fin:desistiu]", "");
                }, "", null, 0, 0, false);

            }
        }
    }
}
