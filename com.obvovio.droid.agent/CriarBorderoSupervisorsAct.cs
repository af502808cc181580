/*
 * Builds one supervisor settlement from a period and a cash account, in the order draft, review,
 * send, print. Changing the period or the account clears the current draft through SetBordero, and
 * the send button is shown only while a draft exists, so only the draft on screen can be sent.
 * Enviar posts that draft, saves its id and marks it as the last printed document type, then
 * prints its slip. SolicitarReimpressao uses those two saved values to reprint later from any
 * screen.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

using Android.App;
using Android.Content.PM;
using Android.OS;
using Android.Views;
using Android.Widget;

using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// The supervisor's settlement report (borderô) for a period: the server drafts it from the
    /// supervisor's account into the chosen cash account, the user sends it, and its slip prints.
    /// The supervisor comes in the "SupervisorDetalhe" extra.
    /// </summary>
    [Activity(Label = "Borderô", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = ConfigChanges.KeyboardHidden)]
    public class CriarBorderoSupervisorsAct : GActivity
    {
        /// <summary>
        /// Supplies the start and end dates of the draft request.
        /// </summary>
        PeriodoPicker perpk;
        ListView lv;
        Button btfinalizar;
        SupervisorBaseWorkForce SupervisorWf;
        List<UsuarioContaTesourariaWorkforce> contas;
        int contaCaixaId;
        /// <summary>
        /// The draft being reviewed, or null when there is none. It is changed only through
        /// SetBordero.
        /// </summary>
        BorderoSupervisor Bordero;

        protected override void OnCreate(Bundle bundle)
        {
            // Records the last stage reached, so the error dialog shows where creation failed.
            string loc = "a";
            try
            {
                base.OnCreate(bundle);
                SetContentView(Resource.Layout.criarborderosupervisor);
                xabivback.Visibility = ViewStates.Visible;
                SetTitulo("Borderô");
                loc = "a01";
                Button btperiodo = FindViewById<Button>(Resource.Id.btperiodo);
                Spinner spcaixa = FindViewById<Spinner>(Resource.Id.spcaixa);
                Button btcalcular = FindViewById<Button>(Resource.Id.btcalcular);
                btfinalizar = FindViewById<Button>(Resource.Id.btfinalizar);
                lv = FindViewById<ListView>(Resource.Id.lv);
                // Hidden until Calcular returns a draft.
                btfinalizar.Visibility = ViewStates.Gone;

                SupervisorWf = this.GetObjeto<SupervisorBaseWorkForce>("SupervisorDetalhe", null);
                // Thrown before any handler is wired, so after the error dialog the screen stays
                // inert.
                if (SupervisorWf == null)
                    throw new Exception("Supervisor Não Informado");

                loc = "a02";
                // A changed period drops the draft, so what is sent always matches the period shown.
                perpk = new PeriodoPicker(this, btperiodo, DateTime.Now.Date, DateTime.Now.Date, DateTime.Now.Date.AddDays(-30), DateTime.Now.Date, 30, "Período", () => { SetBordero(null); });

                // The cash account is one of the user's enabled treasury accounts; position 0 is
                // taken until another is picked.
                contas = Contexto.Ctx.AuthResp.ConfigsUsuario.ContasTesourariaHabilitadas;
                // Position 0 is read directly, so an empty account list throws here and the catch
                // shows the error.
                contaCaixaId = contas[0].ContaTesourariaId;
                // The spinner items follow the order of contas, so a selected position indexes
                // contas directly.
                spcaixa.Adapter = new ArrayAdapter<string>(this, Resource.Layout.telax_textview_centered_justified, contas.Select(x => x.Nome).ToArray());
                spcaixa.ItemSelected += (object s, AdapterView.ItemSelectedEventArgs e) =>
                {
                    contaCaixaId = contas[e.Position].ContaTesourariaId;
                    SetBordero(null);
                };

                btcalcular.Click += async (s, e) => await Calcular();
                btfinalizar.Click += (s, e) =>
                {
                    // The button is visible only while Bordero is set, so the dates shown here
                    // exist.
                    GDialog.ShowOptions(this, "Enviar Borderô de " + Bordero.DataInicial.ToString("dd/MM") + " a " + Bordero.DataFinal.ToString("dd/MM"), "Borderô", "Enviar", async () =>
                    {
                        await Enviar();
                    }, "Não", () =>
                    {
                    });
                };
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(this, ex, "Erro Create Borderô Loc:" + loc, "", false);
            }
        }

        /// <summary>
        /// The single place that keeps Bordero, the send button's visibility and the detail list in
        /// step. Passing null clears all three.
        /// </summary>
        void SetBordero(BorderoSupervisor b)
        {
            Bordero = b;
            btfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseGone(b != null);
            lv.Adapter = new ArrayAdapter<string>(this, Resource.Layout.adp_text_view, (b == null ? new List<string>() : GetListDetalhes(b)).ToArray());
        }

        /// <summary>
        /// Builds the draft request from the logged-in user as treasurer, the chosen cash account,
        /// the supervisor's id and account, and the period dates without their time part. On any
        /// failure the draft is cleared, so a stale draft cannot be sent.
        /// </summary>
        async Task Calcular()
        {
            try
            {
                var req = new BorderoSupervisorRascunhoReq();
                req.TesoureiroId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                req.ContaTesourariaIdCaixa = contaCaixaId;
                req.SupervisorId = SupervisorWf.SupervisorId;
                req.ContaTesourariaIdSupervisor = SupervisorWf.ContaTesourariaId;
                req.DataInicial = perpk.DataInicial.Date;
                req.DataFinal = perpk.DataFinal.Date;
                ShowProgressDialog("", true);
                var b = await Contexto.Ctx.RestClient.Post<BorderoSupervisorRascunhoReq, BorderoSupervisor>("api/v1/root/borderosupervisor/rascunho", req, true);
                HideProgressDialog();
                SetBordero(b);
            }
            catch (Exception ex)
            {
                HideProgressDialog();
                SetBordero(null);
                GDialog.ShowErrorx(this, ex, "Erro Calculando Borderô", "", false);
            }
        }

        async Task Enviar()
        {
            // Cleared first, so a failed send leaves no older document to reprint.
            Contexto.Ctx.SaveTpUltDoc("");
            try
            {
                ShowProgressDialog("", true);
                // The server answers with the id of the saved settlement.
                var id = await Contexto.Ctx.RestClient.Post<BorderoSupervisor, long>("api/v1/root/borderosupervisor", Bordero, true);
                HideProgressDialog();
                // Saved before the document type below, so a reprint request never sees the type
                // without an id.
                Contexto.Ctx.ConfigApp.Save("ultimoborderosupervisorresp", id.ToString(), true);
                Contexto.Ctx.SaveTpUltDoc("borderosupervisor");
                // ImprimirBordero catches its own errors, so the confirmation dialog still appears
                // and closes the screen even when printing fails.
                await ImprimirBordero(id, false);
                GDialog.ShowOptions(this, "Borderô:" + id.ToString(), "Borderô", "OK", () =>
                {
                    Finish();
                });
            }
            catch (Exception ex)
            {
                HideProgressDialog();
                GDialog.ShowErrorx(this, ex, "Falha Enviando o Borderô", "", false);
            }
        }

        /// <summary>
        /// Formats each amount with "#,##0.00" in the current culture; for example, 1234.5 becomes
        /// "1,234.50" where a period is the decimal separator. It then fixes its width with Left so
        /// the values line up.
        /// </summary>
        static List<string> GetListDetalhes(BorderoSupervisor b)
        {
            List<string> l = new List<string>();
            l.Add("Período....: " + b.DataInicial.ToString("dd/MM/yy") + " a " + b.DataFinal.ToString("dd/MM/yy"));
            l.Add("Sld Conta..: " + b.VlSaldoConta.ToString("#,##0.00").Left(12, " "));
            l.Add("Cred Conf..: " + b.VlCreditoConferido.ToString("#,##0.00").Left(12, " "));
            l.Add("Deb Conf...: " + b.VlDebitoConferido.ToString("#,##0.00").Left(12, " "));
            l.Add("Sld Conf...: " + b.VlSaldoConferido.ToString("#,##0.00").Left(12, " "));
            l.Add("Cred Pend..: " + b.VlCreditoPendente.ToString("#,##0.00").Left(12, " "));
            l.Add("Deb Pend...: " + b.VlDebitoPendente.ToString("#,##0.00").Left(12, " "));
            l.Add("Sld Pend...: " + b.VlSaldoPendente.ToString("#,##0.00").Left(12, " "));
            l.Add("Suprimento.: " + b.VlSuprimento.ToString("#,##0.00").Left(12, " "));
            l.Add("Retirada...: " + b.VlRetirada.ToString("#,##0.00").Left(12, " "));
            l.Add("Sld Final..: " + b.VlSaldoFinal.ToString("#,##0.00").Left(12, " "));
            l.Add("DETALHES");
            l.Add("------------------------------------------------");
            // A null detail list is treated as empty, so only the header lines and the two
            // separator lines appear.
            foreach (var d in b.Detalhes ?? new List<BorderoSupervisorDetalhe>())
            {
                // Entries that have not been executed end with "N".
                l.Add(d.Data.ToString("dd/MM") + " " + d.Historico.Right(28, " ") + " " + d.Valor.ToString("#,##0.00").Left(11, " ") + " " + (d.Executado ? "" : "N"));
                if (d.Observacao != "")
                    l.Add("  " + d.Observacao);
            }
            l.Add("------------------------------------------------");
            return l;
        }

        /// <summary>
        /// Reprints the last borderô when it was the last document printed and its id is saved.
        /// </summary>
        public static void SolicitarReimpressao()
        {
            try
            {
                // Checked first, so an id saved by an earlier settlement is not reprinted after
                // another document type was printed.
                if (Contexto.Ctx.LoadTpUltDoc() != "borderosupervisor")
                    throw new Exception("Último documento impresso não foi um borderô.");
                string ult = Contexto.Ctx.ConfigApp.Load("ultimoborderosupervisorresp", "", true);
                if (ult == "")
                    throw new Exception("Último Borderô Não Localizado");
                GDialog.ShowOptions("Reimpressão do Último Borderô", "", "Reimprimir", async () =>
                {
                    // The id was saved as text by Enviar and is parsed back here.
                    await ImprimirBordero(Convert.ToInt64(ult), true);
                }, "Fechar", () =>
                {
                });
            }
            catch (Exception x)
            {
                GDialog.ShowErrorx(x, "Erro Reimpressão de Borderô");
            }
        }

        /// <summary>
        /// Requests the slip for the id and the printer model, written as two digits; for example,
        /// model 3 with id 42 gives "slip/42/03". Errors are shown, not rethrown, so callers carry
        /// on.
        /// </summary>
        public static async Task ImprimirBordero(long id, bool reimp)
        {
            try
            {
                Utils.ShowProgressDialog("");
                Slip slip = await Contexto.Ctx.RestClient.Get<Slip>("api/v1/root/BorderoSupervisor/slip/" + id.ToString() + "/" + Convert.ToInt16(GPrinter.LoadModelo(Contexto.Ctx.Impressora)).ToString("00"), true);
                Utils.HideProgressDialog();
                // reimp is passed on, so the printer receives the reprint flag for this print.
                await GPrinter.Criar("").Imprimir(slip.Script, true, reimp);
            }
            catch (Exception x)
            {
                Utils.HideProgressDialog();
                GDialog.ShowErrorx(x);
            }
        }
    }
}
