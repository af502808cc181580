/*
 * Fetches lottery-draw data ("extrações") and the event-modality menu from a REST API and merges
 * the draws into the in-memory lists this partial class holds. Each download runs on a thread-pool
 * work item and hands its result back through MainActivity.RunOnUiThread, so the shared lists and
 * adapters are updated on the UI thread. Merging happens under the semaforoext lock: the main
 * Extracoes list and one list per ENTipo are pruned, refilled and re-sorted by D. After a merge,
 * RefreshLocalExtracoes is called and TStampExtracoes takes the response's TStamp.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Android.Widget;
using BelroVan.Pcl.Dto;
using Extracao = BelroVan.Pcl.Dto.Extracao;

namespace com.obvovio.droid.agent
{
    public partial class Contexto
    {
        /// <summary>
        /// Shows a toast, then loads the modality list in the background; the outer catch covers
        /// only the queueing, and the inner catch reports errors from the request or the UI
        /// callback.
        /// </summary>
        void DownloadModalidadeEvento()
        {
            try
            {
                GToast.Show("Atualizando Menu de Eventos", true);

                // The lambda is async void, so exceptions after the first await never reach the
                // outer try. That is why it has its own try/catch.
                ThreadPool.QueueUserWorkItem(async (x) =>
                {
                    try
                    {
                        var chegaram = await Ctx.RestClient.Get<List<ModalidadeEvento>>("api/v1/root/ModalidadesEvento", true);
                        // ModalidadesEvento is set on the UI thread so the adapter refresh that
                        // follows reads the new list.
                        MainActivity.RunOnUiThread(() =>
                        {
                            ModalidadesEvento = chegaram;
                            // The adapter is refreshed only while an EmitirRalroZaAct instance is
                            // current; otherwise the new list is just stored.
                            if (EmitirRalroZaAct.Currentx != null)
                                EmitirRalroZaAct.Currentx.GruposEventoAdp.RefreshItens(false);
                        });
                    }
                    catch (Exception e) { GToast.Show(e, "Down Menu de Eventos 2", true, true); }
                });
            }
            catch (Exception e) { GToast.Show(e, "Down Menu de Eventos", true, true); }
        }

        /// <summary>
        /// Requests the draws available to the logged-in agent and merges them. The flags choose
        /// whether to show a progress dialog, toggle Wait, send and store the timestamp, and
        /// discard existing draws. It returns at once; the work runs on the thread pool.
        /// </summary>
        public void DownLoadExtracoesFromApi(bool ampulheta, bool wait, bool usartstamp, bool deletaatuais)
        {
            ThreadPool.QueueUserWorkItem(async (x) =>
            {
                try
                {
                    var extr = new ExtracoesWorkForceReq();
                    extr.AgenteId = AuthResp.Identidade.UsuarioId;
                    // An empty id list is sent, so the request carries no specific draw ids.
                    extr.Extracoes = new List<long>();
                    extr.ToleranciaExtracaoMinutos = ToleranciaExtracaoMinutosx();
                    // When usartstamp is set, the last stored timestamp goes out with the request,
                    // and the response's TStamp is written back afterwards.
                    if (usartstamp)
                    {
                        extr.TStampExtracoes = AuthResp.Extracoes.TStamp;
                    }

                    if (Utils.ISDebugEstacao())
                    {
                        GToast.Show("req extracao atrasado " + extr.ToleranciaExtracaoMinutos, true);
                    }
                    if (ampulheta && TopActivity != null) TopActivity.ShowProgressDialog("Carregando Extrações", true);

                    // Wait(true) is paired with Wait(false) after the Post and again in the catch,
                    // so the waiting state is cleared whether the request succeeds or throws.
                    if (wait) Wait(true);

                    // The third argument (true) is the same one the modality GET passes.
                    var chegaram = await Ctx.RestClient.Post<ExtracoesWorkForceReq, ExtracoesWorkForce>("api/v1/root/extracoes/WorkForce", extr, true);
                    if (ampulheta && TopActivity != null) TopActivity.HideProgressDialog();

                    if (wait) Wait(false);

                    // The merge is posted to the UI thread. The lines after it run without waiting
                    // for it, so the timestamp below may be written before the merge has run.
                    MainActivity.RunOnUiThread(() =>
                    {
                        TratarExtracoesDownloadedFromApi(chegaram, deletaatuais);
                    });

                    // Reads chegaram.TStamp, so a null response throws here and lands in the
                    // catch.
                    if (usartstamp)
                    {
                        AuthResp.Extracoes.TStamp = chegaram.TStamp;
                    }
                }
                catch (Exception e)
                {
                    // Repeats the cleanup of the success path, so a failed request leaves no
                    // dialog open and no Wait(true) in effect.
                    if (ampulheta && TopActivity != null) TopActivity.HideProgressDialog();
                    if (wait) Wait(false);
                    GToast.Show("Erro Down Evt 02 " + e.Message, true);
                }
            });
        }

        /// <summary>
        /// Merges a response into every draw list. Incoming draws replace existing ones with the
        /// same EI, or all existing draws when deletaatuais is true. The result is then sorted
        /// ascending by D.
        /// </summary>
        public void TratarExtracoesDownloadedFromApi(ExtracoesWorkForce chegaramorig, bool deletaatuais)
        {
            // A null response leaves every list and TStampExtracoes unchanged.
            if (chegaramorig == null) return;

            // All the lists are changed inside one lock, so code that takes semaforoext never sees
            // them half updated.
            lock (semaforoext)
            {
                // Drops draws whose P fails PracaExtracaoIdValida, then works on a clone, so the
                // stored lists share no objects with the response.
                var chegaram = Utils.Clone<List<ExtracaoWorkForceAux>>(chegaramorig.Extracoes
                .Where(x => PracaExtracaoIdValida(x.P))
                .ToList());

                // Removing by EI before adding keeps each EI at most once. Example: existing EI
                // {1,2,3} and incoming {2,4} leave {1,3}, then become {1,3,2,4}, sorted by D. With
                // deletaatuais true the list is cleared first.
                Extracoes
                   .RemoveAll(x => deletaatuais || chegaram.FirstOrDefault(xx => xx.EI == x.EI) != null);
                // The main list takes every incoming draw, of any type, with no count limit.
                Extracoes
                    .AddRange(chegaram
                    .OrderBy(x => x.D)
                    .ToList()
                    );
                // Needed even though the added items are already ordered: draws kept from before
                // can sit before or after them in time.
                Extracoes.Sort((x, y) => x.D.CompareTo(y.D));

                ExtracoesSuper5x
                    .RemoveAll(x => deletaatuais || chegaram.FirstOrDefault(xx => xx.EI == x.EI) != null);
                // Only the 8 earliest incoming S5 draws by D are added; with 10 arriving, the last
                // 2 are dropped. Draws kept from before are not counted, so the list can grow past
                // 8.
                ExtracoesSuper5x
                    .AddRange(chegaram
                    .Where(x => x.T == Extracao.ENTipo.S5)
                    .OrderBy(x => x.D)
                    .Take(8)
                    .ToList()
                    );
                ExtracoesSuper5x.Sort((x, y) => x.D.CompareTo(y.D));

                ExtracoesSuper6x
                    .RemoveAll(x => deletaatuais || chegaram.FirstOrDefault(xx => xx.EI == x.EI) != null);
                ExtracoesSuper6x
                    .AddRange(chegaram
                    .Where(x => x.T == Extracao.ENTipo.S6)
                    .OrderBy(x => x.D)
                    .Take(8)
                    .ToList()
                    );
                ExtracoesSuper6x.Sort((x, y) => x.D.CompareTo(y.D));

                ExtracoesZoox
                    .RemoveAll(x => deletaatuais || chegaram.FirstOrDefault(xx => xx.EI == x.EI) != null);
                // Unlike most typed lists, JB draws are added without a Take limit.
                ExtracoesZoox
                    .AddRange(chegaram
                    .Where(x => x.T == Extracao.ENTipo.JB)
                    .OrderBy(x => x.D)
                    .ToList()
                    );
                ExtracoesZoox.Sort((x, y) => x.D.CompareTo(y.D));

                ExtracoesKeno
                    .RemoveAll(x => deletaatuais || chegaram.FirstOrDefault(xx => xx.EI == x.EI) != null);
                ExtracoesKeno
                    .AddRange(chegaram
                    .Where(x => x.T == Extracao.ENTipo.KE)
                    .OrderBy(x => x.D)
                    .Take(8)
                    .ToList()
                    );
                ExtracoesKeno.Sort((x, y) => x.D.CompareTo(y.D));

                ExtracoesQuinaSorte
                    .RemoveAll(x => deletaatuais || chegaram.FirstOrDefault(xx => xx.EI == x.EI) != null);
                ExtracoesQuinaSorte
                    .AddRange(chegaram
                    .Where(x => x.T == Extracao.ENTipo.QS)
                    .OrderBy(x => x.D)
                    .Take(8)
                    .ToList()
                    );
                ExtracoesQuinaSorte.Sort((x, y) => x.D.CompareTo(y.D));

                ExtracoesSenaSorte
                    .RemoveAll(x => deletaatuais || chegaram.FirstOrDefault(xx => xx.EI == x.EI) != null);
                ExtracoesSenaSorte
                    .AddRange(chegaram
                    .Where(x => x.T == Extracao.ENTipo.SS)
                    .OrderBy(x => x.D)
                    .Take(8)
                    .ToList()
                    );
                ExtracoesSenaSorte.Sort((x, y) => x.D.CompareTo(y.D));

                ExtracoesTimeCerto
                    .RemoveAll(x => deletaatuais || chegaram.FirstOrDefault(xx => xx.EI == x.EI) != null);
                ExtracoesTimeCerto
                    .AddRange(chegaram
                    .Where(x => x.T == Extracao.ENTipo.TC)
                    .OrderBy(x => x.D)
                    .Take(8)
                    .ToList()
                    );
                ExtracoesTimeCerto.Sort((x, y) => x.D.CompareTo(y.D));


                ExtracoesBolaoDralero
                    .RemoveAll(x => deletaatuais || chegaram.FirstOrDefault(xx => xx.EI == x.EI) != null);
                ExtracoesBolaoDralero
                    .AddRange(chegaram
                    .Where(x => x.T == Extracao.ENTipo.BN)
                    .OrderBy(x => x.D)
                    .Take(8)
                    .ToList()
                    );
                ExtracoesBolaoDralero.Sort((x, y) => x.D.CompareTo(y.D));

                ExtracoesLotinhax
                    .RemoveAll(x => deletaatuais || chegaram.FirstOrDefault(xx => xx.EI == x.EI) != null);
                ExtracoesLotinhax
                    .AddRange(chegaram
                    .Where(x => x.T == Extracao.ENTipo.LT)
                    .OrderBy(x => x.D)
                    .Take(8)
                    .ToList()
                    );
                ExtracoesLotinhax.Sort((x, y) => x.D.CompareTo(y.D));

                ExtracoesSuperRifa
                   .RemoveAll(x => deletaatuais || chegaram.FirstOrDefault(xx => xx.EI == x.EI) != null);
                ExtracoesSuperRifa
                    .AddRange(chegaram
                    .Where(x => x.T == Extracao.ENTipo.SR)
                    .OrderBy(x => x.D)
                    .Take(8)
                    .ToList()
                    );
                ExtracoesSuperRifa.Sort((x, y) => x.D.CompareTo(y.D));

                ExtracoesLotinhaZenvivik
                  .RemoveAll(x => deletaatuais || chegaram.FirstOrDefault(xx => xx.EI == x.EI) != null);
                ExtracoesLotinhaZenvivik
                    .AddRange(chegaram
                    .Where(x => x.T == Extracao.ENTipo.LD)
                    .OrderBy(x => x.D)
                    .Take(8)
                    .ToList()
                    );
                ExtracoesLotinhaZenvivik.Sort((x, y) => x.D.CompareTo(y.D));

                ExtracoesBingo
                    .RemoveAll(x => deletaatuais || chegaram.FirstOrDefault(xx => xx.EI == x.EI) != null);
                // BI draws are limited by time, not count: only those with D before now plus 5
                // days are added. With a draw 6 days out, that draw is skipped.
                ExtracoesBingo
                    .AddRange(chegaram
                    .Where(x => x.T == Extracao.ENTipo.BI)
                    .Where(x => x.D < DateTime.Now.AddDays(5))
                    .OrderBy(x => x.D)
                    .ToList()
                    );
                ExtracoesBingo.Sort((x, y) => x.D.CompareTo(y.D));

                ExtracoesSuperMania
                  .RemoveAll(x => deletaatuais || chegaram.FirstOrDefault(xx => xx.EI == x.EI) != null);
                ExtracoesSuperMania
                    .AddRange(chegaram
                    .Where(x => x.T == Extracao.ENTipo.SM)
                    .OrderBy(x => x.D)
                    .Take(8)
                    .ToList()
                    );
                ExtracoesSuperMania.Sort((x, y) => x.D.CompareTo(y.D));


                // Runs while the lock is still held, so it sees the lists just as the merge left
                // them.
                RefreshLocalExtracoes();
                // Keeps the response's timestamp, read from the original object rather than the
                // filtered clone.
                TStampExtracoes = chegaramorig.TStamp;
            }
        }
    }
}
