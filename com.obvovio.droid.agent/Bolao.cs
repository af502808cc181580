/*
 * Builds the pool-bet (bolão) entry flow as a chain of Android dialogs and sends the bet to the
 * server. Show opens the main dialog, where each pool event gets an editable score. Its finalize
 * button opens the summary dialog in SolicitarConfirmacaox. Confirming there leads to
 * EnviarRequisicao, which builds the request and checks it against the hash of the last bolão
 * sent, and then to EnviarRequisicaoCore, which posts it, stores the response and hash, and routes
 * the slip to printing or sharing. The methods share static state: the current main dialog, a
 * per-pool draft cache, a list of send-failure logs, and the busy flags InformarValorOcupado and
 * Aposta.Ocupado.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.Impressora;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// Has only static members, so the dialogs, caches and flags below are shared by every pool
    /// shown during the process's life.
    /// </summary>
    public class Bolao
    {
        private static BelroVan.Pcl.Dto.EmitirRascunhoBolaoReq lastm;
        /// <summary>
        /// The main dialog opened most recently. Show dismisses the previous one before opening
        /// another, and ResetAposta dismisses it once a bet is sent or abandoned.
        /// </summary>
        private static GDialog lastgdbilhete = null;
        /// <summary>
        /// When recup is given, the client reference and the saved scores are filled in and the
        /// finalize button is clicked at the end, so the summary opens straight away with the
        /// recovered bet.
        /// </summary>
        public static void Show(EmitirBolaoAct act, BelroVan.Pcl.Dto.BolaoWorkForce bol, RecuperarApostaRespDetalhe recup = null)
        {
            string ret = "a";
            try
            {
                if (lastgdbilhete != null)
                {
                    // A failure while dismissing the old dialog is ignored so that the new one
                    // still opens.
                    try {lastgdbilhete.Dismiss(); }catch(Exception ex) {}
                }
                ret = "b";
                GDialog gd = new GDialog(act);
                lastgdbilhete = gd;
                View v = act.LayoutInflater.Inflate(Resource.Layout.emitirbolao_page, null);
                LinearLayout ll_cliente = v.FindViewById<LinearLayout>(Resource.Id.ll_cliente);
                TextView tv_cliente = v.FindViewById<TextView>(Resource.Id.tv_cliente);
                tv_cliente.Text = "";
                FrameLayout FrameLayoutPlacarTodos00 = v.FindViewById<FrameLayout>(Resource.Id.FrameLayoutPlacarTodos00);
                FrameLayout FrameLayoutPlacarTodos10 = v.FindViewById<FrameLayout>(Resource.Id.FrameLayoutPlacarTodos10);
                FrameLayout FrameLayoutPlacarTodos01 = v.FindViewById<FrameLayout>(Resource.Id.FrameLayoutPlacarTodos01);
                FrameLayout FrameLayoutPlacarTodos11 = v.FindViewById<FrameLayout>(Resource.Id.FrameLayoutPlacarTodos11);
                TextView tv_valor = v.FindViewById<TextView>(Resource.Id.tv_valor);
                // The "n2" format gives two decimals with the current culture's group and decimal
                // separators.
                tv_valor.Text = bol.VlB.ToString("n2");
                ImageView iv_apostas_rascunho = v.FindViewById<ImageView>(Resource.Id.iv_apostasrascunho);
                ImageView iv_detalhes = v.FindViewById<ImageView>(Resource.Id.iv_detalhes);
                ImageView iv_voltar = v.FindViewById<ImageView>(Resource.Id.iv_voltar);
                ImageView ivfinalizarW = v.FindViewById<ImageView>(Resource.Id.iv_finalizarW);
                ListView lv_eventos = v.FindViewById<ListView>(Resource.Id.lv_eventos_bolao);
                EmitirBolaoEventosAdp evtadp = null;
                 
                // A tap anywhere on the page acts as the finalize button, but only while that
                // button is visible.
                v.Click += delegate { if (ivfinalizarW.Visibility == ViewStates.Visible) ivfinalizarW.PerformClick(); };
                // The current client text is passed as the starting value, and the callback writes
                // the chosen value back into the label.
                ll_cliente.Click += delegate { Utils.InformarCliente(x => { tv_cliente.Text = x; }, act, tv_cliente.Text); };
                // evtadp is assigned further down. These handlers only run after Show returns, so
                // by then they see the adapter, if one was assigned.
                FrameLayoutPlacarTodos00.Click += delegate { evtadp?.SetPlacarTodos(0, 0); };
                FrameLayoutPlacarTodos10.Click += delegate { evtadp?.SetPlacarTodos(1, 0); };
                FrameLayoutPlacarTodos01.Click += delegate { evtadp?.SetPlacarTodos(0, 1); };
                FrameLayoutPlacarTodos11.Click += delegate { evtadp?.SetPlacarTodos(1, 1); };
                iv_apostas_rascunho.Click += delegate
                                {
                                    // Answering OK requests the draft for this pool's id, using
                                    // EmitirBolaoAct.Currentx rather than act.
                                    // SolicitarImpressaoRascunho catches its own errors, so the
                                    // returned task is not awaited.
                                    GDialog.ShowOptions("Imprimir rascunho de bolão", "Bolão " + bol.No, "OK", () => { SolicitarImpressaoRascunho(EmitirBolaoAct.Currentx, bol.Bi); }, "NÃO", () => { });
                                };
                iv_detalhes.Click += async delegate
                                                      {
                                                          await ShowDetalhes(bol, act);
                                                      }                ;
                // The back button here only resets every score to 0-0 and does not close the
                // dialog.
                iv_voltar.Click += delegate { evtadp?.SetPlacarTodos(0, 0); };
                ivfinalizarW.Click += delegate
                                      {
                                          try
                                          {
                                            Bolao.SolicitarConfirmacaox(act, bol, evtadp, tv_cliente, BelroVan.Pcl.Dto.Aposta.ENOrigem.AM);
                                          }
                                          catch (Exception ex)
                                          {
                                              GDialog.ShowErrorx(ex, "Falha Enviando Bolão", "", false);
                                          }
                                      };

                ret = "d";
                // With no event list the message is shown, but the dialog is still built and
                // opened without an adapter.
                if (bol.Evs == null)
                {
                    GDialog.ShowMessage(act, "Nenhum Evento", "", "OK");
                }
                else
                {

                    // The JSON round trip turns bol.Evs into new BolaoEventoWorkForceAux objects,
                    // so Aposta can be attached without changing the pool's own event list.
                    List<BolaoEventoWorkForceAux> ls = Utils.DeserializeFromString<List<BolaoEventoWorkForceAux>>(Utils.SerializeToString(bol.Evs, Newtonsoft.Json.Formatting.None));
                    // Each event starts with its own bet record, keyed by EI and scored 0-0.
                    foreach (BolaoEventoWorkForceAux ev in ls)
                    {
                        ev.Aposta = new EmitirBolaoEvento();
                        ev.Aposta.EventoId = ev.EI;
                        ev.Aposta.PlacarCasa = 0;
                        ev.Aposta.PlacarFora = 0;
                    }
                    // The adapter gets the four set-all-scores frames, the same ones whose click
                    // handlers above call SetPlacarTodos.
                    evtadp = new EmitirBolaoEventosAdp(FrameLayoutPlacarTodos00, FrameLayoutPlacarTodos10, FrameLayoutPlacarTodos01, FrameLayoutPlacarTodos11);
                    evtadp.Itens = ls;
                    lv_eventos.Adapter = evtadp;
                    evtadp.NotifyDataSetChanged();
                    // Recovered scores are matched to events by EventoId == EI. For example, if
                    // the saved bet holds 5:2-1 and 9:1-0 and the list has events 5 and 7, event 5
                    // becomes 2-1, event 7 stays 0-0 and entry 9 is ignored.
                    if(recup!=null)
                    {
                        tv_cliente.Text = recup.Bolao.Referencia;
                        foreach(var bers in recup.Bolao.Eventos)
                        {
                            var ev = ls.FirstOrDefault(x => x.EI == bers.EventoId);

                            if (ev != null)
                            {
                                ev.Aposta.PlacarCasa = bers.PlacarCasa;
                                ev.Aposta.PlacarFora = bers.PlacarFora;
                            }
                        }
                        // A second refresh is needed because the scores changed after the first
                        // one.
                        evtadp.NotifyDataSetChanged();
                    }
                }


                ret = "g";
                gd.SetContentView(v);
                gd.SetCanceledOnTouchOutside(true);
                gd.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(98), Utils.PxHeightTela(90));


                if (recup != null)
                {
                    // This runs after Show, so the summary opens on top of the main dialog and
                    // already holds the recovered scores.
                    ivfinalizarW.PerformClick();
                }
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(ex, "Erro", "", false);
            }
        }



        /// <summary>
        /// Shows a progress dialog on the top activity, fetches the pool's detail lines with a GET,
        /// hides the progress dialog and opens them in a popup. On any failure the progress dialog
        /// is hidden and an error is shown.
        /// </summary>
        public static async Task ShowDetalhes(BelroVan.Pcl.Dto.BolaoWorkForce b, GActivity act)
        {
            try
            {
                if (Contexto.TopActivity != null)
                {
                    Contexto.TopActivity.ShowProgressDialog("Carregando Detalhes do Bolão", true);
                }

                var dt = await Contexto.Ctx.RestClient.Get<List<string>>("api/v1/root/Bolao/detalhes/" + b.Bi.ToString() + "/1", true);

                if (Contexto.TopActivity != null)
                {
                    Contexto.TopActivity.HideProgressDialog();
                }

                // The pool status goes along so the popup can decide whether printing is offered.
                ShowPopupDetalhe(act, "Detalhes do Bolão", dt, b.Bi, b.St);
            }
            catch (Exception ex)
            {
                if (Contexto.TopActivity != null)
                {
                    Contexto.TopActivity.HideProgressDialog();
                }

                GDialog.ShowErrorx(ex, "Erro Buscando Detalhes do Bolão", "", false);
            }
        }




        /// <summary>
        /// Lists each detail line as one row and offers Print and Close buttons. Nothing is awaited
        /// in the body itself; only the Print handler is asynchronous.
        /// </summary>
        private static async void ShowPopupDetalhe(GActivity act, string titulo, List<string> ls, long blid, BelroVan.Pcl.Dto.Bolao.ENStatus st)
        {


            GDialog gd = new GDialog(act);
            View v = act.LayoutInflater.Inflate(Resource.Layout.emitirbolaoinfo_page, null);
            TextView tv_titulo = v.FindViewById<TextView>(Resource.Id.tv_titulo);
            ListView lvitens = (ListView)v.FindViewById(Resource.Id.lv_itens_number);
            lvitens.Adapter = new ArrayAdapter<string>(act, Resource.Layout.lgx, ls.ToArray());
            Button btmimprimir = v.FindViewById<Button>(Resource.Id.btm_imprimir);
            Button btmfechar = v.FindViewById<Button>(Resource.Id.btm_sair);
            // The Print button appears only when the pool status is Finalizado. In any other
            // status it is Gone and takes no space.
            btmimprimir.Visibility = Utils.ViewStateTrueVisibleFalseGone(st == BelroVan.Pcl.Dto.Bolao.ENStatus.Finalizado);
            tv_titulo.Text = titulo;
            // Printing here posts to the "placar" endpoint and prints the slip it returns. Unlike
            // the draft path, the result is not cached, so every tap calls the server again.
            btmimprimir.Click += async delegate
            {
                try
                {
                    act.ShowProgressDialog("", true);
                    var Req = new EmitirRascunhoBolaoReq();
                    Req.BolaoId = blid;
                    Req.AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                    Req.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                    Req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
                    var s = await Contexto.Ctx.RestClient.Post<EmitirRascunhoBolaoReq, BelroVan.Pcl.Dto.Slip>("api/v1/root/Bolao/placar", Req);
                    
                    await Imprimir(act, s, false);
                    act.HideProgressDialog();
                }
                catch (Exception ex)
                {
                    act.HideProgressDialog();
                    GDialog.ShowErrorx(act, ex, "Erro Imprimindo Bolão", "", false);
                }
            };

            btmfechar.Click += delegate
            {
                gd.Dismiss();
            };

            gd.SetContentView(v);
            gd.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(90), Utils.PxHeightTela(80));
        }


        /// <summary>
        /// Draft slips keyed by pool id. Once a draft has been fetched, later requests for the same
        /// pool reprint it without going online. Nothing in this class removes an entry.
        /// </summary>
        private static Dictionary<long, BelroVan.Pcl.Dto.Slip> rascunhos = new Dictionary<long, BelroVan.Pcl.Dto.Slip>();
        /// <summary>
        /// Prints the draft for a pool. A cached draft is printed straight away; otherwise the
        /// network is checked, the draft is requested from the server, cached and printed.
        /// </summary>
        private static async Task SolicitarImpressaoRascunho(GActivity act, long blid)
        {

            try
            {
                // The cached path skips the progress dialog and the online check but still hides
                // any progress dialog, just as the server path does.
                if (rascunhos.ContainsKey(blid))
                {
                    await Imprimir(act, rascunhos[blid], false);
                    act.HideProgressDialog();
                    return;
                }

                act.ShowProgressDialog("Solicitando Rascunho Ao Servidor", true);
                GToast.Show("Testando Internet...", true);
                
                // Throwing here sends control to the catch, which hides the progress dialog and
                // shows the error before any request is made.
                if (Utils.isOnline() == false)
                {
                    throw new Exception("Internet Disponível?");
                }



                var Req = new EmitirRascunhoBolaoReq();
                Req.BolaoId = blid;
                Req.AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
                var s = await Contexto.Ctx.RestClient.Post<EmitirRascunhoBolaoReq, BelroVan.Pcl.Dto.Slip>("api/v1/root/Bolao/rascunho", Req);
                // The draft is cached only after a successful response, so a failed request leaves
                // nothing stored and the next tap asks the server again.
                rascunhos.Add(blid, s);

                await Imprimir(act, s, false);
                act.HideProgressDialog();
            }
            catch (Exception ex)
            {
                act.HideProgressDialog();
         
                GDialog.ShowErrorx(ex, "Erro Reimpressão de Aposta", "", false);
            }
        }


        /// <summary>
        /// Prints a slip script on a printer from GPrinter.Criar. On failure the agent may retry,
        /// which shows progress and calls itself again with reimprimindo true; choosing Desistir
        /// does nothing. Unlike the private overload, this one writes no log.
        /// </summary>
        public static async System.Threading.Tasks.Task Imprimir(GActivity act, BelroVan.Pcl.Dto.Slip s, bool reimprimindo)
        {
            try
            {

                GToast.Show("Imprimindo...", true);
                await GPrinter.Criar("").Imprimir(s.Script, false, reimprimindo);
                act.HideProgressDialog();
            }
            catch (Exception ex)
            {
                act.HideProgressDialog();
                Utils.Nada(ex);
                GDialog.ShowOptions(act, "Erro Imprimindo", "Banca Demo", "Repetir",
                    async () =>
                    {
                        act.ShowProgressDialog("Imprimindo", true);
                        await Imprimir(act, s, true);
                    }, "Desistir", () =>
                    {
                    });
            }
        }
        /// <summary>
        /// Blocks a second summary dialog from opening on repeated taps. It is cleared by the
        /// dialog's DismissEvent, or when opening the dialog fails.
        /// </summary>
        private static bool InformarValorOcupado = false;
        /// <summary>
        /// Returns at once while a bet is being sent (Aposta.Ocupado) or while a summary dialog is
        /// already open. Otherwise it opens the summary and sets InformarValorOcupado until the
        /// dialog closes.
        /// </summary>
        public static void SolicitarConfirmacaox(EmitirBolaoAct act, BelroVan.Pcl.Dto.BolaoWorkForce rif, EmitirBolaoEventosAdp evtadp, TextView tvcliente, BelroVan.Pcl.Dto.Aposta.ENOrigem orig)
        {
            if (Aposta.Ocupado == true)
            {
                return;
            }

            if (InformarValorOcupado == true)
            {
                return;
            }

            InformarValorOcupado = true;
            // Records the last step reached, and the error title shows it. For example, if
            // inflating the layout fails, the title reads "Erro:a1".
            string ret = "a";
            try
            {
                GDialog gd2 = new GDialog(act);
                ret = "a1";
                View v2 = act.LayoutInflater.Inflate(Resource.Layout.emitirbolaoresumo_page, null);
                LinearLayout ll_cliente = v2.FindViewById<LinearLayout>(Resource.Id.ll_cliente);
                TextView tv_cliente2 = v2.FindViewById<TextView>(Resource.Id.tv_cliente);
                tv_cliente2.Text = tvcliente.Text;
                TextView tv_valor = v2.FindViewById<TextView>(Resource.Id.tv_valor);
                ImageView iv_voltar = v2.FindViewById<ImageView>(Resource.Id.iv_voltar);
                ImageView iv_finalizar = v2.FindViewById<ImageView>(Resource.Id.iv_finalizar);
                ListView lv_eventos = v2.FindViewById<ListView>(Resource.Id.lv_eventos_bolao);

                ll_cliente.Click += delegate
                        {
                            // A client chosen in the summary is also written to the main dialog's
                            // label, so both stay the same after the summary closes.
                            Utils.InformarCliente(x => { tv_cliente2.Text = x; tvcliente.Text = x; }, act, tv_cliente2.Text);
                        };

                iv_voltar.Click += delegate
                    {
                        gd2.Dismiss();
                    };

                // The summary is dismissed first, which clears InformarValorOcupado through
                // DismissEvent. Aposta.SolicitarConfirmacaox then asks how to deliver the slip for
                // a BO bet.
                iv_finalizar.Click += delegate
                    {
                        gd2.Dismiss();
                        Aposta.SolicitarConfirmacaox(BelroVan.Pcl.Dto.TipoAposta.ENTipo.BO, act, "", 0, 0, async delegate (ConfigConfirmacaoAposta c)
                        {
                            // The request is built from evtadp.Itens, the main adapter's live
                            // items, not from the copy shown in the summary, and the client text
                            // is taken from the summary label.
                            await EnviarRequisicao(act, c, orig, tv_cliente2.Text, rif, evtadp.Itens, false);

                        }, "Enviando a Aposta");
                    };






                tv_valor.Text = rif.VlB.ToString("n2");
                EmitirBolaoEventosAdp evtaday = new EmitirBolaoEventosAdp();
                // The summary adapter gets the list returned by Utils.Clone rather than the main
                // adapter's list object.
                evtaday.Itens = Utils.Clone<List<BolaoEventoWorkForceAux>>(evtadp.Itens);
                lv_eventos.Adapter = evtaday;
                evtaday.NotifyDataSetChanged();

                ret = "a7";
                // The handler is attached before Show, so every way of closing the dialog clears
                // the flag: back, finalize or a touch outside.
                gd2.DismissEvent += delegate
                    {
                        InformarValorOcupado = false;
                    };


                gd2.SetContentView(v2);
                gd2.SetCanceledOnTouchOutside(true);
                gd2.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(95), -1);
                // After Show, the window is set to wrap its content, which replaces the -1 height
                // passed to Show.
                gd2.Window.SetLayout(WindowManagerLayoutParams.WrapContent, WindowManagerLayoutParams.WrapContent);
                iv_voltar.RequestFocus();

                act.HideKeyBoard(tvcliente);
                ret = "99";

            }
            catch (Exception ex)
            {
                InformarValorOcupado = false;
                GDialog.ShowErrorx(act, ex, "Erro:" + ret, "", false);
            }
        }



        /// <summary>
        /// Builds an EmitirBolaoReq from the pool and the chosen delivery, tests the printer when
        /// printing, rejects a reference containing "..." and checks for a repeat of the last bet
        /// before handing over to EnviarRequisicaoCore. Any exception clears Aposta.Ocupado, hides
        /// progress and shows an error.
        /// </summary>
        public static async Task EnviarRequisicao(GActivity act, ConfigConfirmacaoAposta cfgconf, BelroVan.Pcl.Dto.Aposta.ENOrigem orig, String refe, BelroVan.Pcl.Dto.BolaoWorkForce bol, List<BolaoEventoWorkForceAux> sels, bool apostaigualautorizada)
        {
            try
            {

                var Req = new EmitirBolaoReq();
                Req.Origem = orig;

                if (Contexto.Ctx.ModoOperacao == BelroVan.Pcl.Dto.ENModoOperacao.Treinamento)
                {
                    GToast.Show("Aposta Em MODO TREINAMENTO", false);
                }
                if (cfgconf.DestinoSlip == BelroVan.Pcl.Dto.Aposta.ENDestinoSlip.Impressao)
                {

                    GToast.Show("Testando Impressora...", true);
                    // If the printer connection test throws, the catch ends the send before any
                    // request is built.
                    await GPrinter.Criar("").TesteConexaoz();

                    Req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
                }
                else
                {
                    // A non-printing delivery requests no printer model.
                    Req.ModeloImpressora = ENModelo.Nenhuma;
                }

                Req.Localizacao = Utils.CriarLocalizacao();
                Req.ClienteId = Convert.ToInt32(0);
                Req.AgenciaId = Contexto.Ctx.AuthResp.ConfigsAgente.Agencia.AgenciaId;
                Req.AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.Observacao = "";
                Req.ModoOperacao = Contexto.Ctx.ModoOperacao;
                Req.TipoApostaId = BelroVan.Pcl.Dto.TipoAposta.ENTipo.BO;
                Req.DestinoSlip = cfgconf.DestinoSlip;
                Req.Referencia = refe;
                // Every amount is the pool price, with commission and repasse at zero. For
                // example, VlB 10.00 gives VlRecebido, VlApostaBruta and VlApostaLiquida of 10.00
                // each.
                Req.VlRecebido = bol.VlB;
                Req.FinalizadoraId = BelroVan.Pcl.Dto.Finalizadora.FinalizadoraIdEspecie;
                Req.QtJogo = Convert.ToUInt16(1);
                Req.VlApostaBruta = Req.VlRecebido;
                Req.VlComissaoColocacao = 0;
                Req.VlRepasse = 0;
                Req.VlApostaLiquida = Req.VlApostaBruta;
                Req.VlPremioMaximo = 0;
                Req.TxPremioCotado = 0;
                Req.VlPremioCotado = 0;
                Req.BolaoId = bol.Bi;
                Req.Eventos = new List<BelroVan.Pcl.Dto.EmitirBolaoEvento>();
                

                // Events are added in list order and are the same Aposta objects the main adapter
                // edits.
                foreach (var dd in sels)
                {
                    Req.Eventos.Add(dd.Aposta);
                }

                Req.Telefone = cfgconf.NumeroTelefone;
                Req.Processamento = cfgconf.GetProcessamento();
                Req.VersaoJogo = "1";
                if(Req.Referencia.Contains("..."))
                {
                    throw new Exception("Tipo de Aposta Não Permite Gravação de Perfil.\nRetire as reticências do nome do cliente");
                }
                // The hash is compared with the one saved under "hashultimabo" after the last
                // successful bolão send.
                var hashaposta = Req.GetMD5DuplicidadeHash();

                // A repeat that has not been authorized frees the busy flag and progress, then
                // asks the agent. Confirming rebuilds the request with apostaigualautorizada true.
                // That call reaches the same hash, because "#igualaut#" is appended only after the
                // hash is computed, and it then tags Processamento. Declining does nothing.
                if (Contexto.Ctx.ConfigApp.Load("hashultimabo", "", true) == hashaposta)
                {
                    if (apostaigualautorizada)
                    {
                        Req.Processamento += "#igualaut#";
                    }
                    else
                    {

                        Aposta.Ocupado = false;
                        act.HideProgressDialog();
                        Aposta.SolicitarConfirmacaoApostaIgual(act, async delegate (int c)
                        {
                            // The retry runs on Contexto.TopActivity rather than act.
                            await EnviarRequisicao(Contexto.TopActivity, cfgconf, orig, refe, bol, sels, true);
                        }, async delegate (int c)
                        {
                        });

                        return;
                    }
                }



                if (Contexto.Ctx.ModoOperacao == BelroVan.Pcl.Dto.ENModoOperacao.Treinamento)
                {
                    GToast.Show("Aposta Em MODO TREINAMENTO", false);
                }
                // The last document type is cleared before sending and set to "bo" only after the
                // server accepts the bet.
                Contexto.Ctx.SaveTpUltDoc("");
                // Nsu2 is stamped once per bet. Retries in EnviarRequisicaoCore reuse this same
                // Req, so they carry the same Nsu2.
                Req.Nsu2 = Contexto.Ctx.GetNsuNow();
                // Log entries are added only after a failed attempt, so a bet sent on its first
                // try never sends this log.
                logsenvio.Clear();
                await EnviarRequisicaoCore(act, cfgconf, orig, refe, bol, sels, apostaigualautorizada, hashaposta, Req, true);
            }
            catch (Exception ex)
            {
                act.HideProgressDialog();
                Aposta.Ocupado = false;

                GDialog.ShowErrorx(act, ex, "Falha Enviando a Aposta", "", false);
            }
        }

        /// <summary>
        /// Messages about failed and repeated attempts for the current bet. The list is cleared
        /// when a new bet is sent and uploaded once the bet succeeds or is abandoned.
        /// </summary>
        static List<string> logsenvio = new List<string>();
        /// <summary>
        /// Uploads the entries newest first: [error, retry, ok] is sent as ok, retry, error. With
        /// no response the entries go to bet id 0, otherwise to the new ApostaId; the list itself
        /// is left as it is.
        /// </summary>
        private static void EnviarLogsEnvio(BelroVan.Pcl.Dto.EmitirBolaoReq Req, EmitirBolaoResp resp)
        {

            for (var qw = logsenvio.Count - 1; qw >= 0; qw--)
            {
                if (resp == null)
                {
                    Aposta.EnviarLog(0, logsenvio[qw], Req.Nsu2);
                }
                else
                {
                    Aposta.EnviarLog(resp.ApostaId, logsenvio[qw], Req.Nsu2);
                }
            }
        }


        /// <summary>
        /// Posts the request. Failures offer a retry with the same Req, and a success saves the
        /// response and hash, closes the main dialog and sends the slip. Every call in this class
        /// passes retry true, so the progress dialog is always shown.
        /// </summary>
        public static async Task EnviarRequisicaoCore(GActivity act, ConfigConfirmacaoAposta cfgconf, BelroVan.Pcl.Dto.Aposta.ENOrigem orig, String refe, BelroVan.Pcl.Dto.BolaoWorkForce bol, List<BolaoEventoWorkForceAux> sels, bool apostaigualautorizada, string hashaposta, BelroVan.Pcl.Dto.EmitirBolaoReq Req, bool retry)
        {
            bool enviada = false;
            try
            {
                if (retry)
                {
                    act.ShowProgressDialog("Enviando a Aposta", true);
                }

                // This note is written only when an earlier attempt for this bet failed.
                if (logsenvio.Count > 0)
                {
                    logsenvio.Add("Nova tentativa de envio da aposta para o servidor");
                }





                var Resp = await Contexto.Ctx.RestClient.Post<EmitirBolaoReq, EmitirBolaoResp>("api/v1/root/aposta/emitir/Bolao", Req);
                // The busy flag is released as soon as the server answers, even if the answer is a
                // server message.
                Aposta.Ocupado = false;

                if (logsenvio.Count > 0)
                {
                    logsenvio.Add("Resposta do servidor agora chegou no tablet ok");
                    EnviarLogsEnvio(Req, Resp);
                }

                // For an authorized repeat, a note goes to both the new bet and the previous one.
                // The previous one is read from "ultimaboresp" before that key is overwritten
                // below. A failure here only shows a toast.
                if (apostaigualautorizada)
                {
                    try
                    {
                        Aposta.EnviarLog(Resp.ApostaId, "Aposta igual a anterior confirmada p/agente [igualant:sim]", "");
                        var respost = Utils.DeserializeFromString<EmitirBolaoResp>(Contexto.Ctx.ConfigApp.Load("ultimaboresp", null, true));
                        Aposta.EnviarLog(respost.ApostaId, "Aposta igual a posterior confirmada p/agente [igualpost:sim]", "");
                    }
                    catch (Exception ex)
                    {
                        GToast.Show(ex, "Logando Igual Autorizada");
                    }
                }


                // A server message is shown as an alert and the method returns before the
                // response, hash or document type are saved, and before the main dialog is closed.
                if (Resp.MensagemServidor.Length > 0)
                {
                    act.HideProgressDialog();
                    GDialog.ShowOptions(Resp.MensagemServidor,
                    "ALERTA", "OK", () =>
                    {

                    }, "", null, "", null);
                    
                    return;
                }
                // From here on the server has accepted the bet, so a later exception, for example
                // during output, only shows a toast and offers no resend.
                enviada = true;
                Contexto.Ctx.ConfigApp.Save("ultimaboresp", Utils.SerializeToString(Resp, Newtonsoft.Json.Formatting.None), true);
                Contexto.Ctx.SaveTpUltDoc("bo");
                // This saved hash is what EnviarRequisicao compares against to spot a repeated
                // bet.
                Contexto.Ctx.ConfigApp.Save("hashultimabo", hashaposta, true);
                var loc = "Localizador:" + Utils.GetMascaraLocalizador(Resp.Localizador);
                GToast.Show("Aposta: " + loc + System.Environment.NewLine + "Sld Disp:" + Resp.SaldoLimite.ToString("n2"), true);
                // The main dialog closes before the slip is printed or shared.
                ResetAposta();
                await DirecionarSlip(act, Resp, false, "");
                act.HideProgressDialog();
                Aposta.TratarRetornoProcessamento(Resp);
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

                // Entries build up across retries, each with the exception message and stack
                // trace.
                logsenvio.Add("Houve um erro enviando a aposta para os nosso servidores." + ex.Message + " " + ex.StackTrace.ToString());
                
                act.HideProgressDialog();
                Aposta.Ocupado = false;

                // Repetir resends the same Req, which keeps its Nsu2 and hash. Desistir uploads
                // any logs against bet id 0 and closes the main dialog.
                GDialog.ShowOptions(act, "Houve um erro enviando a aposta para os nosso servidores." + System.Environment.NewLine + System.Environment.NewLine + ex.Message, "Atenção!!!", "Repetir", async delegate
                {
                    await EnviarRequisicaoCore(act, cfgconf, orig, refe, bol, sels, apostaigualautorizada, hashaposta, Req, true);
                }, "Desistir\nExcluir Jogo", delegate
                {
                    if (logsenvio.Count > 0)
                    {
                        logsenvio.Add("Usuario desistiu de enviar aposta ao servidor[cancnsu:ok]");
                        EnviarLogsEnvio(Req, null);
                    }
                    ResetAposta();
                });
            }
        }










        /// <summary>
        /// Picks the output by the response's DestinoSlip: print, share an image or share a link.
        /// Any other destination produces no output. Every output is requested with an empty
        /// motivo.
        /// </summary>
        public static async Task DirecionarSlip(GActivity act, EmitirBolaoResp rs, bool reimprimindo, string motivo)
        {
            if (rs.DestinoSlip == BelroVan.Pcl.Dto.Aposta.ENDestinoSlip.Impressao)
            {
                await Imprimir(act, rs.ApostaId, rs.Slip, reimprimindo, "");
            }
            else if (rs.DestinoSlip == BelroVan.Pcl.Dto.Aposta.ENDestinoSlip.CompartilhamentoImagem)
            {
                await CompartilharImagem(act, rs, reimprimindo, "");
            }
            else if (rs.DestinoSlip == BelroVan.Pcl.Dto.Aposta.ENDestinoSlip.CompartilhamentoLink)
            {
                // The link is shared with "Bolão" and the response's query URL as text.
                await Aposta.CompartilharLinkx(act, new List<long>() { rs.ApostaId }, "Bolão\n" + rs.UrlConsulta + "\n\n", reimprimindo, "");
            }
        }






        /// <summary>
        /// Logs the share attempt, shares the bet's PNG resource and logs the result. On failure it
        /// logs the error and offers a retry, which calls itself with reimprimindo true; choosing
        /// Desistir is logged too.
        /// </summary>
        private static async Task CompartilharImagem(GActivity act, BelroVan.Pcl.Dto.EmitirBolaoResp rs, bool reimprimindo, string motivo)
        {
            // For example, reimprimindo true with an empty motivo gives "Recompartilhamento", and
            // false with motivo "x" gives "Compartilhamento [mot:x]".
            string prefaex = (reimprimindo ? "Recompartilhamento" : "Compartilhamento") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {
                GToast.Show("Baixando imagens...", true);
                Aposta.EnviarLog(rs.ApostaId, prefaex + " [selecionou compartilhar imagem]", "");

                var caminhos = new Dictionary<string, string>();
                // The map holds one entry: the bet id as key and its PNG resource path as value.
                caminhos.Add(rs.ApostaId.ToString(), string.Format("api/v1/resources/apostas/{0}/png", rs.ApostaId));

                await Utils.ShareImagesx(act, caminhos, "Apostas", "");
                Aposta.EnviarLog(rs.ApostaId, prefaex + " [fin:ok]", "");

                act.HideProgressDialog();

            }
            catch (Exception ex)
            {
                Aposta.EnviarLog(rs.ApostaId, prefaex + " [err:erro compartilhando]", "");

                act.HideProgressDialog();
                Utils.Nada(ex);

                GDialog.ShowOptions(act, "Erro Compartilhando Aposta",
                    "Banca Demo",
                    "Repetir",
                    async () =>
                    {
                        act.ShowProgressDialog("Compartilhando a Aposta", true);
                        await CompartilharImagem(act, rs, true, motivo);
                    }, "Desistir", () =>
                    {
                        Aposta.EnviarLog(rs.ApostaId, prefaex + " [fin:desistiu]", "");
                    });
            }
        }






        /// <summary>
        /// The field is not cleared after Dismiss, so a later Show dismisses the same dialog again
        /// inside its own try/catch.
        /// </summary>
        private static void ResetAposta()
        {
            if (lastgdbilhete != null)
            {
                lastgdbilhete.Dismiss();
            }
        }




        /// <summary>
        /// Prints a bet's slip and logs the outcome against the bet id. A retry after failure calls
        /// itself with reimprimindo true, so the log prefix changes from "Impressão" to
        /// "Reimpressão".
        /// </summary>
        private static async Task Imprimir(GActivity act, long id, BelroVan.Pcl.Dto.Slip s, bool reimprimindo, string motivo)
        {
            // For example, with reimprimindo false and motivo "" the prefix is "Impressão", and
            // with motivo "x" it is "Impressão [mot:x]".
            string prefaex = (reimprimindo ? "Reimpressão" : "Impressão") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {

                GToast.Show("Imprimindo...", true);
                await GPrinter.Criar("").Imprimir(s.Script, false, reimprimindo);
                Aposta.EnviarLog(id, prefaex + " [fin:ok]", "");
                act.HideProgressDialog();
            }
            catch (Exception ex)
            {
                Aposta.EnviarLog(id, prefaex + " [err:erro imp]", "");
                act.HideProgressDialog();
                Utils.Nada(ex);
                GDialog.ShowOptions("Erro Imprimindo","",
                    "Repetir",
                    async () =>
                    {
                        act.ShowProgressDialog("Imprimindo Bolão", true);
                        await Imprimir(act, id, s, true, motivo);
                    }, "Desistir", () =>
                    {
                        Aposta.EnviarLog(id, prefaex + " [fin:desistiu]", "");
                    });
            }
        }
    }
}
