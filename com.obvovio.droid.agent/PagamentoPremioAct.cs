/*
 * Looks up a prize-winning bet by its masked locator, shows what is left to pay with the bet's
 * detail lines, and after confirmation posts the payment. The Done key runs ConsultarAposta, which
 * checks status, release date and remaining value before SetAposta stores the bet; any edit of the
 * locator clears it again. Pagar reads A and VlAPagar as SetAposta left them, guards itself with
 * the static Pagando flag and re-enables the button only when the result dialog is answered or the
 * request fails.
 */
using System;
using Android.App;
using Android.Content.PM;
using Android.OS;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;
using System.Threading.Tasks;
using Android.Views.InputMethods;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// Prize payment at the agency: the bet is found by its locator, its prize (and refund) not
    /// yet paid is shown, and the agent pays it in cash.
    /// </summary>
    [Activity(Label = "Pagamento de Prêmio", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = ConfigChanges.ScreenSize)]
    public class PagamentoPremioAct : GActivity
    {
        EditText etloc;
        ImageView ivclear;
        TextView tvvlpremio;
        Button btpagar;
        ListView lvdet;

        /// <summary>
        /// Bet shown for payment; null while none is found or after the locator changes.
        /// </summary>
        ApostaInfo A;
        /// <summary>
        /// Set only by SetAposta; the same value is quoted in the confirmation and sent as the
        /// payment amount.
        /// </summary>
        decimal VlAPagar;
        /// <summary>
        /// Static, so every instance of this activity shares it; only a button of the result dialog
        /// or a failure in Pagar clears it, and that dialog cannot be cancelled.
        /// </summary>
        static bool Pagando = false;

        protected override void OnCreate(Bundle bundle)
        {
            // loc records how far setup got, so the error dialog names the step that failed.
            string loc = "a";
            try
            {
                base.OnCreate(bundle);
                SetContentView(Resource.Layout.pagamentopremio);
                xabivback.Visibility = ViewStates.Visible;
                SetTitulo("Pagamento de Prêmio");
                loc = "a01";
                etloc = FindViewById<EditText>(Resource.Id.etloc);
                etloc.Text = "";
                ivclear = FindViewById<ImageView>(Resource.Id.ivclear);
                ivclear.Visibility = ViewStates.Invisible;
                tvvlpremio = FindViewById<TextView>(Resource.Id.tvvlpremio);
                btpagar = FindViewById<Button>(Resource.Id.btpagar);
                lvdet = FindViewById<ListView>(Resource.Id.lvdet);
                loc = "a02";
                // The locator is typed through this mask; the dots are stripped again before the
                // query.
                var masklpool = new EditTextMask(etloc, "####.####.#####");
                etloc.TextChanged += (object s, Android.Text.TextChangedEventArgs e) =>
                {
                    ivclear.Visibility = Utils.ViewStateTrueVisibleFalseGone(etloc.Text != "");
                    // Any edit drops the shown bet, so the pay button never stays on screen for a
                    // locator other than the one queried.
                    if (A != null)
                    {
                        SetAposta(null);
                    }
                    // Done is offered only once the 13 digits of the locator are typed.
                    ImeAction ime = etloc.Text.Length != 15 ? ImeAction.NextEllipsized : ImeAction.Done;
                    if (ime != etloc.ImeOptions)
                    {
                        etloc.ImeOptions = ime;
                        var inputMethodManager = (InputMethodManager)GetSystemService(Android.Content.Context.InputMethodService);
                        // RestartInput makes the keyboard reread the editor's options, so the new
                        // action key appears.
                        inputMethodManager.RestartInput(etloc);
                    }
                };
                etloc.EditorAction += async (object sender, TextView.EditorActionEventArgs e2) =>
                {
                    bool handled = false;
                    // Only Done is consumed; other actions keep their default handling.
                    if (e2.ActionId == ImeAction.Done)
                    {
                        await ConsultarAposta();
                        handled = true;
                    }
                    e2.Handled = handled;
                };
                ivclear.Click += (object s, EventArgs e) =>
                {
                    etloc.Text = "";
                };
                btpagar.Click += (object s, EventArgs e) =>
                {
                    // Choosing Não runs an empty action, which only closes the dialog.
                    GDialog.ShowOptions(this, "Confirmar Pagamento de R$ " + VlAPagar.ToString("#,##0.00"), "Pagamento de Prêmio", "Sim", async () =>
                    {
                        await Pagar();
                    }, "Não", () =>
                    {
                    });
                };
                loc = "a03";
                // Starting with no bet hides the pay button and detail list until a query
                // succeeds.
                SetAposta(null);
                ShowKeyBoard(etloc);
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(this, ex, "Erro Create Pgto Aposta Loc:" + loc);
            }
        }

        protected override void OnPause()
        {
            try
            {
                // Errors are ignored here so base.OnPause always runs.
                HideKeyBoard(etloc);
            }
            catch (Exception)
            {
            }
            base.OnPause();
        }

        void SetAposta(ApostaInfo a)
        {
            A = a;
            if (a == null)
            {
                VlAPagar = 0;
                tvvlpremio.Text = "";
                btpagar.Visibility = ViewStates.Gone;
                lvdet.Visibility = ViewStates.Invisible;
                return;
            }
            // Example: VlPremioEDevolucao 150.00 and VlPago 50.00 give VlAPagar 100.00, shown
            // after "A Pagar: R$ " in the current culture's number format.
            VlAPagar = a.VlPremioEDevolucao - a.VlPago;
            tvvlpremio.Text = "A Pagar: R$ " + VlAPagar.ToString("#,##0.00");
            btpagar.Visibility = ViewStates.Visible;
            lvdet.Visibility = ViewStates.Visible;
            ConfigShowApostaq c = new ConfigShowApostaq(true, true, false, true, true, false, true, true);
            lvdet.Adapter = new ArrayAdapter<string>(this, Resource.Layout.detalhes_complemento_simples, Aposta.GetListDetalhesx(a, c).ToArray());
            HideKeyBoard(etloc);
        }

        async Task ConsultarAposta()
        {
            try
            {
                HideKeyBoard(etloc);
                ShowProgressDialog("", true);
                // The dots are stripped, so a locator typed as 1234.5678.90123 is sent as
                // 1234567890123.
                var a = await Contexto.Ctx.RestClient.Get<ApostaInfo>("/api/v1/root/Aposta/info/l/" + etloc.Text.Replace(".", "") + "/" + Utils.GetNested("#odds#finalizadoras#zoo#competicoes#bolao#log#cartelasbingo#"), true);
                HideProgressDialog();
                // Each failed check throws, so the catch shows the reason and SetAposta is never
                // reached, leaving A null and the pay button hidden.
                if (a.Status != BelroVan.Pcl.Dto.Aposta.ENStatus.Premiada)
                    throw new Exception("Status da Aposta: " + a.Status.ToString() + " - deveria estar PREMIADA");
                if (a.DataLiberacaoPgtoPremio > DateTime.Now)
                    throw new Exception(a.MensagemPgtoPremio != "" ? a.MensagemPgtoPremio : "Pagamento liberado a partir de " + a.DataLiberacaoPgtoPremio.ToString("dd/MM/yy HH:mm"));
                if (a.VlPremioEDevolucao - a.VlPago <= 0)
                    throw new Exception("Prêmio Já Pago");
                SetAposta(a);
            }
            catch (Exception ex)
            {
                // Hidden here too, since a failing Get skips the call after it.
                HideProgressDialog();
                GDialog.ShowErrorx(ex, "Pagamento de Prêmio");
            }
        }

        async Task Pagar()
        {
            try
            {
                // Blocks a second request while one runs, e.g. a double tap on the confirmation.
                if (Pagando)
                {
                    GToast.Show("Pagamento em andamento", true);
                    return;
                }
                Pagando = true;
                btpagar.Enabled = false;

                var p = new PagamentoApostaReq();
                // Any positive VlPremio makes this a prize payment; a bet with only a refund is
                // paid as Devolucao.
                p.Tipo = A.VlPremio > 0 ? PagamentoAposta.ENTipo.Premio : PagamentoAposta.ENTipo.Devolucao;
                p.ApostaId = A.ApostaId;
                p.AgenciaId = Contexto.Ctx.AuthResp.ConfigsAgente.Agencia.AgenciaId;
                p.AgenteId = Contexto.Ctx.AuthResp.ConfigsAgente.Agente.AgenteId;
                p.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                p.VlPagamento = VlAPagar;
                p.FinalizadoraId = Finalizadora.FinalizadoraIdEspecie;
                p.Observacao = "";
                ShowProgressDialog("", true);
                var r = await Contexto.Ctx.RestClient.Post<PagamentoApostaReq, PagamentoApostaResp>("/api/v1/root/PagamentoAposta", p, true);
                HideProgressDialog();
                // The log goes out only after the server has returned the payment id.
                Aposta.EnviarLog(p.ApostaId, "Pagamento de Prêmio Registrado Com Sucesso " + r.PagamentoApostaId.ToString(), "");
                // Outro clears the locator and bet for the next payment and Fechar closes the
                // activity; both reset the guard, since this dialog cannot be cancelled.
                GDialog.ShowOptions(this, "Pagamento Registrado Com Sucesso" + Environment.NewLine + "Loc:" + A.Localizador.ToString() + Environment.NewLine + "Valor: R$ " + p.VlPagamento.ToString("#,##0.00"), "Pagamento de Prêmio", "Outro", () =>
                {
                    etloc.Text = "";
                    SetAposta(null);
                    Pagando = false;
                    btpagar.Enabled = true;
                }, "Fechar", () =>
                {
                    Pagando = false;
                    btpagar.Enabled = true;
                    Finish();
                });
            }
            catch (Exception ex)
            {
                // Resets the guard and the button so the agent can retry after a failure.
                Pagando = false;
                btpagar.Enabled = true;
                HideProgressDialog();
                GDialog.ShowErrorx(this, ex, "Pagamento Não Executado");
            }
        }
    }
}
