/*
 * Loads a draft statement from the server for the agency in a CriarPrestacaoContasAct screen,
 * keeps its totals current in that screen's views, and posts the finished statement back. The
 * statement is made of detail lines, per-event summaries and balances. SetAct must attach the
 * activity and Carregarz must run before Calcular does anything, since Calcular returns early
 * until RascunhoReq exists. SumarizePC rebuilds the summaries, debit, credit and final balance
 * from the detail lines, and Calcular then shows them and raises CalculoChanged. EnviarRequisicao
 * submits Pc, prints it and closes the screen once the user confirms.
 */
namespace com.obvovio.droid.agent
{
    using System;
    using System.Linq;
    using System.Threading.Tasks;
    using Android.App;
    using Android.Content;
    using Android.OS;
    using Android.Preferences;
    using Android.Runtime;
    using Android.Widget;
    using BelroVan.Pcl.Dto;

    public class CriarPrestacaoContas
    {
        private CriarPrestacaoContasAct act;

        /// <summary>
        /// Assigned at the start of Carregarz, and Calcular treats null here as not loaded yet.
        /// </summary>
        public PrestacaoContasRascunhoReq RascunhoReq;

        public BelroVan.Pcl.Dto.PrestacaoContas Pc;

        /// <summary>
        /// Copied right after the server response, before any line is unmarked or the status is
        /// changed, so it keeps the values as received.
        /// </summary>
        public BelroVan.Pcl.Dto.PrestacaoContas InitialPc;

        /// <summary>
        /// Static, so all instances share it and each SumarizePC call overwrites it. It sums every
        /// detail value, executed or not, and leaves out the initial balance.
        /// </summary>
        public static decimal VlSaldoFinalGeral;

        /// <summary>
        /// Calcular returns at once here because RascunhoReq is still null.
        /// </summary>
        public CriarPrestacaoContas()
        {
            this.Calcular();
        }

        public void SetAct(CriarPrestacaoContasAct act)
        {
           
            this.act = act;
            this.Calcular();
        }

        public async Task Carregarz()
        {
            try
            {

                this.RascunhoReq = new PrestacaoContasRascunhoReq();
                // Both the supervisor and the user are set to the logged-in user's id.
                this.RascunhoReq.SupervisorId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                this.RascunhoReq.AgenciaId = this.act.Agencia.AgenciaId;
                this.RascunhoReq.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                this.RascunhoReq.Localizacao = Utils.CriarLocalizacao();
                // The request is a draft only when the context has no supervisor.
                this.RascunhoReq.Rascunho = !Contexto.Ctx.HasSupervisor;
                this.act.ShowProgressDialog(string.Empty, true);
                this.Pc = await Contexto.Ctx.RestClient.Post<PrestacaoContasRascunhoReq, BelroVan.Pcl.Dto.PrestacaoContas>("api/v1/root/prestacaocontas/rascunho", this.RascunhoReq);
                this.act.HideProgressDialog();
                this.InitialPc = Utils.Clone<BelroVan.Pcl.Dto.PrestacaoContas>(this.Pc);
                this.Pc.StatusApanha = BelroVan.Pcl.Dto.PrestacaoContas.ENStatusApanha.Pendente;
                // Lines with event 5 whose absolute value reaches the agent's threshold and whose
                // history lacks the marker text start unexecuted, so they add to no totals until
                // they are checked again. ToList copies the matches before any of them is changed.
                foreach (var d in this.Pc.Detalhes.Where(x => x.EventoTesourariaId == 5 && Extensions.Abs(x.Valor) >= this.act.PadraoAgente.ValidarPagamentoPremioAcimaDe && x.Historico.IndexOf("#D:C#") == -1).ToList())
                {
                    d.Executado = false;
                }
                
                this.act.RefreshUi();
                this.Calcular();
            }
            catch (Exception e)
            {
                // Hides the progress dialog before the exception leaves, so a failed load does not
                // leave it open.
                this.act.HideProgressDialog();
                throw e;
            }
        }

        public bool Carregado()
        {
            return this.Pc != null;
        }

        public void Calcular()
        {

            if (this.RascunhoReq == null)
            {
                return;
            }

            // salvar holds the last step reached and is appended to the toast, so an error shows
            // its stage. For example, "a21" means SumarizePC failed, such as on a detail with no
            // matching resumo.
            var salvar = "a";
            try
            {
                salvar = "a21";
                CriarPrestacaoContas.SumarizePC(this.Pc);
                // Shows the previous statement's start time only when a previous id exists, that
                // is, when it is nonzero.
                this.act.tvobs2.Text = this.Pc.PrestacaoContasIdAnterior == 0 ? "" : " (PC Ant: " + this.Pc.InicioMovimento.ToString("dd/MM/yyyy HH:mm") + ")";
                // Commission values are summed and negated, so commissions of -30 and -20 show as
                // 50.00.
                var saldocomissao = decimal.MinusOne * this.act.GetComissoes().Sum(x=>x.Valor);
                this.act.tvsldcom.Text = saldocomissao.ToString("#,##0.00");
                this.act.tvsldcomobs.Text = this.act.xPagandoComissao ? "Pagando" : "Retendo";
                this.act.tvsldini.Text = "R$ " + this.Pc.VlSaldoInicial.ToString("#,##0.00");
                this.act.tvsldiniobs.Text = this.Pc.DevedorInicial;
                salvar = "a23";
                // Shows the total over all lines, while tvsldfinval below shows VlSaldoFinal,
                // which counts only executed lines on top of the initial balance.
                this.act.tvsldfin.Text = "R$ " + CriarPrestacaoContas.VlSaldoFinalGeral.ToString("#,##0.00");
                this.act.tvsldfinobs.Text = this.Pc.DevedorFinal;
                this.act.tvsldfinval.Text = "R$ " + this.Pc.VlSaldoFinal.ToString("#,##0.00");
                this.act.tvsldfinvalobs.Text = this.Pc.DevedorFinal;

                salvar = "a24";
                // An adapter may not exist yet, so each one is checked before it is told to
                // redraw.
                if (this.act.pcradp != null)
                {
                    this.act.pcradp.NotifyDataSetChanged();
                }

                if (this.act.pcdadp != null)
                {
                    this.act.pcdadp.NotifyDataSetChanged();
                }

                salvar = "a25";

                // Raised only after every view has been updated.
                if (this.CalculoChanged != null)
                {
                    this.CalculoChanged(this, new EventArgs());
                }

                salvar = "a26";
            }
            catch (Exception e)
            {
                GToast.Show(e.Message + " "+salvar, true, ToastLength.Short);
            }
        }

        public delegate void CalculoChangedEventHandler(object sender, EventArgs v);

        public event CalculoChangedEventHandler CalculoChanged;

        public void Validar()
        {
            this.Calcular();
        }

        public async Task EnviarRequisicao()
        {
            // The last document type is cleared first and set to "prestacaocontas" only after the
            // server returns an id, so a failed send leaves it empty.
            Contexto.Ctx.SaveTpUltDoc("");
            this.Pc.Observacao = ((TextView)this.act.btobs).Text;

            try
            {
                this.act.ShowProgressDialog(string.Empty,true);
                var pcid = await Contexto.Ctx.RestClient.Post<BelroVan.Pcl.Dto.PrestacaoContas, long>("api/v1/root/prestacaocontas", this.Pc);
                this.act.HideProgressDialog();
                Contexto.Ctx.ConfigApp.Save("ultimaprestacaocontasresp",pcid.ToString(), true);
                Contexto.Ctx.SaveTpUltDoc("prestacaocontas");
                PrestacaoContas.EnviarLog(pcid, "Resposta Recebida no Device");
                await CriarPrestacaoContasAct.ImprimirPrestacaoContas(pcid);
                await this.act.CriarPcz();
                // The activity closes only when the user presses OK.
                GDialog.ShowOptions("P.Contas:"+pcid, "Prestação de Contas", "OK", () =>
                {
                    this.act.Finish();
                });
                // An open agency panel is refreshed only if it shows the same agency as this
                // statement.
                if (PainelAgenciaAct.Current != null && PainelAgenciaAct.Current.AgenciaId == this.Pc.AgenciaId)
                {
                    await PainelAgenciaAct.Current.ShowDetalhes(true);
                }
            }
            catch (Exception f)
            {
                this.act.HideProgressDialog();
                GDialog.ShowErrorx(this.act, f, "Falha Enviando a PC Finalização");
            }
        }

        /// <summary>
        /// Recomputes every total from scratch. For example, with an initial balance of 100,
        /// executed lines of +50 and -30 and an unexecuted line of -20, the credit is 50, the debit
        /// is 30, the final balance is 120 and VlSaldoFinalGeral is 0.
        /// </summary>
        public static void SumarizePC(BelroVan.Pcl.Dto.PrestacaoContas pc)
        {
            pc.VlDebito = decimal.Zero;
            pc.VlCredito = decimal.Zero;
            pc.VlSaldoFinal = decimal.Zero;
            VlSaldoFinalGeral = decimal.Zero;
           
            // Reset resumos
            foreach (var r in pc.Resumos)
            {
                r.Valor = decimal.Zero;
                r.QuantidadeDetalhes = 0;
                r.QuantidadeExecutada = 0;
            }

            // Sum detalhes in the resumo
            foreach (var d in pc.Detalhes)
            {
                var r = pc.Resumos.FirstOrDefault(x => x.EventoTesourariaId == d.EventoTesourariaId);
                if (r == null)
                {
                    // A detail whose event has no resumo stops the sum here, leaving the totals
                    // only partly computed.
                    throw new Exception("ev Nao d:" + d.EventoTesourariaId);
                }

                r.QuantidadeDetalhes++;    
                if (d.Executado == true)
                {
                    r.QuantidadeExecutada++;
                    r.Valor += d.Valor;
                    if (d.Valor >= decimal.Zero)
                    {
                        pc.VlCredito += d.Valor;
                    }
                    else
                    {
                        pc.VlDebito += decimal.MinusOne * d.Valor;
                    }
                }

                // Added for every line, whether executed or not.
                VlSaldoFinalGeral += d.Valor;
            }

            pc.VlSaldoFinal = pc.VlSaldoInicial - pc.VlDebito + pc.VlCredito;
        }
    }
}
