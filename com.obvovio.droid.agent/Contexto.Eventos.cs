/*
 * Downloads sports events and their odds from the REST API in the background and merges them into
 * the shared Eventos list on the UI thread, with per-request caching. Each request is identified
 * by a string key such as "3." + cob + ".12.ao" for modality 3, tournament 12 and filter "ao". The
 * Avaliar methods skip the download while that key's last-load time is still fresh. The DownLoad
 * methods post on a thread-pool thread and hand the reply to the Tratar methods on the UI thread.
 * For events, Tratar imports one page and then requests the next offset, so a multi-page load is a
 * chain of Download and Tratar calls that ends when the server returns NextOffSet -1.
 */
using BelroVan.Pcl.Dto;
using System;
using System.Threading;
using Android.Content;
using System.Collections.Generic;
using System.Linq;
using static com.obvovio.droid.agent.RestClient;

namespace com.obvovio.droid.agent
{
    public partial class Contexto
    {
        /// <summary>
        /// Set by ImportarEventosFromListw when its import throws, and read by
        /// TratarEventosDownloadedFromApi to stop paging and skip the cache stamps. It is reset at
        /// the start of each import, so it reflects only the most recent call.
        /// </summary>
        bool falhaImportarEventos;

        /// <summary>
        /// Drops stale events and empties every download cache, so later Avaliar calls download
        /// again without a TStamp.
        /// </summary>
        void ClearCacheEventosz()
        {
            // Events that are not Agendado in StAV are removed as soon as IniL is earlier than
            // now, or when St is no longer Aberto.
            Eventos.RemoveAll(x => x.StAV != BelroVan.Pcl.Dto.Evento.ENStatusAV.Agendado && (x.IniL < DateTime.Now || x.St != BelroVan.Pcl.Dto.Evento.ENStatus.Aberto));
            // Agendado events get a four-hour grace period: one with IniL at 10:00 survives until
            // 14:00 as long as St stays Aberto.
            Eventos.RemoveAll(x => x.StAV == BelroVan.Pcl.Dto.Evento.ENStatusAV.Agendado && (x.IniL < DateTime.Now.AddHours(-4) || x.St != BelroVan.Pcl.Dto.Evento.ENStatus.Aberto));


            // With these dictionaries empty, every key counts as never loaded and has no stored
            // TStamp.
            CacheEventoLastLoad.Clear();
            CacheEventosTStamp.Clear();
            CacheEventosTStampPaginando.Clear();
            CacheOddLastLoad.Clear();

            Evento.ClearEventos();
        }

        /// <summary>
        /// Entry point that downloads only when needed. It only reads CacheEventoLastLoad, which
        /// Tratar writes after the final page, so until a chain completes the key counts as not
        /// loaded.
        /// </summary>
        public void AvaliarDownLoadEventosFromApi(int modaid, Mercado.ENCobertura cob, int grupoeventoid, string filtroadicional,
            int validadecacheminutos, bool ampulheta, bool wait, bool usartstamp)
        {
            try
            {
                var key = modaid.ToString() + "." + cob.ToString() + "." + grupoeventoid.ToString() + "." + filtroadicional;
                // With validadecacheminutos 5 and a last load 6 minutes ago, 6 > 5 and a download
                // from offset 0 starts; at exactly 5 minutes it does not.
                if (!CacheEventoLastLoad.ContainsKey(key) || DateTime.Now.Subtract(CacheEventoLastLoad[key]).TotalMinutes > validadecacheminutos)
                {
                    // Always starts at offset 0 and with deletaatuais false, so this path never
                    // clears the existing events.
                    DownLoadEventosFromApi(modaid, cob, grupoeventoid, filtroadicional, validadecacheminutos, 0, ampulheta, wait, usartstamp, false);
                }
            }
            catch (Exception ex)
            {
                // Failures are only shown as a short toast; nothing is rethrown.
                GToast.Show("Erro Down Evt 01 " + ex.Message, true, Android.Widget.ToastLength.Short);
            }
        }


        /// <summary>
        /// Requests one page of events starting at offset. The work runs on a thread-pool thread,
        /// so this method returns before the request is sent.
        /// </summary>
        public void DownLoadEventosFromApi(int modaid, Mercado.ENCobertura cob, int grupoeventoid,
            string filtroadicional, int validadecacheminutos, int offset, bool ampulheta, bool wait, bool usartstamp, bool deletaatuais)
        {
            ThreadPool.QueueUserWorkItem(async x =>
            {
                string key = ""; EventosWorkForce qr = null;

                try
                {
                    // Same key format as in AvaliarDownLoadEventosFromApi and
                    // TratarEventosDownloadedFromApi; all three must match for the caches to line
                    // up.
                    key = modaid.ToString() + "." + cob.ToString() + "." + grupoeventoid.ToString() + "." + filtroadicional;

                    var req = new EventosWorkForceReq();
                    req.Cobertura = cob;
                    req.Modalidades = new List<int>();
                    req.Modalidades.Add(modaid);
                    req.FiltroAdicional = filtroadicional;
                    // A grupoeventoid of 0 or less sends no tournament filter.
                    if (grupoeventoid > 0)
                    {
                        req.Torneios = new List<int>();
                        req.Torneios.Add(grupoeventoid);
                    }
                    req.OffSet = offset;
                    // Page size comes from the agent's common config: the featured row count when
                    // no tournament is given, otherwise the row count for other tournaments.
                    req.Rows = (grupoeventoid == 0) ? AuthResp.ConfigsComum.RowsGrupoEventoDestaque : AuthResp.ConfigsComum.RowsGrupoEventoOutros;
                    // The stored TStamp is sent only for keys whose last full chain finished.
                    // After offset 0 its value is "" until a final page promotes the paginating
                    // stamp.
                    if (usartstamp && CacheEventosTStamp.ContainsKey(key))
                    {
                        req.TStamp = CacheEventosTStamp[key];
                    }
                    // The progress dialog and Wait(true) wrap only this page's request; each later
                    // page shows and hides them again.
                    if (ampulheta && TopActivity != null)
                    {
                        TopActivity.ShowProgressDialog("Carregando Eventos", true);
                    }
                    if (wait)
                    {
                        Wait(true);
                    }
                    // The post is awaited on the pool thread, so the progress dialog and Wait
                    // calls below also run off the UI thread.
                    qr = await Ctx.RestClient.Post<EventosWorkForceReq, EventosWorkForce>("api/v1/root/eventos/WorkForce", req, true, null, ENCompress.Default);
                    if (ampulheta && TopActivity != null)
                    {
                        TopActivity.HideProgressDialog();
                    }
                    if (wait)
                    {
                        Wait(false);
                    }
                    // Merging into Eventos and the caches happens on the UI thread. Tratar may
                    // start the next page from there, which queues another pool work item.
                    MainActivity.RunOnUiThread(() =>
                    {
                        // Passes req.OffSet, which equals offset, so Tratar knows whether this
                        // reply is the first page.
                        TratarEventosDownloadedFromApi(modaid, cob, grupoeventoid, filtroadicional, validadecacheminutos, req.OffSet, qr, ampulheta, wait, usartstamp, deletaatuais);
                    });
                }
                catch (Exception ex)
                {
                    // The dialog and wait state are undone here too, so a failed request does not
                    // leave them shown.
                    if (ampulheta && TopActivity != null)
                    {
                        TopActivity.HideProgressDialog();
                    }
                    if (wait)
                    {
                        Wait(false);
                    }
                    GToast.Show("Erro Down Evt 02 " + ex.Message, true, Android.Widget.ToastLength.Short);
                }
            });
        }

        /// <summary>
        /// Processes one page of a paginated event download and decides whether to fetch the next
        /// page or close the chain.
        /// </summary>
        public void TratarEventosDownloadedFromApi(int modaid, Mercado.ENCobertura cob, int grupoeventoid,
            string filtroadicional, int validadecacheminutos, int offset, EventosWorkForce chegaramorigs, 
            bool ampulheta, bool wait, bool usartstamp, bool deletaatuais)
        {
            // passo records the last step reached and is included in the error toast, so a failure
            // can be traced to the step that threw.
            string passo = "01";
            try
            {
                var key = modaid.ToString() + "." + cob.ToString() + "." + grupoeventoid.ToString() + "." + filtroadicional;

                // A missing reply or missing agent configuration ends the chain silently, without
                // updating the last-load time, so the next Avaliar call will try again.
                if (chegaramorigs == null || chegaramorigs.Eventos == null || AuthResp == null || AuthResp.ConfigsAgente == null)
                {
                    return;
                }

                passo = "02";
                // Work that happens only on the first page of a chain.
                if (offset == 0)
                {
                    // When deletaatuais is set, stale events and all caches are cleared before the
                    // first page is merged; later pages never clear.
                    if (deletaatuais)
                    {
                        ClearCacheEventosz();
                    }

                    passo = "021";
                    if (CacheEventosTStampPaginando.ContainsKey(key))
                    {
                        // Only the first page's TStamp is kept. It is parked here until the final
                        // page arrives, so an interrupted chain never commits a partial timestamp.
                        CacheEventosTStampPaginando[key] = chegaramorigs.TStamp;
                    }
                    else
                    {
                        CacheEventosTStampPaginando.Add(key, chegaramorigs.TStamp);
                    }
                    passo = "022";
                    // Creates an empty committed stamp for a new key, so later requests in this
                    // chain have an entry to read.
                    if (!CacheEventosTStamp.ContainsKey(key))
                    {
                        CacheEventosTStamp.Add(key, "");
                    }
                }

                passo = "023";
                // Merges the page into Eventos. If the merge fails, the falhaImportarEventos flag
                // is set instead of an exception being thrown.
                ImportarEventosFromListw(chegaramorigs.Eventos);
                passo = "037";
                // The screen is refreshed even when the import failed, so any events merged before
                // the failure are shown.
                RefreshEventosz();
                // After a failed import the chain stops: no further page, no committed TStamp and
                // no last-load time, so the key is downloaded again next time.
                if (falhaImportarEventos)
                    return;
                passo = "038";
                // NextOffSet -1 marks the last page. Only then is the first page's TStamp promoted
                // to the committed cache and the load time recorded.
                if (chegaramorigs.NextOffSet == -1)
                {
                    passo = "039";
                    if (CacheEventosTStamp.ContainsKey(key))
                    {
                        CacheEventosTStamp[key] = CacheEventosTStampPaginando[key];
                    }
                    else
                    {
                        CacheEventosTStamp.Add(key, CacheEventosTStampPaginando[key]);
                    }

                    passo = "040";
                    if (CacheEventoLastLoad.ContainsKey(key))
                    {
                        CacheEventoLastLoad[key] = DateTime.Now;
                    }
                    else
                    {
                        CacheEventoLastLoad.Add(key, DateTime.Now);
                    }
                }
                else
                {
                    passo = "041";
                    // Fetches the next page with the server-supplied offset and the same flags.
                    // deletaatuais has no effect there, because it is only acted on at offset 0.
                    DownLoadEventosFromApi(modaid, cob, grupoeventoid, filtroadicional, validadecacheminutos, chegaramorigs.NextOffSet,
                        ampulheta, wait, usartstamp, deletaatuais);
                    passo = "042";
                }
            }
            catch (Exception ex)
            {
                GToast.Show("Imp Evt 01 " + passo + " " + ex.Message + " " + ex.StackTrace, true, Android.Widget.ToastLength.Short);
            }
        }


        /// <summary>
        /// Merges received events into Eventos and returns true when at least one of them is on
        /// screen.
        /// </summary>
        public bool ImportarEventosFromListw(List<EventoWorkForce> chegaramorigs)
        {
            string passo = "";
            bool ret = false;
            // Reset first, so the flag describes only this import.
            falhaImportarEventos = false;
            try
            {
                passo = "Ajuste Cot";
                // First pass: every odd's Co is adjusted using the event's modality (evtc2.MI) and
                // the odd's own market (eo.MI), before any merging.
                foreach (var evtc2 in chegaramorigs)
                {
                    // Null odd lists are replaced with empty ones, so the merge loops below can
                    // iterate both lists of every received event.
                    if (evtc2.OsPM == null)
                    {
                        evtc2.OsPM = new List<EventoOddRootWorkForce>();
                    }
                    foreach (var eo in evtc2.OsPM)
                    {
                        eo.Co = GetTaxaCotacaoEventoAjustada(evtc2.MI, eo.Co, eo.MI);
                    }

                    if (evtc2.OsAV == null)
                    {
                        evtc2.OsAV = new List<EventoOddRootWorkForce>();
                    }
                    foreach (var eo in evtc2.OsAV)
                    {
                        eo.Co = GetTaxaCotacaoEventoAjustada(evtc2.MI, eo.Co, eo.MI);
                    }
                }

                ModalidadeEvento modc = null;
                TorneioEvento torc = null;
                string ods = "";
                passo = "Clone Evt";
                bool itscomevt = false;
                passo = "Imp Evts";
                // Second pass: each received event is either added as a new instance or merged
                // into the event that already has the same EI.
                foreach (var evtc2 in chegaramorigs)
                {
                    passo = "Imp Evt " + evtc2.ToString();
                    if (EventoInScreenz(evtc2.EI))
                    {
                        ret = true;
                    }
                    // Once itscomevt is set it stays true, so RefreshMais runs after that event
                    // and after every later event in this list.
                    if (Evento.EventoIdMais == evtc2.EI)
                    {
                        itscomevt = true;
                    }
                    var evtl = Eventos.FirstOrDefault(x => x.EI == evtc2.EI);
                    if (evtl == null)
                    {
                        passo = "Imp Evt Add " + evtc2.ToString();
                        // A new event is stored as the received object itself, so it keeps its
                        // MenuPendente and other fields as they arrived.
                        evtl = evtc2;
                        Eventos.Add(evtl);
                    }
                    else
                    {
                        passo = "Imp Evt Alt " + evtc2.ToString();
                        // An existing event keeps its instance, which screens may already
                        // reference. Only these fields are copied, and odds are merged by
                        // ChaveInterna rather than replaced.
                        evtl.No = evtc2.No;
                        evtl.Ini = evtc2.Ini;
                        evtl.St = evtc2.St;
                        evtl.StAV = evtc2.StAV;
                        evtl.StP = evtc2.StP;
                        evtl.Sc = evtc2.Sc;
                        evtl.Ad = evtc2.Ad;
                        foreach (var eo in evtc2.OsPM)
                        {
                            // An odd whose ChaveInterna is not yet present is appended; a matching
                            // one is replaced by whatever Utils.ResolveOdd returns for the old and
                            // new pair.
                            var poo = evtl.OsPM.FindIndex(x => x.ChaveInterna == eo.ChaveInterna);

                            if (poo == -1)
                            {
                                evtl.OsPM.Add(eo);
                            }
                            else
                            {
                                evtl.OsPM[poo] = Utils.ResolveOdd(evtl.OsPM[poo], eo);
                            }
                        }

                        foreach (var eo in evtc2.OsAV)
                        {
                            var poo = evtl.OsAV.FindIndex(x => x.ChaveInterna == eo.ChaveInterna);

                            if (poo == -1)
                            {
                                evtl.OsAV.Add(eo);
                            }
                            else
                            {
                                evtl.OsAV[poo] = Utils.ResolveOdd(evtl.OsAV[poo], eo);
                            }
                        }
                    }

                    // Resolves the menu data (tournament name, category, header image and sort
                    // key) for events still marked MenuPendente.
                    if (evtl.MenuPendente)
                    {
                        passo = "Imp Evt Menu Pend " + evtl.ToString();
                        // modc and torc are cached across loop iterations, so consecutive events
                        // with the same modality and tournament reuse the previous lookup; a new
                        // modality forces a fresh tournament lookup.
                        if (modc == null || evtl.MI != modc.MI)
                        {
                            modc = ModalidadesEvento.FirstOrDefault(x => x.MI == evtl.MI);
                            torc = null;
                        }
                        if (modc != null)
                        {
                            if (torc == null || evtl.TI != torc.TI)
                            {
                                ods = "";
                                torc = null;
                                // Tournaments under the PM coverage are searched first and the AV
                                // coverage only when none is found. ods is the tournament's
                                // position in whichever list matched.
                                if (modc.CobPM != null && modc.CobPM.Torns != null)
                                    torc = modc.CobPM.Torns.FirstOrDefault(x => x.TI == evtl.TI);
                                if (torc != null)
                                    ods = modc.CobPM.Torns.IndexOf(torc).ToString("000");
                                if (torc == null && modc.CobAV != null && modc.CobAV.Torns != null)
                                    torc = modc.CobAV.Torns.FirstOrDefault(x => x.TI == evtl.TI);
                                if (ods == "" && torc != null)
                                    ods = modc.CobAV.Torns.IndexOf(torc).ToString("000");
                            }
                        }
                        // An unresolved event goes under "DIVERSOS" and its Ordem becomes "AA"
                        // plus its name. It stays pending, so a later import tries again.
                        if (modc == null || torc == null)
                        {
                            passo = "Imp Evt Menu Pend Torn Nulo" + evtl.ToString();
                            evtl.TorneioNome = "DIVERSOS";
                            evtl.CategoriaNome = "DIVERSOS";
                            evtl.TorneioImgHeaderEvento = "";
                            evtl.Ordem = "AA" + evtl.No;
                            evtl.MenuPendente = true;
                        }
                        else
                        {
                            passo = "Imp Evt Menu Pend Torn " + evtl.ToString();
                            evtl.MenuPendente = false;
                            evtl.TorneioNome = torc.No;
                            evtl.CategoriaNome = torc.CNo;
                            evtl.TorneioImgHeaderEvento = torc.ImHe;
                            evtl.Ordem = ods;
                        }
                    }
                    passo = "036";
                    if (itscomevt)
                    {
                        Evento.RefreshMais(true);
                    }
                    passo = "037";
                }

                // When a bet slip with odds is open, its odds are refreshed against the merged
                // data. A failure there is only logged and does not mark the import as failed.
                if (EmitirRalroZaAct.Currentx != null && EmitirRalroZaAct.Currentx.Aposta != null &&
                    EmitirRalroZaAct.Currentx.Aposta.Odds.Count > 0)
                {
                    passo = "41";
                    try
                    {
                        EmitirRalroZaAct.Currentx.Aposta.RefreshOddsx2();
                    }
                    catch (Exception ex)
                    {
                        Logger.Enviarx(ex, "Imp Evt Realt ApAberta", "");
                    }
                    passo = "42";
                }
            }
            catch (Exception ex)
            {
                // Later events in the list are skipped; the true return still reports whether an
                // on-screen event was seen before the failure.
                falhaImportarEventos = true;
                GToast.Show("Erro Imp Evt List " + passo + " " + ex.Message, true, Android.Widget.ToastLength.Short);
            }
            return ret;
        }

        /// <summary>
        /// Merges individual odd updates into their events and returns true when an updated odd
        /// belongs to an event and market currently on screen. There is no outer try, so exceptions
        /// reach the caller.
        /// </summary>
        public bool ImportarEventoOddsFromList(List<EventoOddWorkForce> chegaramorigs)
        {
            bool ret = false;
            string passo = "Ajuste Cot";
            bool itscomevt = false;
            foreach (var evo in chegaramorigs)
            {
                //Ajustar Cotação de Eventos Ods
                if (eio != evo.EI)
                {
                    // eo, eio, eons and mo are fields of Contexto, so the event lookup runs once
                    // per run of consecutive odds with the same EI and carries over between calls.
                    eo = Eventos.FirstOrDefault(x => x.EI == evo.EI);
                    eio = evo.EI;
                    eons = EventoInScreenz(evo.EI);
                    mo = 0;
                    if (Evento.EventoIdMais == evo.EI)
                    {
                        itscomevt = true;
                    }
                }

                // Odds for events not found in Eventos are not stored.
                if (eo != null)
                {
                    // Co is adjusted using the event's modality, the same rule applied to full
                    // event imports.
                    evo.Co = GetTaxaCotacaoEventoAjustada(eo.MI, evo.Co, evo.MI);

                    // Market ids below 10000 go to OsPM and the rest to OsAV, matching the branch
                    // split in GetTaxaCotacaoEventoAjustada.
                    if (evo.MI < 10000)
                    {
                        int poo = eo.OsPM.FindIndex(x => x.ChaveInterna == evo.ChaveInterna);

                        if (poo == -1)
                        {
                            eo.OsPM.Add(evo);
                        }
                        else
                        {
                            eo.OsPM[poo] = Utils.ResolveOdd(eo.OsPM[poo], evo);
                        }
                    }
                    else
                    {
                        int poo = eo.OsAV.FindIndex(x => x.ChaveInterna == evo.ChaveInterna);

                        if (poo == -1)
                        {
                            eo.OsAV.Add(evo);
                        }
                        else
                        {
                            eo.OsAV[poo] = Utils.ResolveOdd(eo.OsAV[poo], evo);
                        }
                    }

                    // MercadoInScreenz is checked only when the market changes, and only until ret
                    // becomes true.
                    if (mo != evo.MI)
                    {
                        mo = evo.MI;
                        if (!ret)
                        {
                            ret = eons && MercadoInScreenz(evo.MI);
                        }
                    }
                }
            }

            if (itscomevt)
            {
                Evento.RefreshMais(true);
            }

            if (EmitirRalroZaAct.Currentx != null && EmitirRalroZaAct.Currentx.Aposta != null &&
                EmitirRalroZaAct.Currentx.Aposta.Odds.Count > 0)
            {
                passo = "41";
                try
                {
                    EmitirRalroZaAct.Currentx.Aposta.RefreshOddsx2();
                }
                catch (Exception ex)
                {
                    Logger.Enviarx(ex, "Imp Evt Realt ApAberta", "");
                }
                passo = "42";
            }
            return ret;
        }

        /// <summary>
        /// Applies the agency's quote adjustment to one odd value: PM rates when mercid &lt; 10000,
        /// AV rates otherwise. Returns 0 when the value falls below the minimum, or on any error.
        /// </summary>
        public decimal GetTaxaCotacaoEventoAjustada(int modaid, decimal vlcot, int mercid)
        {
            try
            {
                // The four rate fields are reloaded only when the modality changes. If no route
                // matches the agency's RoteiroId, the previous modality's rates stay in effect.
                if (modaid != cmridev)
                {
                    cmridev = modaid;
                    var modrot = AuthResp.ModalidadeRoteiros.FirstOrDefault(x => x.ModalidadeId == modaid &&
                                 x.RoteiroId == AuthResp.ConfigsAgente.Agencia.RoteiroId);
                    if (modrot != null)
                    {
                        ctxevpm = modrot.TaxaAjusteCotacao;
                        ctxevav = modrot.TaxaAjusteCotacaoAV;
                        dtxevpm = modrot.DisparoAjusteCotacao;
                        dtxevav = modrot.DisparoAjusteCotacaoAV;
                    }
                }

                if (mercid < 10000)
                {
                    var vlcoef = vlcot;
                    // The percentage is added only above the trigger value. With trigger 1.50 and
                    // rate 10, 2.00 becomes 2.00 + 0.20 = 2.20, while 1.40 passes through
                    // unchanged and unrounded.
                    if (vlcoef > dtxevpm)
                        vlcoef = Math.Round(vlcot + ((vlcot * ctxevpm) / 100), 2);
                    // The result is then capped at the configured maximum, and a value under the
                    // configured minimum becomes 0.
                    if (vlcoef > AuthResp.ConfigsComum.MaximaCotacaoPM)
                        return AuthResp.ConfigsComum.MaximaCotacaoPM;
                    if (vlcoef < AuthResp.ConfigsComum.MinimaCotacaoPM)
                        return 0;
                    // Values just above 1 are pulled down: 1.04 becomes 1.01.
                    if (vlcoef > 1 && vlcoef <= 1.05M)
                        vlcoef = 1.01M;
                    return vlcoef;
                }
                else
                {
                    var vlcoef = vlcot;
                    // Same sequence as the PM branch, using the AV trigger, rate, maximum and
                    // minimum.
                    if (vlcoef > dtxevav)
                        vlcoef = Math.Round(vlcot + ((vlcot * ctxevav) / 100), 2);
                    if (vlcoef > AuthResp.ConfigsComum.MaximaCotacaoAV)
                        return AuthResp.ConfigsComum.MaximaCotacaoAV;
                    if (vlcoef < AuthResp.ConfigsComum.MinimaCotacaoAV)
                        return 0;
                    if (vlcoef > 1 && vlcoef <= 1.05M)
                        vlcoef = 1.01M;

                    return vlcoef;
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and yield 0, which the callers store as the odd's value.
                Logger.Enviarx(ex, "erro GetTaxaCotacaoAjustada", "");
                return 0;
            }
        }

        /*
         * Odd
         */
        public void AvaliarDownLoadOddsFromApi(int modaid, Mercado.ENCobertura cob, int grupoeventoid, int grupood)
        {
            // Odds use a fixed 10-minute validity, and their key ends with grupood instead of a
            // text filter.
            try
            {
                var key = modaid.ToString() + "." + cob.ToString() + "." + grupoeventoid.ToString() + "." + grupood.ToString();
                if (!CacheOddLastLoad.ContainsKey(key) ||
                    DateTime.Now.Subtract(CacheOddLastLoad[key]).TotalMinutes > 10)
                {
                    DownLoadOddsFromApi(modaid, cob, grupoeventoid, grupood);
                }
            }
            catch (Exception ex)
            {
                GToast.Show("Down Odd 02 " + ex.Message, true, Android.Widget.ToastLength.Short);
            }
        }

        /// <summary>
        /// Fetches odds in one request of up to 500 rows from offset 0, without paging, TStamp,
        /// progress dialog or wait state.
        /// </summary>
        public void DownLoadOddsFromApi(int modaid, Mercado.ENCobertura cob, int grupoeventoid, int grupood)
        {
            ThreadPool.QueueUserWorkItem(async x =>
            {
                string key = ""; Dictionary<long, List<EventoOddRootWorkForce>> qr = null;
                try
                {
                    key = modaid.ToString() + "." + cob.ToString() + "." + grupoeventoid.ToString() + "." + grupood.ToString();

                    var req = new EventosWorkForceReq();
                    req.Cobertura = cob;
                    req.Modalidades = new List<int>();
                    req.Modalidades.Add(modaid);
                    if (grupoeventoid > 0)
                    {
                        req.Torneios = new List<int>();
                        req.Torneios.Add(grupoeventoid);
                    }
                    // The GrupoOdd filter is sent only for a positive grupood.
                    if (grupood > 0)
                    {
                        req.GrupoOdd = grupood;
                    }
                    req.OffSet = 0;
                    req.Rows = 500;

                    qr = await Ctx.RestClient.Post<EventosWorkForceReq, Dictionary<long, List<EventoOddRootWorkForce>>>
                        ("api/v1/root/eventos/odds/WorkForce", req, true, null, ENCompress.Default);

                    // As with events, the merge runs on the UI thread.
                    MainActivity.RunOnUiThread(() =>
                    {
                        TratarOddsDownloadedFromApi(modaid, cob, grupoeventoid, grupood, qr);
                    });
                }
                catch (Exception ex)
                {
                    GToast.Show("Down Odds 03 " + ex.Message, true, Android.Widget.ToastLength.Short);
                }
            });
        }

        /// <summary>
        /// Stores downloaded odds and stamps the key's load time.
        /// </summary>
        public void TratarOddsDownloadedFromApi(int modaid, Mercado.ENCobertura cob, int grupoeventoid, int grupood,
            Dictionary<long, List<EventoOddRootWorkForce>> chegaramorigs)
        {
            string passo = "01";
            try
            {
                var key = modaid.ToString() + "." + cob.ToString() + "." + grupoeventoid.ToString() + "." + grupood.ToString();

                // An empty or missing reply returns without stamping, so the next Avaliar call
                // downloads again.
                if (chegaramorigs == null || chegaramorigs.Count == 0)
                {
                    return;
                }

                passo = "023";
                ImportarOddsFromList(chegaramorigs);
                passo = "037";
                RefreshEventosz();
                passo = "040";
                // The load time is recorded only after the import and refresh complete without
                // throwing.
                if (CacheOddLastLoad.ContainsKey(key))
                {
                    CacheOddLastLoad[key] = DateTime.Now;
                }
                else
                {
                    CacheOddLastLoad.Add(key, DateTime.Now);
                }
            }
            catch (Exception ex)
            {
                GToast.Show("Down Odds 04 " + ex.Message, true, Android.Widget.ToastLength.Short);
            }
        }
    }
}
