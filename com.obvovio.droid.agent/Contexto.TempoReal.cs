/*
 * Keeps the in-memory event list (Eventos) and its odds in step with the server, and routes pushed
 * GMsg messages to the right handler. Odds are merged per event into a first-market list (OsPM) or
 * another list (OsAV). Unknown events are fetched over REST. Most pushed messages are decoded on
 * the calling thread and applied on the UI thread through MainActivity.RunOnUiThread, then the
 * events adapter of EmitirRalroZaAct.Currentx is refreshed or notified. State shared across calls
 * includes Eventos, the Alive timestamp map with lastalive, and the cache timestamps behind the
 * third-party product and raffle-number downloads. The raffle-number list is also persisted in
 * ConfigApp under "retRifaJBNumero".
 */
using System;
using System.IO;
using System.Collections.Generic;
using Android.Content;
using Android.Widget;
using System.Threading.Tasks;
using Newtonsoft.Json;
using System.Linq;
using Android.App;
using System.Threading;
using BelroVan.Pcl.Dto;
using Android;
using Newtonsoft.Json.Linq;
using static com.obvovio.droid.agent.EmitirRalroZaAct;
using static BelroVan.Pcl.Dto.EventoOdd;
using static BelroVan.Pcl.Dto.TabelaZoo;
using Android.OS;
using Android.Runtime;
using Javax.Net.Ssl;

namespace com.obvovio.droid.agent{
	public partial class Contexto{   
        #region API-Root Odd

        /// <summary>
        /// Merges incoming odds, keyed by event id, into events already in Eventos; odds for an
        /// event not in Eventos are silently dropped. Each odd is first re-rated and then upserted
        /// into OsPM or OsAV, creating the list on first use.
        /// </summary>
        public void ImportarOddsFromList(Dictionary<long, List<EventoOddRootWorkForce>> chegaramorigs)
        {
            try
            {
                String matchOdd = "Ajuste Cot";

                foreach (var ev in chegaramorigs)
                {
                    var ex = Eventos.FirstOrDefault(x => x.EI == ev.Key);
                    if (ex != null)
                    {
                        foreach (var odd in ev.Value)    //Percorre a odd nova
                        {
                            // Overwrites Co on the incoming object itself, so the caller's list
                            // also holds the adjusted rate and the stored odd never keeps the raw
                            // value.
                            odd.Co = GetTaxaCotacaoEventoAjustada(ex.MI, odd.Co, odd.MI);

                            // The market id alone chooses the list: MI 5 goes to OsPM, MI 10000 or
                            // above (e.g. 10001) goes to OsAV.
                            if (odd.MI < 10000) //Primeiro Mercado
                            {
                                if (ex.OsPM == null) ex.OsPM = new List<EventoOddRootWorkForce>();
                                // An odd is identified by the triple MI, Od and Fa. A match is
                                // replaced by the new instance rather than merged field by field,
                                // so values set on the old instance (such as StsM) are lost unless
                                // the new one carries them.
                                var idx = ex.OsPM.FindIndex(x => x.MI == odd.MI && x.Od == odd.Od && x.Fa == odd.Fa);
                                if (idx == -1)
                                {
                                    ex.OsPM.Add(odd);
                                }
                                else
                                {
                                    ex.OsPM[idx] = odd;
                                }
                            }
                            else
                            {
                                if (ex.OsAV == null) ex.OsAV = new List<EventoOddRootWorkForce>();
                                var idx = ex.OsAV.FindIndex(x => x.MI == odd.MI && x.Od == odd.Od && x.Fa == odd.Fa);
                                if (idx == -1)
                                {
                                    ex.OsAV.Add(odd);
                                }
                                else
                                {
                                    ex.OsAV[idx] = odd;
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Any exception ends the whole loop; events handled before it keep their updates
                // and the rest are skipped.
                GToast.Show("erro Down odds 05 " + e.Message, true);
            }
        }

        /// <summary>
        /// Collects only the ids missing from Eventos and downloads them with the progress dialog
        /// requested. No request is made when all are known. Repeated ids in evs are not removed,
        /// so a missing id can be sent more than once.
        /// </summary>
        public async Task AvaliarDownloadEventosAvulsos(List<long> evs)
        {
            try
            {
                var req = new EventosWorkForceReq();
                req.Eventos = new List<long>();
                foreach (var ev in evs)
                {
                    if (Eventos.FirstOrDefault(x => x.EI == ev) == null)
                    {
                        req.Eventos.Add(ev);
                    }
                }
                if (req.Eventos.Count > 0)
                {
                    await DownloadEventosAvulsos(req, true);
                }
            }
            catch (Exception e)
            {
                GToast.Show("erro Down Avu 01 " + e.Message, true);
            }
        }

        /// <summary>
        /// Shows either a named progress dialog on TopActivity or the generic Wait indicator, posts
        /// the request, closes the same kind of indicator, and imports the returned events. The
        /// show/hide choice is re-evaluated at each step from ampulheta and whether TopActivity is
        /// null.
        /// </summary>
        public async Task DownloadEventosAvulsos(EventosWorkForceReq req, bool ampulheta)
        {
            try
            {
                if (ampulheta && TopActivity != null)
                {
                    TopActivity.ShowProgressDialog("Carregando Eventos");
                }
                else
                {
                    Wait(true);
                }

                // The third argument and null are passed through to the shared RestClient
                // unchanged; the response's Eventos list is what gets imported.
                var evts = await Ctx.RestClient.Post<EventosWorkForceReq, EventosWorkForce>("api/v1/root/eventos/WorkForce", req, true, null);

                if (ampulheta && TopActivity != null)
                {
                    // The indicator is closed before the import, so a slow or failing import does
                    // not keep the dialog on screen.
                    TopActivity.HideProgressDialog();
                }
                else
                {
                    Wait(false);
                }

                ImportarEventosFromListw(evts.Eventos); //Os eventos vem somente com o primeiro mercado
            }
            catch (Exception e)
            {
                // Covers failures of both the POST and the import, so the indicator is always
                // dismissed before the error toast.
                if (ampulheta && TopActivity != null)
                {
                    TopActivity.HideProgressDialog();
                }
                else
                {
                    Wait(false);
                }
                GToast.Show("erro Down Avu 02 " + e.Message, true);
            }
        }

        #endregion

        #region GMsg Handler

        /// <summary>
        /// True only when the events screen is alive, its adapter exists and the adapter's Itens
        /// hold this event id. Callers use it to skip repainting for events not shown.
        /// </summary>
        private bool EventoInScreenz(long id)
        {
            return EmitirRalroZaAct.Currentx != null && EmitirRalroZaAct.Currentx.EventosAdp != null &&
                    EmitirRalroZaAct.Currentx.EventosAdp.Itens.FindIndex(x => x.EI == id) >= 0;
        }

        /// <summary>
        /// Same test as EventoInScreenz, but against the adapter's GrupoOddOdds by MercadoId.
        /// </summary>
        private bool MercadoInScreenz(int mercadoid)
        {
            return EmitirRalroZaAct.Currentx != null && EmitirRalroZaAct.Currentx.EventosAdp != null &&
                    EmitirRalroZaAct.Currentx.EventosAdp.GrupoOddOdds.FindIndex(x => x.MercadoId == mercadoid) >= 0;

        }

        /// <summary>
        /// Asks the adapter to rebuild its items with RefreshItensz. It is used when the set of
        /// events or odds may have changed (ImportarAtuEvt2, ImportarStatus2), whereas
        /// NotifyEventosz only redraws existing rows.
        /// </summary>
        public void RefreshEventosz()
        {
            try
            {
                if (EmitirRalroZaAct.Currentx != null && EmitirRalroZaAct.Currentx.EventosAdp != null) EmitirRalroZaAct.Currentx.EventosAdp.RefreshItensz();
            }
            catch (Exception e)
            {
                GToast.Show("Erro Refresh " + e.Message, true);
            }
        }

        /// <summary>
        /// Only redraws the adapter via NotifyDataSetChanged. It is used where fields of already
        /// listed events changed: score, market status, alive signs.
        /// </summary>
        public void NotifyEventosz()
        {
            try
            {
                if (EmitirRalroZaAct.Currentx != null && EmitirRalroZaAct.Currentx.EventosAdp != null) EmitirRalroZaAct.Currentx.EventosAdp.NotifyDataSetChanged();
            }
            catch (Exception e)
            {
                GToast.Show("Erro Notify " + e.Message, true);
            }
        }

        /// <summary>
        /// Applies a decoded ATUEVT2 payload: alive list first, then events, then odds. Both
        /// imports run before the test, and the adapter is rebuilt only if at least one reports a
        /// change.
        /// </summary>
        private void ImportarAtuEvt2(AtualizacaoEventosWorkForce msg)
        {
            try
            {
                if (!string.IsNullOrEmpty(msg.Al)) UpdateAlive(msg.Al);

                var movx1 = ImportarEventosFromListw(msg.Es);
                var movx2 = ImportarEventoOddsFromList(msg.Os);

                if (movx1 | movx2) RefreshEventosz();
            }
            catch (Exception e)
            {
                GToast.Show("Erro GMsg AtuEvt2 " + e.Message, true);
            }
        }

        /// <summary>
        /// Parses a pipe-separated message whose first segment is the alive list and each later
        /// segment is "event,field1,field2". For example "S1|12,A,B|" updates Alive with "S1", sets
        /// Sc "A" and Ad "B" on event 12, and skips the trailing empty segment.
        /// </summary>
        private void ImportarAndamento2(string msg)
        {
            try
            {
                if (Utils.ISDebugEstacao()) GToast.Show("Chegou andamento" + msg, false, ToastLength.Long);

                // h only marks the first segment, which is handed to UpdateAlive instead of being
                // parsed as an event.
                var h = 0;
                var repaint = false;
                foreach (var sa in msg.Split("|"))
                {
                    if (h == 0)
                    {
                        h++; UpdateAlive(sa);
                        continue;
                    }
                    if (string.IsNullOrEmpty(sa)) continue;
                    var andamento = sa.Split(","); //evento, sigla, andamento

                    // Convert.ToInt64 runs inside the predicate, so a non-numeric id throws and
                    // the catch stops processing of all remaining segments; the same happens when
                    // a segment has fewer than three fields.
                    var idx = Eventos.FirstOrDefault(x => x.EI == Convert.ToInt64(andamento[0]));
                    if (idx != null)
                    {
                        idx.Sc = andamento[1];
                        idx.Ad = andamento[2];
                        if (EventoInScreenz(idx.EI)) repaint = true;
                    }
                }
                // One notify after the loop, and only if at least one updated event is currently
                // listed on screen.
                if (repaint) NotifyEventosz();
            }
            catch (Exception e)
            {
                GToast.Show("Erro GMsg Andamento2 " + e.Message, true);
            }
        }

        /// <summary>
        /// Thin wrapper so an ALIVE2 message gets its own error toast text; the work is done by
        /// UpdateAlive.
        /// </summary>
        private void ImportarAlive2(string msg)
        {
            try
            {
                UpdateAlive(msg);
            }
            catch (Exception e)
            {
                GToast.Show("erro IMportar Alive 2" + e.Message, true);
            }
        }

        /// <summary>
        /// Stamps the current time on every comma-separated sign in msg, adding unknown ones. An
        /// empty message clears the map first; otherwise signs absent from msg are kept with their
        /// older timestamps.
        /// </summary>
        private void UpdateAlive(string msg)
        {
            try
            {
                // dbg is only used by the debug toast at the end.
                var dbg = "Chegou:" + msg;

                if (msg == "") Alive.Clear();
                foreach (var sig in msg.Split(","))
                {
                    if (Alive.ContainsKey(sig)) Alive[sig] = DateTime.Now;
                    else Alive.Add(sig, DateTime.Now);
                }

                // The redraw compares the raw text with the last one, so the same signs in a
                // different order still trigger a notify.
                if (lastalive != msg)
                {
                    lastalive = msg;
                    NotifyEventosz();
                }
                if (Utils.ISDebugEstacao()) GToast.Show("Alive: " + dbg + " " + Utils.SerializeToString(Alive), false);
            }
            catch (Exception e)
            {
                GToast.Show("Erro Alive " + e.Message, true);
            }
        }

        /// <summary>
        /// Message format is "alive|eventId|status|markets". A markets list starting with "0"
        /// applies the status to every odd of the event; otherwise only odds whose MI text is in
        /// the list change. For example "S|77|2|5,9" sets status 2 on odds with MI 5 or 9 of event
        /// 77.
        /// </summary>
        private void ImportarBetStop2(string msg) //Lock Bet 2
        {
            try
            {
                var js = msg.Split("|");

                UpdateAlive(js[0]);

                var id = Convert.ToInt64(js[1]);
                // The numeric status is cast straight to ENStatusMercado; the same value is
                // applied to both the OsAV and OsPM lists below.
                var sts = (EventoOdd.ENStatusMercado)Convert.ToInt32(js[2]);
                var mercs = js[3].Split(",");

                var idx = Eventos.FirstOrDefault(x => x.EI == id);
                if (idx != null)
                {
                    if (idx.OsAV != null) foreach (var od in idx.OsAV)
                    {
                        if (mercs[0] == "0")
                        {
                            od.StsM = sts;
                        }
                        else if (mercs.Contains(od.MI.ToString()))
                        {
                            od.StsM = sts;
                        }
                    }

                    foreach (var od in idx.OsPM)
                    {
                        if (mercs[0] == "0")
                        {
                            od.StsM = sts;
                        }
                        else if (mercs.Contains(od.MI.ToString()))
                        {
                            od.StsM = sts;
                        }
                    }

                    // Redraws only if the event is listed. If the same event is also open in the
                    // detail view (EventoIdMais), that view is refreshed too.
                    if (EventoInScreenz(id))
                    {
                        NotifyEventosz();
                        if (Evento.EventoIdMais == id) Evento.RefreshMais(true);
                    }
                }
            }
            catch (Exception e)
            {
                GToast.Show("Erro GMsg Bet Stop2 " + e.Message, true);
            }
        }

        /// <summary>
        /// Message format is "alive|eventId|status". The event's St is replaced and the adapter
        /// rebuilt whether or not the event is on screen; unknown event ids are ignored.
        /// </summary>
        private void ImportarStatus2(string msg)
        {
            try
            {
                var js = msg.Split("|");
                UpdateAlive(js[0]);
                var id = Convert.ToInt64(js[1]);
                var sts = (BelroVan.Pcl.Dto.Evento.ENStatus)Convert.ToInt32(js[2]);

                var idx = Eventos.FirstOrDefault(x => x.EI == id);
                if (idx != null)
                {
                    idx.St = sts;
                    RefreshEventosz();
                }
            }
            catch (Exception e)
            {
                GToast.Show("Erro GMsg Status " + e.Message, true);
            }
        }

        /// <summary>
        /// Dispatches a pushed message by Tipo, compared upper-cased so the case of Tipo does not
        /// matter; types not listed are ignored. Payloads that are compressed are decompressed and
        /// deserialized on the calling thread, and only the apply step is posted to the UI thread.
        /// </summary>
        public void ProcessarGMsgW(GMsg g, String titulo = "")
        {
            // loc is a breadcrumb set before each step so logged errors show how far a handler
            // got; the UI-thread lambdas capture and update the same variable.
            var loc = "";

            if (Utils.ISDebugEstacao()) GToast.Show("Chegou "+g.Tipo, false, ToastLength.Long);

            switch (g.Tipo.ToUpper())
            {
                case "ATUEXT":
                    try
                    {
                        // Extraction, raffle, pool and modality updates are applied only when a
                        // user is logged in; otherwise the message is dropped without a log.
                        if (Ctx.HasUsuario)
                        {
                            // A failure to decompress or parse is both logged and shown as a
                            // toast, unlike the other handlers, which only log.
                            var exts = Utils.DeserializeFromString<ExtracoesWorkForce>(Utils.DeCompressSZip(g.Msg));
                            MainActivity.RunOnUiThread(() =>
                            {
                                try
                                {
                                    TratarExtracoesDownloadedFromApi(exts, false);
                                }
                                catch (Exception e) { Logger.Enviarx("erro atuext extracao " + e.Message); }
                            });
                        }
                    }
                    catch (Exception e) { Logger.Enviarx(e, "proc Atu Ext"); GToast.Show("Erro Proc AtuExt " + e.Message, true); }
                    break;

                // No login check: the cache is cleared on the UI thread for any session state.
                case "CLEARCACHE":
                    MainActivity.RunOnUiThread(() =>
                    {
                        try
                        {
                            ClearCachex(true);
                        }
                        catch (Exception e) { Logger.Enviarx("erro clcache exd " + e.Message); }
                    });
                    break;

                case "ATURIFA":
                    loc = "a";
                    try
                    {
                        loc = "b";
                        if (Ctx.HasUsuario)
                        {
                            loc = "c";
                            // Decoding happens here, before posting, so a malformed payload is
                            // caught by the outer catch with loc "c".
                            var evts = Utils.DeserializeFromString<AtualizacaoRifasWorkForce>(Utils.DeCompressSZip(g.Msg));
                            loc = "d";

                            MainActivity.RunOnUiThread(() =>
                            {
                                loc = "e";
                                try
                                {
                                    loc = "f";
                                    // The raffles are imported with the message type as tag, and
                                    // the raffle screen is refreshed only if it is open.
                                    ImportarRifasList(evts.Rs, "ATURIFA");
                                    loc = "g";
                                    if (EmitirRifaAct.Currentx != null) EmitirRifaAct.Currentx.RefreshRifas();
                                    loc = "h";
                                }
                                catch (Exception e) { Logger.Enviarx("erro aturifa loc:" + loc + " exd aturifa " + e.Message); }
                            });
                            loc = "h";
                        }
                        loc = "i";
                    }
                    catch (Exception e) { Logger.Enviarx(e, "proc Atu Rifa loc:" + loc); }
                    break;

                case "ATUBOLAO":
                    loc = "a";
                    try
                    {
                        loc = "b";
                        if (Ctx.HasUsuario)
                        {
                            loc = "c";
                            var evts = Utils.DeserializeFromString<AtualizacaoBoloesWorkForce>(Utils.DeCompressSZip(g.Msg));
                            loc = "d";

                            MainActivity.RunOnUiThread(() =>
                            {
                                loc = "e";
                                try
                                {
                                    loc = "f";
                                    // Mirrors ATURIFA for pools: import with the "ATUBOLAO" tag,
                                    // then refresh the pool screen if open.
                                    ImportarBoloesList(evts.Bs, "ATUBOLAO");
                                    loc = "g";
                                    if (EmitirBolaoAct.Currentx != null) EmitirBolaoAct.Currentx.RefreshBoloes();
                                    loc = "h";
                                }
                                catch (Exception e) { Logger.Enviarx("erro atubolao loc:" + loc + " exd atubolao " + e.Message); }
                            });
                            loc = "h";
                        }
                        loc = "i";
                    }
                    catch (Exception e) { Logger.Enviarx(e, "proc Atu Bolao loc:" + loc); }
                    break;

                // LOGOUT keeps the main activity and closes the rest before logging out; CLOSE
                // below closes every activity and then calls Finalizar.
                case "LOGOUT":
                    MainActivity.RunOnUiThread(() =>
                    {
                        try
                        {
                            Utils.CloseAllActivitiesLessMain(MainActivity);
                            LogOutx();
                        }
                        catch (Exception e) { Logger.Enviarx("erro logout exd " + e.Message); }
                    });
                    break;

                case "CLOSE":
                    MainActivity.RunOnUiThread(() =>
                    {
                        try
                        {
                            Utils.CloseAllActivities(MainActivity);
                            Finalizar();
                        }
                        catch (Exception e) { Logger.Enviarx("erro close exd " + e.Message); }
                    });
                    break;

                case "PING":
                    // Runs directly on the calling thread, with no UI posting or error handling.
                    PublicarPingx();
                    break;

                case "ALERT":
                    // Uses TopActivity both to post the dialog and as its context. An empty titulo
                    // falls back to "PLAY bet", and the OK button only dismisses. If the dialog
                    // cannot be built, the text is shown as a toast instead.
                    TopActivity.RunOnUiThread(() =>
                    {
                        try
                        {
                            var alertDiag = new AlertDialog.Builder(TopActivity);
                            var alert = alertDiag.Create();
                            titulo = titulo == "" ? "PLAY bet" : titulo;
                            alert.SetTitle(titulo);
                            alert.SetMessage(g.Msg);
                            alert.SetButton("OK", (c, ev) =>
                            {
                                return;
                            });
                            alert.Show();
                        }
                        catch (Exception e) { Logger.Enviarx("erro alert exd " + e.Message); GToast.Show(g.Msg, true); }
                    });
                    break;

                case "OPENURL":
                    // Opens g.Msg as the address in a web view from TopActivity, called on the
                    // current thread.
                    Utils.OpenWebViewx(g.Msg, "", TopActivity);
                    break;

                case "ATUALIZARDESTAQUES": //OK
                    MainActivity.RunOnUiThread(() =>
                    {
                        try
                        {
                            // Reloads the main screen's highlights pager adapter on the UI thread.
                            MainActivity.viewPagerMainActDestaquesMenuAdp.LoadItens();
                        }
                        catch (Exception e) { Logger.Enviarx("erro atu dest " + e.Message); }
                    });
                    break;

                case "ATUMODALIDADEEVENTO":
                    try
                    {
                        if (Ctx.HasUsuario)
                        {
                            // The whole ModalidadesEvento list is replaced, not merged; the event
                            // groups adapter is then refreshed if the events screen is open.
                            var mevts = Utils.DeserializeFromString<List<ModalidadeEvento>>(Utils.DeCompressSZip(g.Msg));

                            MainActivity.RunOnUiThread(() =>
                            {
                                try
                                {
                                    ModalidadesEvento = mevts;

                                    if (EmitirRalroZaAct.Currentx != null) EmitirRalroZaAct.Currentx.GruposEventoAdp.RefreshItens(false);
                                }
                                catch(Exception e) { Logger.Enviarx("erro atuevt loc:" + loc + " exd atuevt " + e.Message); }
                            });
                        }
                    }
                    catch (Exception e) { Logger.Enviarx(e, "proc Atu Evt loc:" + loc); }
                    break;

                case "ALIVE2":
                    // Live-event messages need a logged agent whose pattern allows PermitidoAV;
                    // STATUS2 below needs only HasAgente.
                    if (Ctx.HasAgente && PadraoAgenteLogado.PermitidoAV)
                    {
                        try
                        {
                            MainActivity.RunOnUiThread(() =>
                            {
                                try
                                {
                                    ImportarAlive2(g.Msg);
                                }
                                catch (Exception e) { Logger.Enviarx("erro alive exd " + e.Message); }
                            });
                        }
                        catch (Exception e) { Logger.Enviarx(e, "proc alive2 loc: " + loc); }
                    }
                    break;

                case "BETSTOP2":
                    if (Ctx.HasAgente && PadraoAgenteLogado.PermitidoAV)
                    {
                        try
                        {
                            MainActivity.RunOnUiThread(() =>
                            {
                                try
                                {
                                    ImportarBetStop2(g.Msg);
                                }
                                catch (Exception e) { Logger.Enviarx("erro alive exd " + e.Message); }
                            });
                        }
                        catch (Exception e) { Logger.Enviarx(e, "proc betstop2 loc: " + loc); }
                    }
                    break;

                case "STATUS2":
                    if (Ctx.HasAgente)
                    {
                        try
                        {
                            MainActivity.RunOnUiThread(() =>
                            {
                                try
                                {
                                    ImportarStatus2(g.Msg);
                                }
                                catch (Exception e) { Logger.Enviarx("erro STATUS2e exd " + e.Message); }
                            });
                        }
                        catch (Exception e) { Logger.Enviarx(e, "proc STATUS2 loc: " + loc); }
                    }
                    break;

                case "ATUEVT2":
                    if (Ctx.HasAgente && PadraoAgenteLogado.PermitidoAV)
                    {  
                        try
                        {
                            // The event/odds payload is decompressed and deserialized here, off
                            // the UI thread; ImportarAtuEvt2 then applies it on the UI thread.
                            var evs = Utils.DeserializeFromString<AtualizacaoEventosWorkForce>(Utils.DeCompressSZip(g.Msg));
                            
                            MainActivity.RunOnUiThread(() =>
                            {
                                try
                                {
                                    ImportarAtuEvt2(evs);
                                }
                                catch (Exception e) { Logger.Enviarx("erro atuevt2  " + e.Message); }
                            });
                        }
                        catch (Exception e) { Logger.Enviarx(e, "proc alive loc: " + loc); }
                    }
                    break;

                case "ANDAMENTO2":
                    if (Ctx.HasAgente && PadraoAgenteLogado.PermitidoAV)
                    {
                        try
                        {
                            //ANDAMENTO|
                            //EI1,SC1, AND1|EI2,SC2, AND2|EI3,SC3, AND3|EI4,SC4, AND4|
                            MainActivity.RunOnUiThread(() =>
                            {
                                try
                                {
                                    // The raw text is passed as is; ImportarAndamento2 does the
                                    // splitting.
                                    ImportarAndamento2(g.Msg);
                                }
                                catch (Exception e) { Logger.Enviarx("erro Andamento " + e.Message); }
                            });
                        }
                        catch (Exception e) { Logger.Enviarx(e, "proc Andamento2 loc: " + loc); }
                    }
                    break;
            }
        }

        #endregion        
        
        /// <summary>
        /// Downloads when forced or when the cache is at least ValidadeCacheRifa minutes old. For
        /// example, with validity 10 and the last load 12 minutes ago, 12 &lt; 10 is false, so a
        /// download starts.
        /// </summary>
        public void AvaliarDownloadProdutosTerceiros(bool ampulheta, bool forcado = false)
        {
            try
            {
                if (forcado || !(DateTime.Now.Subtract(CacheProdutosTerceirosLastLoad).TotalMinutes < AuthResp.ConfigsComum.ValidadeCacheRifa)) //O Validade usado é a mesma da RifaCache
                {
                    DownLoadProdutosTerceiros(ampulheta);
                }
            }
            catch (Exception e)
            {
                GDialog.ShowErrorx(e, "Downloading Produtos", "", false);
            }
        }

        /// <summary>
        /// Returns immediately and does the work on a thread-pool item. The GET for the current
        /// user's id runs there, and the result plus its timestamp are stored on the UI thread,
        /// followed by a marketplace screen update if it is open.
        /// </summary>
        public void DownLoadProdutosTerceiros(bool ampulheta)
        {
            ThreadPool.QueueUserWorkItem(async x =>
            {
                try
                {
                    if (ampulheta && TopActivity != null)
                    {
                        TopActivity.ShowProgressDialog("Carregando Produtos");
                    }
                    else
                    {
                        Wait(true);
                    }

                    var rifas = await Ctx.RestClient.Get<ProdutosTerceiros>($"api/v1/Terceiros/produtos/{AuthResp.Identidade.UsuarioId}", true, null);

                    if (ampulheta && TopActivity != null)
                    {
                        TopActivity.HideProgressDialog();
                    }
                    else
                    {
                        Wait(false);
                    }

                    MainActivity.RunOnUiThread(() =>
                    {
                        ProdutosTerceiros = rifas;
                        // The timestamp advances only after a successful download, so after a
                        // failure the next AvaliarDownloadProdutosTerceiros call tries again.
                        CacheProdutosTerceirosLastLoad = DateTime.Now;

                        if (MarketplaceAct.Currentx != null) MarketplaceAct.Currentx.UpdateUi();
                    });
                }
                catch (Exception e)
                {
                    // Same indicator choice as at the start, so the one that was shown is the one
                    // closed before the error dialog.
                    if (ampulheta && TopActivity != null)
                    {
                        TopActivity.HideProgressDialog();
                    }
                    else
                    {
                        Wait(false);
                    }
                    GDialog.ShowErrorx(e, "Imp Produtos", "", false);
                }
            });
        }

        public void ExecutarJobsWeb()
        {
            JobsWebAct.Query = $"tl={ConfigApp.Load("login", "", true)}&ts={ConfigApp.Load("senha", "", true)}&tu={ConfigApp.Load("url", "xxxxxxxxxxxx", true).Replace("https://", "").Replace("http://", "").Substring(0, 1)}";
            Utils.ShowActivity(MainActivity, typeof(JobsWebAct));
        }

        /// <summary>
        /// Title of the logged agent's TabelaZoo, or "PLAY bet" when no agent or pattern is loaded.
        /// </summary>
        public String TituloJB()
        {
            if(HasAgente && PadraoAgenteLogado != null)
            {
                return Ctx.PadraoAgenteLogado.TabelaZoo.Titulo;             
            }
            return "PLAY bet";
        }

        public String TituloProdutoJB()
        {
            if (HasAgente && PadraoAgenteLogado != null)
            {
                // Any Operacao other than the enum default means "Rifas", the default means "JB";
                // without an agent the label is empty.
                return Ctx.PadraoAgenteLogado.TabelaZoo.Operacao != default(ENOperacao) ? "Rifas": "JB";
            }
            return "";
        }

        public int IconeProdutoJB()
        {
            if (HasAgente && PadraoAgenteLogado != null)
            {
                // Same test as TituloProdutoJB: the alternate icon for a non-default Operacao, the
                // standard icon otherwise, including when there is no agent.
                return Ctx.PadraoAgenteLogado.TabelaZoo.Operacao != default(ENOperacao) ? Resource.Drawable.resbutj2 : Resource.Drawable.resbutj;
            }
            return Resource.Drawable.resbutj;
        }

        /// <summary>
        /// Loads lazily from ConfigApp on first read, defaulting to an empty Faixas list and empty
        /// GrupoRifa. The setter saves to ConfigApp before caching, so the stored and in-memory
        /// values stay the same.
        /// </summary>
        public RifaJBNumeroWorkForce RetRifaJBNumero
        {
            get
            {
                if (this.retRifaJBNumero == null) 
                {
                    this.retRifaJBNumero = Ctx.ConfigApp.Load("retRifaJBNumero", new RifaJBNumeroWorkForce() { Faixas = new List<RifaJBNumeroWorkForceFaixa>(), GrupoRifa = "" },false);
                };
                return this.retRifaJBNumero;
            }
            set
            {   
                Ctx.ConfigApp.Save("retRifaJBNumero", value, false);                
                this.retRifaJBNumero = value;
            }
        }

        public void AddRifaJBNumeroIndisponivel(TipoAposta.ENTipo tipoAposta, long extracaoId, List<int> numeros)
        {
            if (!this.isGrupoRifaAgencia) return;

            foreach (var num in numeros)
            {
                var it = new RifaJBNumeroWorkForceFaixa();
                it.EI = extracaoId;
                it.T = tipoAposta;
                it.I = it.F = num;
                this.retRifaJBNumero.Faixas.Add(it);
            }

            //Salvar num DB
            Ctx.ConfigApp.Save("retRifaJBNumero", this.retRifaJBNumero, false);

            //Refresh nas telas, caso esteja em cada
            if (EmitirRifaGrupoAct.Currentx != null && EmitirRifaGrupoAct.Currentx.GruposAdp != null) EmitirRifaGrupoAct.Currentx.GruposAdp.RefreshNumeros(true);
            if (EmitirRifaDezenaAct.Currentx != null && EmitirRifaDezenaAct.Currentx.DezenasAdp != null) EmitirRifaDezenaAct.Currentx.DezenasAdp.RefreshNumeros(true);
            if (EmitirRifaCentenaAct.Currentx != null && EmitirRifaCentenaAct.Currentx.CentenasAdp != null) EmitirRifaCentenaAct.Currentx.CentenasAdp.RefreshNumeros(true);
            if (EmitirRifaMilharAct.Currentx != null && EmitirRifaMilharAct.Currentx.MilharesAdp != null) EmitirRifaMilharAct.Currentx.MilharesAdp.RefreshNumeros(true);
        }

        /// <summary>
        /// Three outcomes. A non-agency gets a fresh empty object through acaopos. A cache younger
        /// than ValidadeCacheRifaNumero minutes returns the stored list without calling acaopre.
        /// Otherwise acaopre runs and then the download, which receives acaopos.
        /// </summary>
        public void AvaliarDownloadRifaJBNumeros(Action acaopre=null, Action<RifaJBNumeroWorkForce> acaopos=null, bool forcado=false)
        {
            try
            {
                if (!this.isGrupoRifaAgencia)
                {
                    if(acaopos!=null) acaopos(new RifaJBNumeroWorkForce());
                    return;//CASO NÃO SEJA AGENCIA, nao precisa executar
                }
                // For example, with validity 5 and the last load 3 minutes ago, 3 < 5 holds and
                // the cached list is used; forcado skips this test.
                if (!forcado && (DateTime.Now.Subtract(this.LastLoadRifaJBNumero).TotalMinutes < AuthResp.ConfigsComum.ValidadeCacheRifaNumero))
                {
                    if (acaopos != null) acaopos(RetRifaJBNumero);
                }
                else
                {
                    if(acaopre!=null)acaopre();
                    DownloadRifaJBNumeros(acaopos);
                }

            }
            catch (Exception e)
            {
                GDialog.ShowErrorx(e, "Downloading Rifa Número", "", false);
            }
        }
    }
}
