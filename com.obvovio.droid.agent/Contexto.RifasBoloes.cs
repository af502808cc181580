/*
 * Keeps three locally held catalogs (Rifas, Boloes and BolaoDezenas) in step with the REST API.
 * Each load asks for one page on a thread-pool thread and merges the page into a shared list on
 * the UI thread. It then queues the request for the next page until the server answers NextOffSet
 * -1. The TStamp of the first page is held in a "Paginando" field and copied to the live timestamp
 * and last-load time only after the final page, so an interrupted load leaves the previous values
 * in place. The same class caches the available numbers of each rifa with a time-based expiry,
 * subscribes to real-time channels and cancels them after a delay, sends a location ping and
 * builds NSU strings.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Android.App;
using Android.Content;
using Android.Net;
using Android.OS;
using Android.Provider;
using BelroVan.Pcl.Dto;


namespace com.obvovio.droid.agent
{
    public partial class Contexto
    {
        /// <summary>
        /// Requests one page of rifas starting at offset. The result goes to ImportarRifasFromApi,
        /// which calls back here with NextOffSet, so the two methods form the page loop. ampulheta
        /// selects a visible progress dialog instead of Wait. With usatstamp false, TStamp is left
        /// unset and the import of page 0 clears Rifas first.
        /// </summary>
        public void DownLoadRifas(int offset,bool ampulheta, bool usatstamp = true)
        {
            // The async lambda given to QueueUserWorkItem is async void, so the try/catch inside
            // it is the only place its exceptions are handled.
            ThreadPool.QueueUserWorkItem(async x =>
            {
                try
                {
                    var req = new RifasWorkForceReq();
                    req.OffSet = offset;
                    req.PracasRifa = new List<int>();
                    // The request is limited to the agency's praça ids, and ImportarRifasList
                    // filters the received items by the same list again.
                    req.PracasRifa.AddRange(AuthResp.ConfigsAgente.Agencia.PracasRifa.Select(w => w.PracaRifaId).ToList());
                    req.Rows = AuthResp.ConfigsComum.RowsGrupoEventoDestaque;
                    // CacheRifaTStamp holds the value committed after the last complete load. The
                    // first page's TStamp of a running load stays in CacheRifaTStampPaginando
                    // until then.
                    if (usatstamp) req.TStamp = CacheRifaTStamp;
                    req.CarregarPremios = false;
                    // The hide calls below, on both the success path and the error path, test the
                    // same condition. This keeps every Wait() matched by a Wait(false) and every
                    // shown dialog matched by a hide.
                    if (ampulheta && TopActivity != null) TopActivity.ShowProgressDialog("Carregando Rifas", true);
                    else Wait();
                    var qr = await Ctx.RestClient.Post<RifasWorkForceReq, RifasWorkForce>("api/v1/root/Rifas/WorkForce", req);
                    if (ampulheta && TopActivity != null) TopActivity.HideProgressDialog();
                    else Wait(false);
                    // The import changes shared lists and refreshes activities, so it runs on the
                    // UI thread. req.OffSet tells it which page this was.
                    MainActivity.RunOnUiThread(() =>
                    {
                        ImportarRifasFromApi(req.OffSet, qr, ampulheta, "AA", usatstamp);
                    });

                }
                catch (Exception ex)
                {
                    if (ampulheta && TopActivity != null) TopActivity.HideProgressDialog();
                    else Wait(false);
                    // No retry follows an error, so pagination stops at the failed page and
                    // CacheRifaTStamp and CacheRifaLastLoad keep their previous values.
                    GDialog.ShowErrorx(ex, "Imp Rifa");
                }
            });
        }

        /// <summary>
        /// Merges one page of rifas and drives the next step of pagination. passo records the last
        /// step reached and is added to the error text, so a failure can be traced to a step.
        /// </summary>
        public void ImportarRifasFromApi(int offset, RifasWorkForce chegaramorigs, bool ampulheta, string orig, bool usatstamp = true)
        {
            var passo = "01";
            try
            {
                // A null response, or missing auth configuration, returns without importing. This
                // also ends the page loop without committing a timestamp.
                if (chegaramorigs == null || chegaramorigs.Rifas == null ||
                            AuthResp == null || AuthResp.ConfigsAgente == null)
                    return;
                passo = "02";
                // Offset 0 marks the start of a load. For a full reload (usatstamp false) the
                // existing rifas are dropped. The page's TStamp is staged rather than made live,
                // so a load that fails midway does not advance CacheRifaTStamp.
                if (offset == 0)
                {
                    passo = "021";
                    if (!usatstamp) Rifas.Clear();
                    CacheRifaTStampPaginando = chegaramorigs.TStamp;
                }
                passo = "022";
                ImportarRifasList(chegaramorigs.Rifas, orig);
                passo = "037";
                // The emission screen, if open, is refreshed after every page, so it shows partial
                // results while later pages are still loading.
                if (EmitirRifaAct.Currentx != null)
                    EmitirRifaAct.Currentx.RefreshRifas();
                passo = "038";
               
                // -1 is the end-of-pages sentinel. Example: pages at offsets 0 and 20, answering
                // NextOffSet 20 and then -1. The TStamp staged from page 0 becomes CacheRifaTStamp
                // only after the page at offset 20 has been imported.
                if (chegaramorigs.NextOffSet == -1)
                {
                    passo = "039";
                    CacheRifaTStamp = CacheRifaTStampPaginando;
                    passo = "040";
                    CacheRifaLastLoad = DateTime.Now;
                }
                else
                {
                    passo = "041";
                    // Each further page is queued as a new thread-pool work item, so a long chain
                    // of pages does not deepen the call stack.
                    DownLoadRifas(chegaramorigs.NextOffSet, ampulheta, usatstamp);
                    passo = "042";
                }
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(MainActivity, ex, "Imp Rifa " + passo);
            }
        }

        /// <summary>
        /// Inserts or replaces rifas by Ri. Utils.Clone is asked for a List&lt;RifaWorkForceAux&gt;
        /// from the received List&lt;RifaWorkForce&gt;, and those Aux objects are what get stored.
        /// </summary>
        public void ImportarRifasList(List<RifaWorkForce> chegaramorigs, string orig)
        {
            var passo = "23";
            var items2add = Utils.Clone<List<RifaWorkForceAux>>(chegaramorigs);
            passo = "026";
            foreach (var evtc in items2add)
            {
                // Items whose Pi is not one of the agency's praças are skipped. An entry already
                // stored under that Ri is neither updated nor removed.
                if (AuthResp.ConfigsAgente.Agencia.PracasRifa
                                    .FirstOrDefault(x => x.PracaRifaId == evtc.Pi) == null) continue;
                passo = "027";
                // A matching rifa is replaced as a whole, so nothing from the previously stored
                // object is carried over. Boloes work differently and keep their events and
                // prizes.
                var index = Rifas.FindIndex(x => x.Ri == evtc.Ri);
                passo = "028";
                if (index == -1)
                {
                    passo = "029";
                    Rifas.Add(evtc);
                    // index points at the stored item in both branches, so the call after the
                    // if/else always receives the list element.
                    index = Rifas.Count - 1;
                    passo = "030";
                }
                else
                {
                    passo = "031";
                    Rifas[index] = evtc;

                    passo = "032";
                }
                ComplementarRifa(Rifas[index]);
                passo = "036";
            }
        }

        void ComplementarRifa(RifaWorkForceAux cpt)
        {
            
        }

        /// <summary>
        /// Uses the cached numbers only when all of these hold: the call is not forced, a load time
        /// exists, the numbers are present, and the load is younger than ValidadeCacheRifaNumero
        /// minutes. Example: a validity of 5 with a load 3 minutes ago answers from the cache. In
        /// that case acaopos runs at once on the caller's thread and acaopre is skipped. Otherwise
        /// acaopre runs, and acaopos runs later on the UI thread after the download.
        /// </summary>
        public void AvaliarDownloadRifaNumeros(RifaWorkForceAux rifa, Action acaopre, Action<List<string>> acaopos, string orig, bool forcado = false)
        {
            try
            {
                if (!forcado && LastLoadRifaNumero.ContainsKey(rifa.Ri) && DateTime.Now.Subtract(LastLoadRifaNumero[rifa.Ri]).TotalMinutes < AuthResp.ConfigsComum.ValidadeCacheRifaNumero && RetRifaNumero.ContainsKey(rifa.Ri))
                {
                    if (acaopos != null) acaopos(RetRifaNumero[rifa.Ri]);
                    return;
                }
                if(acaopre != null)acaopre();
                DownloadRifaNumeros(rifa, acaopos, orig);
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(ex, "Downloading Rifa Número");
            }
        }

        /// <summary>
        /// Fetches the number ranges of one rifa with status Ambos, expands them into formatted
        /// strings, caches the list and hands it to acaopos.
        /// </summary>
        public void DownloadRifaNumeros(RifaWorkForceAux rifa, Action<List<string>> acaopos, string orig)
        {
            ThreadPool.QueueUserWorkItem(async x =>
            {
                try
                {
                    if (TopActivity != null) TopActivity.ShowProgressDialog("Carregando Números Disponíveis", true);
                    var req = new RifaNumeroWorkForceReq();
                    req.RifaId = rifa.Ri;
                    req.Status = RifaNumero.ENStatus.Ambos;
                    var qr = await Ctx.RestClient.Post<RifaNumeroWorkForceReq, RifaNumeroWorkForce>("api/v1/root/Rifa/workforce/numeros", req);
                    if (TopActivity != null) TopActivity.HideProgressDialog();
                    MainActivity.RunOnUiThread(() =>
                    {
                        var nums = new List<string>();

                        // The mask is used as a .NET numeric format string, and each range is
                        // expanded inclusively. Example: with a mask of "000", a range I=1, F=3
                        // gives "001", "002", "003".
                        var mascara = Utils.GetRifaMAscara(rifa.Fx);
                        // A null response, or one without Faixas, gives an empty list. That empty
                        // list is still cached and passed to acaopos.
                        if (qr != null && qr.Faixas != null)
                            foreach (var f in qr.Faixas)
                                for (int i = f.I; i <= f.F; i++)
                                    nums.Add(i.ToString(mascara));
                        // Both dictionaries are keyed by Ri and updated together. The old entries
                        // are removed first because Dictionary.Add throws on an existing key.
                        if (RetRifaNumero.ContainsKey(rifa.Ri))
                        {
                            RetRifaNumero.Remove(rifa.Ri);
                            LastLoadRifaNumero.Remove(rifa.Ri);
                        }
                        RetRifaNumero.Add(rifa.Ri, nums);
                        // The load time is recorded 5 seconds early, so the cache entry expires
                        // that much before ValidadeCacheRifaNumero minutes have passed.
                        LastLoadRifaNumero.Add(rifa.Ri, DateTime.Now.AddSeconds(-5));

                        if (acaopos != null)
                            acaopos(nums);
                    });

                }
                catch (Exception ex)
                {
                    // On failure the callback is not invoked. The caller gets only the error
                    // dialog, which is shown on the UI thread together with hiding the progress
                    // dialog.
                    MainActivity.RunOnUiThread(() =>
                    {
                        if (TopActivity != null) TopActivity.HideProgressDialog();
                        GDialog.ShowErrorx(ex, "Erro Buscando Números da Rifa");
                    });
                }
            });
        }

        //Canais
        public void AssinarCanalRifa()
        {
            // Subscribing a channel first removes any pending scheduled cancellation for it. It
            // then subscribes only channels not already subscribed, and routes their messages to
            // ProcessarGMsgW.
            foreach (var canal in CanaisRifa)
            {
                if (CanaisRifaAgendadosParaCancelarAssinatura.ContainsKey(canal))
                    CanaisRifaAgendadosParaCancelarAssinatura.Remove(canal);
                if (!RealTClient.CanalAssinado(canal))
                {
                    RealTClient.AssinarCanalAdicional(canal, (r) =>
                    {
                        ProcessarGMsgW(r);
                    });
                }
            }

        }

        /// <summary>
        /// Channels are not cancelled here. Each one is stamped with the current time, and a later
        /// call restarts its delay.
        /// </summary>
        public void AgendarCancelamentoAssinaturaCanalRifa()
        {
            foreach (var canal in CanaisRifa)
            {
                if (CanaisRifaAgendadosParaCancelarAssinatura.ContainsKey(canal))
                    CanaisRifaAgendadosParaCancelarAssinatura[canal] = DateTime.Now;
                else
                    CanaisRifaAgendadosParaCancelarAssinatura.Add(canal, DateTime.Now);
            }
        }

        /// <summary>
        /// Cancels every scheduled channel older than ValidadeCacheRifa minutes, or all of them
        /// when forcado is set. Example: with a validity of 10, a channel scheduled 12 minutes ago
        /// is cancelled. The entries stay in the dictionary, so later calls cancel them again until
        /// AssinarCanalRifa removes them.
        /// </summary>
        public void AvaliarCancelamentoAssinaturaCanalRifa(bool forcado = false)
        {
            var ccancelar = CanaisRifaAgendadosParaCancelarAssinatura
                                        .Where(x => (DateTime.Now.Subtract(x.Value).TotalMinutes > AuthResp.ConfigsComum.ValidadeCacheRifa || forcado)).ToList();
            foreach (var canal in ccancelar)
            {
                RealTClient.CancelarAssinatura(canal.Key);
            }
        }




        ////Boloes

        public void DeletarBoloesVencidos()
        {
            try
            {
                // Removes every bolão whose IniL lies before the current time. Errors are logged
                // rather than shown to the user.
                Boloes.RemoveAll(x => x.IniL < DateTime.Now);
            }
            catch (Exception ex)
            {
                Logger.Enviarx(ex, "Erro Del Bolão Vencido " + ex.Message);
            }
        }


        /// <summary>
        /// Starts a load from offset 0 only when CacheBolaoLastLoad is at least ValidadeCacheBolao
        /// minutes old. CacheBolaoLastLoad is set only after the final page, so an interrupted load
        /// leaves it old and the next call tries again.
        /// </summary>
        public void AvaliarDownLoadBoloes(bool ampulheta)
        {
            try
            {
                if (DateTime.Now.Subtract(CacheBolaoLastLoad).TotalMinutes >= AuthResp.ConfigsComum.ValidadeCacheBolao)
                {
                    DownLoadBoloes(0, ampulheta);
                }
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(ex, "Downloading Bolões");
            }
        }
        /// <summary>
        /// Same page loop as the rifas, except that TStamp is sent every time and CarregarEventos
        /// is requested. There is no full-reload option, so page 0 never clears Boloes.
        /// </summary>
        public void DownLoadBoloes(int offset, bool ampulheta)
        {
            ThreadPool.QueueUserWorkItem(async x =>
            {
                try
                {
                    var req = new BoloesWorkForceReq();
                    req.PracasRifa = new List<int>();
                    req.PracasRifa.AddRange(AuthResp.ConfigsAgente.Agencia.PracasRifa.Select(w => w.PracaRifaId).ToList());
                    req.OffSet = offset;
                    req.Rows = AuthResp.ConfigsComum.RowsGrupoEventoDestaque;
                    req.TStamp = CacheBolaoTStamp;
                    req.CarregarEventos = true;
                    if (ampulheta && TopActivity != null) TopActivity.ShowProgressDialog("Carregando Bolões", true);
                    else Wait();
                    var qr = await Ctx.RestClient.Post<BoloesWorkForceReq, BoloesWorkForce>("api/v1/root/Boloes/WorkForce", req);
                    if (ampulheta && TopActivity != null) TopActivity.HideProgressDialog();
                    else Wait(false);
                    MainActivity.RunOnUiThread(() =>
                    {
                        ImportarBoloesFromApi(req.OffSet, qr, ampulheta, "AA");
                    });

                }
                catch (Exception ex)
                {
                    if (ampulheta && TopActivity != null) TopActivity.HideProgressDialog();
                    else Wait(false);
                    GDialog.ShowErrorx(ex, "Imp Bolão");
                }
            });
        }

        /// <summary>
        /// Merges one page of boloes. Offset 0 only stages the TStamp, and it is committed to
        /// CacheBolaoTStamp and CacheBolaoLastLoad when NextOffSet is -1.
        /// </summary>
        public void ImportarBoloesFromApi(int offset, BoloesWorkForce chegaramorigs, bool ampulheta, string orig)
        {
            var passo = "01";
            try
            {
                if (chegaramorigs == null || chegaramorigs.Boloes == null ||
                            AuthResp == null || AuthResp.ConfigsAgente == null)
                    return;
                passo = "02";
                if (offset == 0)
                {
                    passo = "021";
                    CacheBolaoTStampPaginando = chegaramorigs.TStamp;
                }
                passo = "022";
                // The emission screen is refreshed after each page, before the decision to stop or
                // to request the next offset.
                ImportarBoloesList(chegaramorigs.Boloes, orig);
                passo = "037";
                if (EmitirBolaoAct.Currentx != null)
                    EmitirBolaoAct.Currentx.RefreshBoloes();
                passo = "038";
                if (chegaramorigs.NextOffSet == -1)
                {
                    passo = "039";
                    CacheBolaoTStamp = CacheBolaoTStampPaginando;
                    passo = "040";
                    CacheBolaoLastLoad = DateTime.Now;
                }
                else
                {
                    passo = "041";
                    DownLoadBoloes(chegaramorigs.NextOffSet, ampulheta);
                    passo = "042";
                }
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(MainActivity, ex, "Imp Bolao " + passo);
            }
        }

        /// <summary>
        /// Inserts or replaces boloes by Bi. Unlike rifas and bolão dezenas, items here are not
        /// filtered by praça.
        /// </summary>
        public void ImportarBoloesList(List<BolaoWorkForce> chegaramorigs, string orig)
        {
            var passo = "23";
            var items2add = Utils.Clone<List<BolaoWorkForce>>(chegaramorigs);
            passo = "026";
            foreach (var evtc in items2add)
            {
                passo = "027";
                var index = Boloes.FindIndex(x => x.Bi == evtc.Bi);
                passo = "028";
                if (index == -1)
                {
                    passo = "029";
                    Boloes.Add(evtc);
                    index = Boloes.Count - 1;
                    passo = "030";
                }
                else
                {
                    passo = "031";
                    // If an update arrives with Evs or Prs null or empty, it keeps the stored
                    // lists. Example: the stored Evs has 3 items and the incoming Evs is empty, so
                    // the incoming item takes a clone of the 3. As a result, this path cannot
                    // reduce a stored list to zero items.
                    if (Boloes[index].Evs != null)
                    {
                        if (evtc.Evs == null || evtc.Evs.Count == 0)
                            evtc.Evs = Utils.Clone<List<BolaoEventoWorkForce>>(Boloes[index].Evs);
                    }
                    if (Boloes[index].Prs != null)
                    {
                        if(evtc.Prs == null || evtc.Prs.Count == 0)
                            evtc.Prs = Utils.Clone<List<BolaoPremioWorkForce>>(Boloes[index].Prs);
                    }
                    Boloes[index] = evtc;

                    passo = "032";
                }
                ComplementarBolao(Boloes[index]);
                passo = "036";
            }
        }

        void ComplementarBolao(BolaoWorkForce cpt)
        {
        }


        //Canais
        public void AssinarCanalBolao()
        {
            // Same subscription rule as for rifas: any pending cancellation is withdrawn, and
            // channels not yet subscribed are subscribed.
            foreach (var canal in CanaisBolao)
            {
                if (CanaisBolaoAgendadosParaCancelarAssinatura.ContainsKey(canal))
                    CanaisBolaoAgendadosParaCancelarAssinatura.Remove(canal);
                if (!RealTClient.CanalAssinado(canal))
                {
                    RealTClient.AssinarCanalAdicional(canal, (r) =>
                    {
                        ProcessarGMsgW(r);
                    });
                }
            }

        }

        public void AgendarCancelamentoAssinaturaCanalBolao()
        {
            foreach (var canal in CanaisBolao)
            {
                if (CanaisBolaoAgendadosParaCancelarAssinatura.ContainsKey(canal))
                    CanaisBolaoAgendadosParaCancelarAssinatura[canal] = DateTime.Now;
                else
                    CanaisBolaoAgendadosParaCancelarAssinatura.Add(canal, DateTime.Now);
            }
        }

        /// <summary>
        /// Uses ValidadeCacheBolao as the delay before a scheduled bolão channel is cancelled.
        /// forcado cancels all scheduled channels at once.
        /// </summary>
        public void AvaliarCancelamentoAssinaturaCanalBolao(bool forcado = false)
        {
            var ccancelar = CanaisBolaoAgendadosParaCancelarAssinatura
                                        .Where(x => (DateTime.Now.Subtract(x.Value).TotalMinutes > AuthResp.ConfigsComum.ValidadeCacheBolao || forcado)).ToList();
            foreach (var canal in ccancelar)
            {
                RealTClient.CancelarAssinatura(canal.Key);
            }
        }




        //BolaoDezenas

        public void DeletarBolaoDezenasVencidas()
        {
            try
            {
                // An item expires Off minutes before SorL. Example: SorL at 20:00 with Off 30 is
                // removed once the current time passes 19:30. A negative Off moves the expiry
                // after SorL.
                BolaoDezenas.RemoveAll(x => (x.SorL.AddMinutes(x.Off * -1) < DateTime.Now));
            }
            catch (Exception ex)
            {
                Logger.Enviarx(ex, "Erro Del Bolao Dezena Vencida " + ex.Message);
            }
        }


        /// <summary>
        /// forcado skips the age check. usatstamp false starts a full reload, which omits TStamp
        /// and clears BolaoDezenas when page 0 is imported.
        /// </summary>
        public void AvaliarDownLoadBolaoDezenas(bool ampulheta, bool forcado = false, bool usatstamp = true)
        {
            try
            {
                if (forcado || DateTime.Now.Subtract(CacheBolaoDezenaLastLoad).TotalMinutes >= AuthResp.ConfigsComum.ValidadeCacheBolaoDezena)
                {
                    DownLoadBolaoDezenas(0, ampulheta, usatstamp);
                }
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(ex, "Downloading BolaoDezenas");
            }
        }
        /// <summary>
        /// Page loop for bolão dezenas, built like DownLoadRifas and handing each page to
        /// ImportarBolaoDezenasFromApi.
        /// </summary>
        public void DownLoadBolaoDezenas(int offset, bool ampulheta, bool usatstamp = true)
        {
            ThreadPool.QueueUserWorkItem(async x =>
            {
                try
                {
                    var req = new BolaoDezenasWorkForceReq();
                    req.OffSet = offset;
                    req.PracasRifa = new List<int>();
                    req.PracasRifa.AddRange(AuthResp.ConfigsAgente.Agencia.PracasRifa.Select(w => w.PracaRifaId).ToList());
                    req.Rows = AuthResp.ConfigsComum.RowsGrupoEventoDestaque;
                    if (usatstamp) req.TStamp = CacheBolaoDezenaTStamp;
                    if (ampulheta && TopActivity != null) TopActivity.ShowProgressDialog("Carregando Bolões de Dezenas", true);
                    else Wait();
                    var qr = await Ctx.RestClient.Post<BolaoDezenasWorkForceReq, BolaoDezenasWorkForce>("api/v1/root/BolaoDezenas/WorkForce", req);
                    if (ampulheta && TopActivity != null) TopActivity.HideProgressDialog();
                    else Wait(false);
                    MainActivity.RunOnUiThread(() =>
                    {
                        ImportarBolaoDezenasFromApi(req.OffSet, qr, ampulheta, "AA", usatstamp);
                    });

                }
                catch (Exception ex)
                {
                    if (ampulheta && TopActivity != null) TopActivity.HideProgressDialog();
                    else Wait(false);
                    GDialog.ShowErrorx(ex, "Imp Bolao Dezena");
                }
            });
        }

        /// <summary>
        /// Offset 0 optionally clears the list and stages the TStamp. That value reaches
        /// CacheBolaoDezenaTStamp only when the final page reports NextOffSet -1.
        /// </summary>
        public void ImportarBolaoDezenasFromApi(int offset, BolaoDezenasWorkForce chegaramorigs, bool ampulheta, string orig, bool usatstamp = true)
        {
            var passo = "01";
            try
            {
                if (chegaramorigs == null || chegaramorigs.BolaoDezenas == null ||
                            AuthResp == null || AuthResp.ConfigsAgente == null)
                    return;
                passo = "02";
                if (offset == 0)
                {
                    passo = "021";
                    if (!usatstamp) BolaoDezenas.Clear();
                    CacheBolaoDezenaTStampPaginando = chegaramorigs.TStamp;
                }
                passo = "022";
                ImportarBolaoDezenasList(chegaramorigs.BolaoDezenas, orig);
                passo = "037";
                if (EmitirBolaoDezenaAct.Currentx != null)
                    EmitirBolaoDezenaAct.Currentx.RefreshBolaoDezenas();
                passo = "038";
               
                if (chegaramorigs.NextOffSet == -1)
                {
                    passo = "039";
                    CacheBolaoDezenaTStamp = CacheBolaoDezenaTStampPaginando;
                    passo = "040";
                    CacheBolaoDezenaLastLoad = DateTime.Now;
                }
                else
                {
                    passo = "041";
                    DownLoadBolaoDezenas(chegaramorigs.NextOffSet, ampulheta, usatstamp);
                    passo = "042";
                }
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(MainActivity, ex, "Imp Bolao Dezena " + passo);
            }
        }

        /// <summary>
        /// Upserts by Bi into BolaoDezenas as BolaoDezenaWorkForceAux objects, after dropping items
        /// whose Pi is not one of the agency's praças.
        /// </summary>
        public void ImportarBolaoDezenasList(List<BolaoDezenaWorkForce> chegaramorigs, string orig)
        {
            var passo = "23";
            var items2add = Utils.Clone<List<BolaoDezenaWorkForceAux>>(chegaramorigs);
            passo = "026";
            foreach (var evtc in items2add)
            {
                if (AuthResp.ConfigsAgente.Agencia.PracasRifa
                                    .FirstOrDefault(x => x.PracaRifaId == evtc.Pi) == null) continue;
                passo = "027";
                var index = BolaoDezenas.FindIndex(x => x.Bi == evtc.Bi);
                passo = "028";
                if (index == -1)
                {
                    passo = "029";
                    BolaoDezenas.Add(evtc);
                    index = BolaoDezenas.Count - 1;
                    passo = "030";
                }
                else
                {
                    passo = "031";
                    BolaoDezenas[index] = evtc;

                    passo = "032";
                }
                ComplementarBolaoDezena(BolaoDezenas[index]);
                passo = "036";
            }
        }

        void ComplementarBolaoDezena(BolaoDezenaWorkForceAux cpt)
        {
            
        }

        //Canais
        public void AssinarCanalBolaoDezena()
        {
            foreach (var canal in CanaisBolaoDezena)
            {
                if (CanaisBolaoDezenaAgendadosParaCancelarAssinatura.ContainsKey(canal))
                    CanaisBolaoDezenaAgendadosParaCancelarAssinatura.Remove(canal);
                if (!RealTClient.CanalAssinado(canal))
                {
                    RealTClient.AssinarCanalAdicional(canal, (r) =>
                    {
                        ProcessarGMsgW(r);
                    });
                }
            }

        }

        public void AgendarCancelamentoAssinaturaCanalBolaoDezena()
        {
            foreach (var canal in CanaisBolaoDezena)
            {
                if (CanaisBolaoDezenaAgendadosParaCancelarAssinatura.ContainsKey(canal))
                    CanaisBolaoDezenaAgendadosParaCancelarAssinatura[canal] = DateTime.Now;
                else
                    CanaisBolaoDezenaAgendadosParaCancelarAssinatura.Add(canal, DateTime.Now);
            }
        }

        public void AvaliarCancelamentoAssinaturaCanalBolaoDezena(bool forcado = false)
        {
            // Uses ValidadeCacheBolaoDezena as the delay. The cancelled entries remain scheduled,
            // just as with rifas and boloes.
            var ccancelar = CanaisBolaoDezenaAgendadosParaCancelarAssinatura
                                        .Where(x => (DateTime.Now.Subtract(x.Value).TotalMinutes > AuthResp.ConfigsComum.ValidadeCacheBolaoDezena || forcado)).ToList();
            foreach (var canal in ccancelar)
            {
                RealTClient.CancelarAssinatura(canal.Key);
            }
        }





        /// <summary>
        /// Sends a ping only when a user is present and the session token is non-empty. A GPS
        /// resolve is requested first, and the ping is then built by Utils.CriarPing.
        /// </summary>
        public static async Task PublicarPingx()
        {
            try
            {
                if (Ctx.HasUsuario && Ctx.SessaoToken != null && Ctx.SessaoToken != "")
                {
                    Contexto.MainActivity.ResolveGps(60000,5);
                    var p = Utils.CriarPing();
                    // The ping is posted only when latitude and longitude are both non-zero. An
                    // unresolved location with zero coordinates is therefore not sent, and neither
                    // is a real position with a zero coordinate.
                    if (p.Localizacao.Latitude != 0 && p.Localizacao.Longitude != 0)
                        await Ctx.RestClient.Post<CriarPingReq>("api/v1/root/ping", p);
                }
            }
            catch(Exception ex)
            {
                // Failures are reported with a toast and are not rethrown to the awaiting caller.
                GToast.Show(ex, "env ping");
            }
        }
        /// <summary>
        /// Builds the current time as yyMMddHHmmss (12 digits) followed by a random number from 000
        /// to 998, since the upper bound of Next is exclusive, giving 15 characters in all.
        /// </summary>
        public string GetNsuNow()
        {
            var ret = "";
            // The loop draws again only while the result equals the previously returned value.
            // This rules out the same value twice in a row, not repeats further apart.
            do
            {
                ret = DateTime.Now.ToString("yyMMddHHmmss") + rnd.Next(0, 999).ToString("000");
            } while (ret == lastnsunow);

            lastnsunow = ret;
            return ret;
        }
    }
}
