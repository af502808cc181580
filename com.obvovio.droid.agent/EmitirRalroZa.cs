/*
 * Builds and submits a betting slip from the odds an agent picks on an Android screen. Picks come
 * in through ClicouOddxx/ClicouOddz, which toggle a pick on or off, or through RefreshOddx, which
 * updates a price. They are kept in Odds, with snapshots of their events in Eventos. Every change
 * ends in Calcular, which derives the commission, net stake and prize and pushes them to the bound
 * activity and to CalculoChanged listeners. Submission runs SolicitarConfirmacaox, then
 * EnviarRequisicaox (recalculate, build the request, Validar, duplicate-hash check, optional
 * countdown), then EnviarRequisicaoCore (POST, adjusted-odds handling, persistence, slip output).
 * State shared with other code includes the static Aposta.Ocupado flag, Contexto.Ctx and the
 * stored last-bet hash and response.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{

    public class EmitirRalroZa
    {
        /// <summary>
        /// Activity whose text views and buttons this class writes. Most methods check it for null,
        /// but the constructor and Recuperar dereference it directly.
        /// </summary>
        private EmitirRalroZaAct RalroZaAct;

        /// <summary>
        /// Set only by Recuperar. Otherwise it keeps the enum's default value when copied into the
        /// request.
        /// </summary>
        public BelroVan.Pcl.Dto.Aposta.ENOrigem Origem;


        /// <summary>
        /// Cash amount typed by the agent. Calcular copies it into VlApostaBruta, and Validar
        /// refuses the request unless the two still match.
        /// </summary>
        public decimal VlRecebido;
        public long ClienteId;
        /// <summary>
        /// Non-zero only for a recovered pre-sale. Zero makes Recuperar choose the Tablet origin
        /// and a ClienteId of 0.
        /// </summary>
        public long PreVendaId;

        /// <summary>
        /// Taken from the most recently added odd. Calcular uses it to pick the prize cap, and
        /// Validar uses it to pick the stake limits.
        /// </summary>
        public BelroVan.Pcl.Dto.Mercado.ENCobertura Cobertura;
        public int QtJogo;
        public decimal VlApostaBruta;
        public decimal VlComissaoColocacao;
        /// <summary>
        /// Service cost set in EnviarRequisicaox from the confirmation config. Calcular subtracts
        /// it from the net stake.
        /// </summary>
        public decimal VlRepasse;
        public decimal VlApostaLiquida;
        public decimal TxPremioCotado;
        public decimal VlPremioCotado;
        /// <summary>
        /// VlPremioCotado clipped to the agent's prize ceiling for the current coverage.
        /// </summary>
        public decimal VlPremioMaximo;

        /// <summary>
        /// The current picks. ClicouOddz keeps at most one per event and never mixes market ids
        /// below 10000 with ids of 10000 or more.
        /// </summary>
        public List<EmitirApostaOddAux> Odds = new List<EmitirApostaOddAux>();
        /// <summary>
        /// Cloned event records for events that have a pick. The clones are looked up by EI before
        /// falling back to Contexto.Ctx.Eventos.
        /// </summary>
        public List<EventoWorkForce> Eventos = new List<EventoWorkForce>();

        public delegate void CalculoChangedEventHandler(object sender, EventArgs v);
        public event CalculoChangedEventHandler CalculoChanged;
        /// <summary>
        /// Diagnostic lines gathered only after a failed send. They are flushed by EnviarLogsEnvio
        /// on a later success or when the agent gives up.
        /// </summary>
        private List<string> logsenvio = new List<string>();

        /// <summary>
        /// Clears the customer reference and runs Calcular once, so the totals and button
        /// visibility start from an empty slip.
        /// </summary>
        public EmitirRalroZa(EmitirRalroZaAct act)
        {
            RalroZaAct = act;
            RalroZaAct.tvcliente.Text = "";
            Calcular();
        }

        /// <summary>
        /// Entry point for the stake amount. Every change recalculates the totals immediately.
        /// </summary>
        public void SetValorEspecie(decimal vl)
        {
            VlRecebido = vl;
            Calcular();
        }

        /// <summary>
        /// Rebuilds a slip from a recovered bet, then triggers the finalize button so the normal
        /// confirmation flow starts at once.
        /// </summary>
        public void Recuperar(RecuperarApostaReq r, RecuperarApostaRespDetalhe d)
        {
            // A blank reference leaves whatever text the field already holds.
            if (r.Referencia != "")
            {
                RalroZaAct.tvcliente.Text = r.Referencia;
            }
            ClearOdds();

            // Each recovered odd goes through the normal toggle path. It is therefore subject to
            // the odd limit, same-event replacement and coverage rules, and it is dropped when its
            // event is absent from Contexto.Ctx.Eventos, because ClicouOddz returns early.
            foreach (var x in d.Esportiva.Odds)
            {
                ClicouOddxx(x.EventoId, null, x.MercadoId, x.Odd, x.Faixa, x.Cotacao);
            }
            SetValorEspecie(d.Esportiva.VlApostaBruta);
            PreVendaId = r.PreVendaId;
            // The stake is set before these assignments, so the Calcular run triggered by
            // SetValorEspecie does not depend on them.
            Origem = PreVendaId == 0 ? BelroVan.Pcl.Dto.Aposta.ENOrigem.Tablet : BelroVan.Pcl.Dto.Aposta.ENOrigem.PreVenda;
            ClienteId = PreVendaId == 0 ? 0 : d.Esportiva.ClienteId;

            // Simulates a tap, so recovery reuses whatever handler the activity attached to the
            // finalize button.
            RalroZaAct.ivfinalizar.PerformClick();
        }

        /// <summary>
        /// A pick matches only when event, market, odd and range all agree. The same market with
        /// another range counts as a different pick.
        /// </summary>
        public bool OddParticipa(long evid, int mercid, string odd, string fx)
        {
            var r = Odds.FirstOrDefault(x => x.EventoId == evid && x.MercadoId == mercid && x.Odd == odd && x.Faixa == fx);
            return r != null;
        }

        /// <summary>
        /// Refuses zero or negative prices, and refuses any addition once the agent's QtMaximaOdd
        /// is reached. The count is checked before same-event replacement, so at the limit even a
        /// swap within an event is refused.
        /// </summary>
        public bool OddPermitida(decimal cot)
        {
            return cot > 0 && Odds.Count < Contexto.Ctx.PadraoAgenteLogado.QtMaximaOdd;
        }

        private bool OddMesmoEventoExiste(long evid)
        {
            var r = Odds.FirstOrDefault(x => x.EventoId == evid);
            return r != null;
        }

        /// <summary>
        /// Removes every pick of the event, not only one. The event snapshot is dropped only when
        /// exactly one pick existed, which is the normal case because ClicouOddz keeps one pick per
        /// event.
        /// </summary>
        public void RetirarOdd(long evid)
        {
            if (Odds.Where(x => x.EventoId == evid).Count() == 1)
            {
                Eventos.RemoveAll(x => x.EI == evid);
            }
            Odds.RemoveAll(x => x.EventoId == evid);
            Calcular();
        }

        /// <summary>
        /// Drops picks and their snapshots without recalculating, so callers must run Calcular
        /// afterwards.
        /// </summary>
        private void ClearOdds()
        {
            foreach (var o in Odds)
            {
                Eventos.RemoveAll(x => x.EI == o.EventoId);
            }
            Odds.Clear();
        }

        /// <summary>
        /// Re-reads the current price of every pick from Contexto.Ctx.Eventos. loc records the last
        /// step reached and is shown in the toast if anything throws.
        /// </summary>
        public void RefreshOddsx2()
        {
            var loc = "aa";
            try
            {
                // Iterates a copy because RefreshOddx can remove entries from Odds during the
                // loop.
                var oddsarr = Odds.ToArray();
                foreach (var odd in oddsarr)
                {
                    loc = "bb";

                    var evt = Contexto.Ctx.Eventos.FirstOrDefault(x => x.EI == odd.EventoId);

                    loc = "cc";
                    if (evt != null)
                    {
                        loc = "dd";
                        // Market ids below 10000 are looked up in OsPM and the rest in OsAV, the
                        // same split used for coverage elsewhere.
                        if (odd.MercadoId < 10000)
                        {
                            loc = "ee";
                            var os = evt.OsPM.FirstOrDefault(x => x.MI == odd.MercadoId && x.Od == odd.Odd && x.Fa == odd.Faixa);
                            loc = "ff";

                            if (os != null)
                            {
                                // A closed, unavailable or non-ACTIVE market gets its price forced
                                // to 0 on the shared context object. RefreshOddx then treats 0 as
                                // removal of the pick.
                                if (os.St == EventoOdd.ENStatus.Fechada ||
                                    os.A == false ||
                                    os.StsM != EventoOdd.ENStatusMercado.ACTIVE)
                                {
                                    os.Co = 0;
                                }

                                loc = "gg";
                                // Picks whose event or odd no longer exists in the context are
                                // left untouched rather than removed.
                                RefreshOddx(odd.EventoId, odd.MercadoId, odd.Odd, odd.Faixa, os.Co, false);
                            }
                        }
                        else
                        {
                            loc = "rr";
                            var os = evt.OsAV.FirstOrDefault(x => x.MI == odd.MercadoId && x.Od == odd.Odd && x.Fa == odd.Faixa);
                            loc = "ss";

                            if (os != null)
                            {
                                if (os.St == EventoOdd.ENStatus.Fechada ||
                                    os.A == false ||
                                    os.StsM != EventoOdd.ENStatusMercado.ACTIVE)
                                {
                                    os.Co = 0;
                                }

                                loc = "tt";
                                RefreshOddx(odd.EventoId, odd.MercadoId, odd.Odd, odd.Faixa, os.Co, false);
                            }
                        }
                        loc = "ww";
                    }

                    loc = "yy";
                }
            }
            catch (Exception erro)
            {
                GToast.Show("Erro Refresh Odds loc: " + loc + " " + erro.Message);
            }

        }

        /// <summary>
        /// Applies one price update. An existing pick is repriced, or removed when vlcot is 0. A
        /// missing pick is offered to the toggle path. Afterwards the list adapter is refreshed and
        /// totals are recomputed. apenasnaaposta is not read here.
        /// </summary>
        public void RefreshOddx(long evtid, int mercid, string odd, string fx, decimal vlcot, bool apenasnaaposta = false)
        {
            var r = Odds.FirstOrDefault(x => x.EventoId == evtid && x.MercadoId == mercid && x.Odd == odd && x.Faixa == fx);
            if (r == null)
            {
                // A missing pick with price 0 adds nothing, because OddPermitida rejects zero.
                ClicouOddxx(evtid, null, mercid, odd, fx, vlcot);
            }
            else
            {
                if (vlcot == 0)
                {
                    // Only this pick is removed here. Its event snapshot stays in Eventos.
                    Odds.Remove(r);
                }
                else
                {
                    r.AtualizarOdd(vlcot);
                }
            }

            if (RalroZaAct != null && RalroZaAct.EventosAdp != null)
            {
                RalroZaAct.EventosAdp.NotifyDataSetChanged();
            }

            Calcular();
        }

        /// <summary>
        /// Resolves display names from the context before toggling. With no matching context odd
        /// the fallbacks are used: odd "1" and range "X" give the name "1 X", an empty market name,
        /// and the market id as the group name.
        /// </summary>
        public void ClicouOddxx(long evtid, Action apos, int mercid, string odd, string fx, decimal cot)
        {
            var grupo = mercid.ToString();
            var mercnm = "";
            var nm = odd + " " + fx;

            var evt = Contexto.Ctx.Eventos.FirstOrDefault(x => x.EI == evtid);
            if (evt != null)
            {
                // The same id split as in RefreshOddsx2 chooses which odds list to search.
                var os = (mercid < 10000 ? evt.OsPM : evt.OsAV).FirstOrDefault(x => x.MI == mercid &&
                                                                                   x.Od == odd &&
                                                                                   x.Fa == fx);
                if (os != null)
                {
                    mercnm = os.NmM;
                    nm = os.Nm;
                    grupo = os.NmG;
                }
            }


            ClicouOddz(evtid, apos, mercid, odd, fx, cot, mercnm, nm, grupo);
        }

        /// <summary>
        /// Toggles a pick. Clicking a pick already on the slip removes its whole event. Otherwise
        /// the pick is validated, conflicting picks are cleared, and the pick is added. loc tags
        /// the step shown in the error dialog.
        /// </summary>
        public void ClicouOddz(long evtid, Action apos, int mercid, string odd, string fx, decimal cot, string mercnm, string nm, string gruponm)
        {
            var loc = "1";
            try
            {
                var participa = OddParticipa(evtid, mercid, odd, fx);
                if (participa)
                {
                    loc = "2";
                    RetirarOdd(evtid);
                    if (apos != null)
                    {
                        // The callback runs after removal as well as after addition, so callers
                        // can refresh their own views either way.
                        apos();
                    }

                }
                else
                {
                    loc = "3";
                    if (OddPermitida(cot))
                    {
                        // Replacing within an event: a second market on the same event first
                        // removes the event's existing pick.
                        if (OddMesmoEventoExiste(evtid))
                        {
                            RetirarOdd(evtid);
                        }

                        // Coverage is derived from the id split. Example: existing pick on market
                        // 120 (PM) and a new click on market 10500 (AV) clears the whole slip
                        // before adding.
                        if (Odds.Count > 0)
                        {
                            var mcob0 = Odds[0].MercadoId < 10000 ? BelroVan.Pcl.Dto.Mercado.ENCobertura.PM : BelroVan.Pcl.Dto.Mercado.ENCobertura.AV;
                            var mcob1 = mercid < 10000 ? BelroVan.Pcl.Dto.Mercado.ENCobertura.PM : BelroVan.Pcl.Dto.Mercado.ENCobertura.AV;
                            if (mcob0 != mcob1)
                            {
                                ClearOdds();
                            }
                        }

                        loc = "4";
                        // Reuses the slip's own snapshot when present, so repeated picks on one
                        // event do not add duplicate entries to Eventos.
                        var evento = Eventos.FirstOrDefault(x => x.EI == evtid);
                        if (evento == null)
                        {
                            evento = Contexto.Ctx.Eventos.FirstOrDefault(x => x.EI == evtid);
                            if (evento == null)
                            {
                                return;
                            }

                            // Stores a Clone of the context event rather than the context instance
                            // itself.
                            evento = Contexto.Ctx.Eventos.FirstOrDefault(x => x.EI == evtid).Clone<EventoWorkForce>();
                            Eventos.Add(evento);
                        }

                        if (evento == null)
                        {
                            GToast.Show("Evento Descartado:" + evtid);
                            return;
                        }

                        // For events with TI 4391 any earlier picks are discarded, so this pick
                        // stands alone. Eventos is not pruned here.
                        if (evento.TI == 4391 && Odds.Count > 0)
                        {
                            Odds.Clear();
                            GToast.Show("Aposta indireta não permite casadinha");
                        }

                        loc = "5";
                        var odnew = new EmitirApostaOddAux();
                        odnew.EventoId = evento.EI;
                        odnew.MercadoId = mercid;
                        odnew.Odd = odd;
                        odnew.Faixa = fx;
                        odnew.Cotacao = cot;
                        odnew.InicioEvento = evento.Ini;
                        odnew.Nm = nm;
                        odnew.NmM = mercnm;
                        odnew.NmG = gruponm;

                        loc = "6";
                        Odds.Add(odnew);

                        loc = "7";
                        // Coverage follows the newest pick. The earlier checks ensure it agrees
                        // with any picks that remain.
                        Cobertura = odnew.Cobertura;
                        Calcular();

                        loc = "8";
                        if (apos != null)
                        {
                            apos();
                        }

                        loc = "9";
                    }
                }
            }
            catch (Exception erro)
            {
                GDialog.ShowErrorx(erro, "Click Odd " + loc);
            }
        }

        /// <summary>
        /// Recomputes every total from Odds, VlRecebido, VlRepasse and the logged agent's defaults,
        /// then refreshes the UI and raises CalculoChanged. Example: stake 10.00, fixed commission
        /// 0.50, rate 10 and repasse 0 give commission 0.50 + 1.00 = 1.50 and net 8.50. Odds 2.0
        /// and 1.5 give a prize of 25.50 and a rate of 3.00.
        /// </summary>
        public void Calcular()
        {
            var loc = "a";
            try
            {
                var ctx = Contexto.Ctx;
                loc = "a2";
                if (RalroZaAct != null)
                {
                    // Finalize appears only with at least one pick, an agent, and the
                    // EMITIRAPOSTA_WF permission. AtualizarUi then reapplies this with the busy
                    // flag added.
                    RalroZaAct.ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Odds.Count > 0 && ctx.HasAgente && ctx.PermissaoLiberada("EMITIRAPOSTA_WF"));
                }

                loc = "a3";
                // Without an agent the totals keep their previous values. Only the views are
                // refreshed.
                if (!ctx.HasAgente)
                {
                    AtualizarUi();
                    return;
                }
                var p = ctx.PadraoAgenteLogado;

                QtJogo = Odds.Count;
                VlApostaBruta = VlRecebido;
                // The fixed part is added unrounded, and the percentage part is rounded to 2
                // decimals.
                VlComissaoColocacao = p.VlComissaoColocacao + Math.Round(VlApostaBruta * p.TxComissaoColocacao / 100, 2);
                VlApostaLiquida = VlApostaBruta - VlComissaoColocacao - VlRepasse;

                loc = "a4";
                VlPremioCotado = 0;
                VlPremioMaximo = 0;
                if (Odds.Count > 0)
                {
                    // The prize is the net stake multiplied by every price. With no picks it stays
                    // 0.
                    VlPremioCotado = VlApostaLiquida;
                    foreach (var odd in Odds)
                    {
                        VlPremioCotado *= odd.Cotacao;
                        TxPremioCotado *= odd.Cotacao;
                    }
                }
                VlPremioCotado = Math.Round(VlPremioCotado, 2);
                // The rate is recomputed as prize divided by net stake, replacing the product
                // accumulated in the loop, and is 0 when the net stake is 0 to avoid dividing by
                // zero.
                TxPremioCotado = VlApostaLiquida == 0 ? 0 : Math.Round(VlPremioCotado / VlApostaLiquida, 2);

                loc = "a5";
                VlPremioMaximo = VlPremioCotado;


                decimal vlmaximopremiodomcob;
                // PM uses VlMaximoPremio, and any other coverage uses VlMaximoPremioAV. Example:
                // prize 25.50 with a ceiling of 20.00 gives VlPremioMaximo 20.00.
                vlmaximopremiodomcob = Cobertura == BelroVan.Pcl.Dto.Mercado.ENCobertura.PM ? p.VlMaximoPremio : p.VlMaximoPremioAV;
                if (VlPremioCotado > vlmaximopremiodomcob)
                {
                    VlPremioMaximo = vlmaximopremiodomcob;
                }

                loc = "a6";
                AtualizarUi();

                loc = "a7";
                if (RalroZaAct != null && RalroZaAct.EventosAdp != null)
                {
                    RalroZaAct.EventosAdp.NotifyDataSetChanged();
                }

                loc = "a8";
                if (CalculoChanged != null)
                {
                    CalculoChanged(this, new EventArgs());
                }


            }
            catch (Exception erro)
            {
                // Errors are only toasted with the step tag, so totals may be left partly updated.
                GToast.Show("Erro calc " + erro.Message + " " + loc);
            }

        }

        /// <summary>
        /// Copies the totals into the views. Both action buttons are hidden while Aposta.Ocupado is
        /// set, which keeps a second submission from starting.
        /// </summary>
        private void AtualizarUi()
        {
            if (RalroZaAct != null)
            {

                // An empty slip shows a blank count rather than "0".
                RalroZaAct.tvjogos.Text = QtJogo == 0 ? "" : QtJogo.ToString("n0");
                RalroZaAct.tvvaloraposta.Text = "R$ " + VlApostaBruta.ToString("#,##0.00");
                RalroZaAct.tvvalorpremio.Text = "R$ " + VlPremioMaximo.ToString("#,##0.00");
                RalroZaAct.ivexcluir.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(QtJogo > 0 && !Aposta.Ocupado);
                RalroZaAct.ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(!Aposta.Ocupado && Odds.Count > 0 &&
                        Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRAPOSTA_WF"));

            }
        }

        /// <summary>
        /// Throws on the first failed rule: pick count within the agent's minimum and maximum,
        /// prize and rate within a fixed upper bound, stake within the limits for the current
        /// coverage, and the received cash equal to the gross stake.
        /// </summary>
        public void Validar(EmitirApostaReq r)
        {
            if (r.QtJogo < Contexto.Ctx.PadraoAgenteLogado.QtMinimaOdd)
            {
                throw new Exception("Qt Mínima de Jogos:" + Contexto.Ctx.PadraoAgenteLogado.QtMinimaOdd);
            }

            if (r.QtJogo > (Contexto.Ctx.PadraoAgenteLogado.QtMaximaOdd))
            {
                throw new Exception("Qt Máxima de Jogos:" + Contexto.Ctx.PadraoAgenteLogado.QtMaximaOdd);
            }

            if (r.VlPremioCotado > 999999999999999)
            {
                throw new Exception("Vl Prm Máx Excedido-Reduza A Qtd de Odds");
            }

            if (r.TxPremioCotado > 999999999999999)
            {
                throw new Exception("Tx Prm Máx Excedida-Reduza A Qtd de Odds");
            }

            // Coverage PM uses the plain stake limits. Every other coverage uses the AV limits.
            if (Cobertura == BelroVan.Pcl.Dto.Mercado.ENCobertura.PM)
            {

                if (r.VlApostaBruta < Contexto.Ctx.PadraoAgenteLogado.VlMinimoAposta)
                {
                    throw new Exception("Vl Mínimo da Aposta:" + Contexto.Ctx.PadraoAgenteLogado.VlMinimoAposta.ToString("#,##0.00"));
                }

                if (r.VlApostaBruta > Contexto.Ctx.PadraoAgenteLogado.VlMaximoAposta)
                {
                    throw new Exception("Vl Máximo da Aposta:" + Contexto.Ctx.PadraoAgenteLogado.VlMaximoAposta.ToString("#,##0.00"));
                }

            }
            else
            {

                if (r.VlApostaBruta < Contexto.Ctx.PadraoAgenteLogado.VlMinimoApostaAV)
                {
                    throw new Exception("Vl Mínimo da Aposta:" + Contexto.Ctx.PadraoAgenteLogado.VlMinimoApostaAV.ToString("#,##0.00"));
                }

                if (r.VlApostaBruta > Contexto.Ctx.PadraoAgenteLogado.VlMaximoApostaAV)
                {
                    throw new Exception("Vl Máximo da Aposta:" + Contexto.Ctx.PadraoAgenteLogado.VlMaximoApostaAV.ToString("#,##0.00"));
                }
            }
            // Since Calcular copies VlRecebido into the gross stake, this fails only if the two
            // diverge between Calcular and this check.
            if (VlRecebido != r.VlApostaBruta)
            {
                throw new Exception("Vl Aposta: " + r.VlApostaBruta.ToString("n2") + " Vl Fin: " + VlRecebido.ToString("n2"));
            }

        }

        /// <summary>
        /// Shows the confirmation with the gross stake and the agent's confirmation threshold. The
        /// confirmed config is then handed to EnviarRequisicaox, with no prior duplicate
        /// authorization.
        /// </summary>
        public void SolicitarConfirmacaox(GActivity act, string msg)
        {

            Aposta.SolicitarConfirmacaox(TipoAposta.ENTipo.AE, act, msg, VlApostaBruta,
                Contexto.Ctx.PadraoAgenteLogado.VlApostaAConfirmar, async (c) =>
                {
                    await EnviarRequisicaox(act, c, false);
                }, "Enviando a Aposta");


        }

        /// <summary>
        /// Prepares and validates the request, guards against resubmitting the last successful bet,
        /// and dispatches it either at once (PM) or after a countdown (other coverage). Any failure
        /// here resets the busy flag, closes the progress dialog and shows the error.
        /// </summary>
        public async Task EnviarRequisicaox(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada)
        {
            try
            {
                // A positive service cost is applied as repasse. The second condition lets a cost
                // of 0 clear a repasse left from an earlier attempt. Example: cost 2.00 on the
                // slip above gives net 10.00 - 1.50 - 2.00 = 6.50.
                if (cfgconf.GetCustoServicos() > 0 || VlRepasse != 0)
                {
                    VlRepasse = cfgconf.GetCustoServicos();
                    Calcular();
                }

                // AE when the first pick is PM, otherwise AV. An empty slip also yields AV.
                var tipo = Odds.Count > 0 && Odds[0].Cobertura == BelroVan.Pcl.Dto.Mercado.ENCobertura.PM ? TipoAposta.ENTipo.AE : TipoAposta.ENTipo.AV;

                Calcular();
                var Req = new EmitirApostaReq();
                Req.Origem = this.Origem;
                // Printing tests the printer connection before anything is sent, so a printer
                // failure aborts in the outer catch without contacting the server.
                if (cfgconf.DestinoSlip == BelroVan.Pcl.Dto.Aposta.ENDestinoSlip.Impressao)
                {
                    GToast.Show("Testando Impressora...");
                    await GPrinter.Criar().TesteConexaoz();
                    Req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
                }
                else
                {
                    Req.ModeloImpressora = BelroVan.Pcl.Dto.Impressora.ENModelo.Nenhuma;
                }
                Req.Odds = new List<EmitirApostaOdd>();
                Req.Localizacao = Utils.CriarLocalizacao();
                Req.ClienteId = (int)this.ClienteId;
                Req.AgenciaId = Contexto.Ctx.AuthResp.ConfigsAgente.Agencia.AgenciaId;
                Req.AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.QtJogo = this.QtJogo;
                Req.VlApostaBruta = this.VlApostaBruta;
                Req.VlComissaoColocacao = this.VlComissaoColocacao;
                Req.VlRepasse = this.VlRepasse;
                Req.VlApostaLiquida = this.VlApostaLiquida;
                // Picks are sent ordered by event start, then by event id.
                Req.Odds = Odds.OrderBy(x => x.InicioEvento).ThenBy(x => x.EventoId).ToList().Clone<List<EmitirApostaOdd>>();
                Req.TxPremioCotado = TxPremioCotado;
                Req.VlPremioCotado = this.VlPremioCotado;
                Req.VlPremioMaximo = this.VlPremioMaximo;
                if (RalroZaAct != null)
                {
                    Req.Referencia = RalroZaAct.tvcliente.Text;
                }
                Req.VlRecebido = this.VlRecebido;
                Req.FinalizadoraId = Finalizadora.FinalizadoraIdEspecie;
                Req.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                Req.Observacao = "";
                Req.ModoOperacao = Contexto.Ctx.ModoOperacao;
                Req.TipoApostaId = tipo;
                Req.DestinoSlip = cfgconf.DestinoSlip;
                Req.VersaoJogo = "1";
                Req.Telefone = cfgconf.NumeroTelefone;
                Req.Processamento = cfgconf.GetProcessamento();
                Req.PreVendaId = PreVendaId;

                Validar(Req);

                // The hash of this request is compared with the hash saved after the last
                // successful send.
                var hashaposta = Req.GetMD5DuplicidadeHash();

                if (Contexto.Ctx.ConfigApp.Load("hashultimaae", "", true) == hashaposta)
                {
                    if (apostaigualautorizada)
                    {
                        Req.Processamento += "#igualaut#";
                    }
                    else
                    {
                        // An identical bet pauses here. Confirming clears nothing, re-enters with
                        // apostaigualautorizada true and appends "#igualaut#" to Processamento.
                        // Cancelling does nothing further.
                        Aposta.Ocupado = false;
                        act.HideProgressDialog();
                        Aposta.SolicitarConfirmacaoApostaIgual(act, async (c) =>
                           {
                               Aposta.Ocupado = true;
                               await EnviarRequisicaox(act, cfgconf, true);
                           },
                           async (c) =>
                           {

                           });
                        return;
                    }
                }

                if (Contexto.Ctx.ModoOperacao == ENModoOperacao.Treinamento)
                {
                    GToast.Show("Aposta Em MODO TREINAMENTO", false);
                }

                // The last-document type is blanked before sending and set to "ae" only after a
                // successful response.
                Contexto.Ctx.SaveTpUltDoc("");
                Req.Nsu2 = Contexto.Ctx.GetNsuNow();

                logsenvio.Clear();

                // An empty pick list throws here and is handled by the outer catch.
                if (Req.Odds[0].Cobertura == BelroVan.Pcl.Dto.Mercado.ENCobertura.PM)
                {
                    try
                    {
                        await EnviarRequisicaoCore(act, cfgconf, Req, hashaposta, apostaigualautorizada, false);
                    }
                    catch (Exception e)
                    {
                        act.HideProgressDialog();
                        Aposta.Ocupado = false;
                        GDialog.ShowErrorx(act, e, "Falha Enviando a Aposta");
                    }
                }
                else
                {
                    // The configured delay is divided by 1000 and truncated. For example 3500
                    // becomes 3, so the dialog shows 3, 2, 1 and the send happens on the fourth
                    // tick.
                    var espera = decimal.ToInt32(Contexto.Ctx.AuthResp.ConfigsComum.TempoAtrasoEnvioAV / 1000);
                    GTimer Ti = null;
                    Ti = new GTimer("Espera", async () =>
                    {
                        // The timer is stopped before sending so the request is posted once.
                        // Errors while stopping it are swallowed.
                        if (espera == 0)
                        {
                            try
                            {
                                if (Ti != null)
                                {
                                    Ti.Stop();
                                    Ti = null;
                                }
                            }
                            catch (Exception er)
                            {
                                Utils.Nada(er);
                            }
                            try
                            {
                                await EnviarRequisicaoCore(act, cfgconf, Req, hashaposta, apostaigualautorizada, false);
                            }
                            catch (Exception e)
                            {
                                act.HideProgressDialog();
                                Aposta.Ocupado = false;
                                GDialog.ShowErrorx(act, e, "Falha Enviando a Aposta");
                            }
                        }
                        else
                        {
                            act.SetMessageProgressDialog("<font color='red'><big>Enviando Aposta ... Aguarde(" + espera + ")</big></font>");
                            espera--;
                        }
                    }, 0);
                    Ti.xStart(1, true);
                }
            }
            catch (Exception erro)
            {
                // Failures after the countdown starts are reported by the inner catch blocks, not
                // by this one.
                AtualizarUi();
                act.HideProgressDialog();
                Aposta.Ocupado = false;
                GDialog.ShowErrorx(act, erro, "Falha Enviando a Aposta");

            }
        }

        /// <summary>
        /// Sends the collected lines newest first, tagged with the NSU. The bet id is 0 when no
        /// response exists.
        /// </summary>
        private void EnviarLogsEnvio(EmitirApostaReq Req, EmitirApostaResp resp)
        {
            for (int i = logsenvio.Count - 1; i >= 0; i--)
            {
                if (resp == null)
                {
                    Aposta.EnviarLog(0, logsenvio[i], Req.Nsu2);
                }
                else
                {
                    Aposta.EnviarLog(resp.ApostaId, logsenvio[i], Req.Nsu2);
                }
            }
        }

        /// <summary>
        /// Posts the request and handles the outcome. enviada marks the point after which the
        /// server has accepted the bet, so later errors are reported as already registered instead
        /// of offering a retry.
        /// </summary>
        private async Task EnviarRequisicaoCore(GActivity act, ConfigConfirmacaoAposta cfgconf, EmitirApostaReq Req, string hashaposta, bool apostaigualautorizada, bool retry)
        {

            var rest = Contexto.Ctx.RestClient;

            bool enviada = false;
            try
            {
                // Only retries reopen the progress dialog, because the first attempt runs under
                // the dialog opened by the confirmation flow.
                if (retry)
                {
                    act.ShowProgressDialog("Enviando a Aposta", true);
                }
                var ApostaResp = await rest.Post<EmitirApostaReq, EmitirApostaResp>("api/v1/root/aposta/emitir", Req);

                Aposta.Ocupado = false;

                // A response with adjusted odds means the bet was not issued. Accepting applies
                // each adjusted price (0 removes the pick), toasts any rejection text and re-taps
                // finalize to restart the flow. Declining leaves the slip as it is.
                if (ApostaResp.OddsAjustadas != null && ApostaResp.OddsAjustadas.Count > 0)
                {
                    act.HideProgressDialog();
                    Aposta.Ocupado = false;

                    var m = "";
                    if (ApostaResp.MensagemServidor != "")
                    {
                        m = ApostaResp.MensagemServidor;
                    }

                    GDialog.ShowOptions(m, "ALERTA", "ACEITAR", () =>
                    {
                        if (Odds.Count > 0)
                        {
                            foreach (var o in Odds)
                            {
                                // Direction markers are reset before the new prices are applied.
                                o.Di = EventoOddRootWorkForce.ENDirecao.Indefinido;
                            }
                            foreach (var o in ApostaResp.OddsAjustadas)
                            {
                                m = o.Rejeicao;
                                RefreshOddx(o.EventoId, o.MercadoId, o.Odd, o.Faixa, o.Cotacao);
                                if (m != "")
                                {
                                    GToast.Show(o.Rejeicao);
                                }
                            }

                            if (RalroZaAct != null)
                            {
                                RalroZaAct.ivfinalizar.PerformClick();
                            }

                        }
                    }, "DESISTIR", () => { return; });
                    return;
                }

                enviada = true;
                // Earlier failure logs are flushed only once a later attempt succeeds, with a
                // closing line appended.
                if (logsenvio.Count > 0)
                {
                    logsenvio.Add("Resposta do servidor agora chegou no tablet ok");
                    EnviarLogsEnvio(Req, ApostaResp);
                }

                // For an authorized duplicate, both the new bet and the previously saved bet
                // receive cross-reference log entries. Failures here are only toasted.
                if (apostaigualautorizada)
                {
                    try
                    {
                        Aposta.EnviarLog(ApostaResp.ApostaId, "Aposta igual a anterior confirmada p/agente [igualant:sim]");
                        var ApostaRespAnt = Contexto.Ctx.ConfigApp.Load("ultimaaeresp", null, true).DeserializeFromString<EmitirApostaResp>();
                        Aposta.EnviarLog(ApostaRespAnt.ApostaId, "Aposta igual a posterior confirmada p/agente [igualpost:sim]");
                    }
                    catch (Exception er)
                    {
                        GToast.Show(er, "Logando Igual Autorizada");
                    }
                }

                // The response and hash are saved only after success, so the next identical
                // request is detected as a duplicate of this one.
                Contexto.Ctx.ConfigApp.Save("ultimaaeresp", ApostaResp.SerializeToString());
                Contexto.Ctx.SaveTpUltDoc("ae");
                Contexto.Ctx.ConfigApp.Save("hashultimaae", hashaposta);

                GToast.Show("Aposta: " + ApostaResp.Localizador.GetMascaraLocalizador() + Environment.NewLine + "Sld Disp:" + ApostaResp.SaldoLimite.ToString("n2"));
                // The slip is reset before the output step, so a printing or sharing failure does
                // not leave the picks on screen.
                ResetAposta(Req);
                await DirecionarSlip(act, ApostaResp, false, "");

                act.HideProgressDialog();
                Aposta.TratarRetornoProcessamento(ApostaResp);

            }
            catch (Exception erro)
            {
                // After acceptance only a toast is shown, since retrying would submit the bet
                // again.
                if (enviada)
                {
                    act.HideProgressDialog();
                    Aposta.Ocupado = false;
                    GToast.Show(erro, "Aposta registrada no servidor", true);
                    return;
                }

                // Before acceptance the error is logged and the agent chooses between retrying
                // with the same request, NSU and hash, or giving up. Giving up flushes the logs
                // without a bet id and clears the slip.
                logsenvio.Add("Houve um erro enviando a aposta para os nosso servidores." + erro.Message + " " + erro.StackTrace.ToString());
                act.HideProgressDialog();
                Aposta.Ocupado = false;
                GDialog.ShowOptions(Contexto.TopActivity, "Houve um erro enviando a aposta para os nosso servidores." + Environment.NewLine + Environment.NewLine + erro.Message, "Atenção!!!", "Repetir", async () =>
                {
                    await EnviarRequisicaoCore(act, cfgconf, Req, hashaposta, apostaigualautorizada, true);
                }, "Desistir\nExcluir Jogo",

                () =>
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
        /// Routes the slip by the destination the server returned: print, share an image, or share
        /// a link. Any other destination produces no output.
        /// </summary>
        public static async Task DirecionarSlip(GActivity act, EmitirApostaResp rs, bool reimprimindo, string motivo)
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
                await Aposta.CompartilharLinkx(act, new List<long>() { rs.ApostaId }, "Sample Odds\n" + rs.UrlConsulta + "\n\n", reimprimindo, "");
            }
        }

        /// <summary>
        /// Downloads the bet image and opens the share sheet, logging start, success or failure. On
        /// failure the agent can retry, and the retry is logged as a reshare.
        /// </summary>
        private static async Task CompartilharImagem(GActivity act, EmitirApostaResp rs, bool reimprimindo, string motivo)
        {
            var logmotivo = (reimprimindo ? "Recompartilhamento" : "Compartilhamento") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {
                GToast.Show("Baixando imagens...");
                Aposta.EnviarLog(rs.ApostaId, logmotivo + " [selecionou compartilhar imagem]");
                await Utils.ShareImagesx(act, new Dictionary<string, string>() { { rs.ApostaId.ToString(), "api/v1/resources/apostas/" + rs.ApostaId + "/png" } }, "Apostas");
                Aposta.EnviarLog(rs.ApostaId, logmotivo + " [fin:ok]");
                act.HideProgressDialog();
            }
            catch (Exception erro)
            {
                Aposta.EnviarLog(rs.ApostaId, logmotivo + " [err:erro compartilhando]");
                act.HideProgressDialog();
                Utils.Nada(erro);
                GDialog.ShowOptions(act, "Erro Compartilhando Aposta", "Sample Odds", "Repetir", async () =>
                {
                    act.ShowProgressDialog("Compartilhando a Aposta", true);
                    await CompartilharImagem(act, rs, true, motivo);

                }, "Desistir", () =>
                {
                    Aposta.EnviarLog(rs.ApostaId, logmotivo + " [fin:desistiu]");
                });
            }
        }

        /// <summary>
        /// Clearing is delegated to the activity's EmitirAposta. Nothing happens without an
        /// activity.
        /// </summary>
        private void ResetAposta(EmitirApostaReqBase Req)
        {

            if (RalroZaAct != null)
            {
                RalroZaAct.EmitirAposta();
            }
        }

        /// <summary>
        /// Prints the server-provided script and logs the result. On failure the agent can retry,
        /// with the retry flagged as a reprint, or give up, which is logged.
        /// </summary>
        private static async Task Imprimir(GActivity act, long id, Slip s, bool reimprimindo, string motivo)
        {
            var logmotivo = (reimprimindo ? "Reimpressão" : "Impressão") + (motivo == "" ? "" : " [mot:" + motivo + "]");
            try
            {
                GToast.Show("Imprimindo...");
                await GPrinter.Criar().Imprimir(s.Script, false, reimprimindo);
                Aposta.EnviarLog(id, logmotivo + " [fin:ok]");
                act.HideProgressDialog();
            }
            catch (Exception erro)
            {
                Aposta.EnviarLog(id, logmotivo + " [err:erro imp]");
                act.HideProgressDialog();
                Utils.Nada(erro);
                GDialog.ShowOptions(act, "Erro Imprimindo", "Sample Odds", "Repetir", async () =>
                {
                    act.ShowProgressDialog("Imprimindo a Aposta", true);
                    await Imprimir(act, id, s, true, motivo);

                }, "Desistir", () =>
                {
                    Aposta.EnviarLog(id, logmotivo + " [fin:desistiu]");
                });
            }

        }
    }
}
