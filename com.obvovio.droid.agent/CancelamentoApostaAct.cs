/*
 * Cancels a bet that was finalized in cash and is still open, found by its locator. Pressing Done
 * on a complete, masked locator runs ConsultarAposta, which fetches and checks the bet and hands
 * it to SetAposta to show its details and the reason box. Any later edit to the locator clears
 * that bet again. The cancel button checks the reason and asks for confirmation and connectivity.
 * Cancelar then posts the cancellation, guarded by a static flag.
 */
using System;
using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;
using System.Threading.Tasks;
using Android.Views.InputMethods;

namespace com.obvovio.droid.agent
{
    [Activity(Label = "Cancelamento de Aposta", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = ConfigChanges.ScreenSize)]
    public class CancelamentoApostaAct : GActivity
    {
        EditText etloc;
        ImageView ivclear;
        LinearLayout llmot;
        EditText etmot;
        Button btcancelar;
        ListView lvdet;

        /// <summary>
        /// Bet currently loaded; null means nothing can be cancelled. It is changed only inside
        /// SetAposta.
        /// </summary>
        ApostaInfo A;
        /// <summary>
        /// Static, so it is shared by every instance of this screen. It is set when a post starts
        /// and cleared on failure or when the user picks either option of the result dialog.
        /// </summary>
        static bool Cancelando = false;

        protected override void OnCreate(Bundle bundle)
        {
            // loc records how far setup got, so the error dialog names the step that failed.
            string loc = "a";
            try
            {
                loc = "a01";
                base.OnCreate(bundle);
                SetContentView(Resource.Layout.cancelamentoaposta);
                xabivback.Visibility = ViewStates.Visible;
                loc = "a02";
                SetTitulo("Cancelamento de Aposta");
                loc = "a03";
                etloc = FindViewById<EditText>(Resource.Id.etloc);
                etloc.Text = "";
                ivclear = FindViewById<ImageView>(Resource.Id.ivclear);
                ivclear.Visibility = ViewStates.Invisible;
                llmot = FindViewById<LinearLayout>(Resource.Id.llmot);
                etmot = FindViewById<EditText>(Resource.Id.etmot);

                btcancelar = FindViewById<Button>(Resource.Id.btcancelar);
                lvdet = FindViewById<ListView>(Resource.Id.lvdet);
                loc = "a04";
                // The mask formats the locator as ####.####.#####, 15 characters with the dots.
                // That is the length the handler below treats as complete.
                var masklpool = new EditTextMask(etloc, "####.####.#####");
                etloc.TextChanged += (object s, Android.Text.TextChangedEventArgs e) =>
                {
                    ivclear.Visibility = Utils.ViewStateTrueVisibleFalseGone(etloc.Text != "");
                    // Any edit makes a loaded bet stale, so its details and the cancel button are
                    // hidden until the locator is looked up again.
                    if (A!=null)
                    {
                        SetAposta(null);
                    }
                    Android.Views.InputMethods.ImeAction ime = etloc.ImeOptions;
                    // Example: with 14 characters the keyboard offers Next, and typing the 15th
                    // switches it to Done. RestartInput makes the keyboard pick up the new action,
                    // and it is called only when the action actually changes.
                    if (etloc.Text.Length != 15) { ime = ImeAction.NextEllipsized; } else { ime = ImeAction.Done; }
                    if (ime != etloc.ImeOptions)
                    {
                        etloc.ImeOptions = ime;
                        var inputMethodManager = (InputMethodManager)GetSystemService(Context.InputMethodService);
                        inputMethodManager.RestartInput(etloc);
                    }
                };
                loc = "a05";
                etloc.EditorAction += async (object sender, TextView.EditorActionEventArgs e2) =>
                {
                    bool handled = false;
                    // Only Done starts the lookup. Other actions stay unhandled, so their default
                    // behaviour applies.
                    if (e2.ActionId == ImeAction.Done)
                    {
                        await ConsultarAposta();
                        handled = true;
                    }
                    e2.Handled = handled;
                };
                loc = "a06";
                ivclear.Click += (object s, EventArgs e) =>
                {
                    etloc.Text = "";
                };
                btcancelar.Click += (object s, EventArgs e) =>
                {
                    // The reason needs at least 10 characters. For example, "erro" (4 characters)
                    // is rejected with the second message.
                    if (etmot.Text.Length == 0)
                    {
                        GToast.Show("Informe o motivo", true);
                    }
                    else if (etmot.Text.Length < 10)
                    {
                        GToast.Show("O motivo deve possuir ao menos 10 caracteres", true);
                    }
                    else
                    {
                        GDialog.ShowOptions(this, "Confirmar Cancelamento", "Cancelamento de Aposta", "Sim", async () =>
                        {
                            // Connectivity is checked after the user confirms and before anything
                            // is posted. When offline, an error dialog replaces the call.
                            if (!Utils.isOnline()) { GDialog.ShowErrorx(this, new Exception("Internet Disponível?"), "Cancelamento Não Executado"); return; }
                            await Cancelar();
                         }, "Não", () =>
                         {
                         });
                    }
                };
                loc = "a07";
                SetAposta(null);
                loc = "a08";
                ShowKeyBoard(etloc);
                loc = "a99";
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
                HideKeyBoard(etloc);
            }
            catch (Exception)
            {
            }

            base.OnPause();
        }
        /// <summary>
        /// Null hides the button, reason and details. A bet shows them, empties the reason box so
        /// an earlier reason is not carried over, and fills the list from Aposta.GetListDetalhesx
        /// using the display flags in c. A is assigned last.
        /// </summary>
        void SetAposta(ApostaInfo a)
        {
            if (a == null)
            {
                btcancelar.Visibility = ViewStates.Gone;
                A = null;
                llmot.Visibility = ViewStates.Invisible;
                lvdet.Visibility = ViewStates.Invisible;
                HideKeyBoard(etloc);
                return;
            }
            btcancelar.Visibility = ViewStates.Visible;
            etmot.Text = "";
            llmot.Visibility = ViewStates.Visible;
            lvdet.Visibility = ViewStates.Visible;
            ConfigShowApostaq c = new ConfigShowApostaq(true, true, false, true, true, false, true, true);
            lvdet.Adapter = new ArrayAdapter<string>(this, Resource.Layout.detalhes_complemento_simples, Aposta.GetListDetalhesx(a, c).ToArray());
            HideKeyBoard(etloc);
            A = a;
            return;
        }
        async Task ConsultarAposta()
        {
            try
            {
                HideKeyBoard(etloc);
                ShowProgressDialog("", true);
                // The dots are removed before the locator goes into the URL, so 1234.5678.90123 is
                // requested as 1234567890123.
                var a = await Contexto.Ctx.RestClient.Get<ApostaInfo>("/api/v1/root/Aposta/info/l/" + etloc.Text.Replace(".", "") + "/" + Utils.GetNested("#odds#finalizadoras#zoo#competicoes#bolao#log#cartelasbingo#"), true);
                // Only bets finalized in cash and still open are accepted. Otherwise the thrown
                // message is shown by the catch and no bet is loaded.
                if (a.FinalizadoraId != Finalizadora.FinalizadoraIdEspecie)
                {
                    throw new Exception("Aposta Não Finalizada em Espécie");
                }
                if (a.Status != Aposta.ENStatus.Aberta)
                {
                    throw new Exception("Status da Aposta: " + a.Status.ToString() + " - deveria estar ABERTA");
                }
                SetAposta(a);
                HideProgressDialog();
            }
            catch (Exception ex)
            {
                HideProgressDialog();
                GDialog.ShowErrorx(ex, "Cancelamento de Aposta");
            }
        }
        async Task Cancelar()
        {
            try
            {
                // A second confirmation while a post is running only shows a toast.
                if (Cancelando)
                {
                    GToast.Show("Cancelamento em andamento", true);
                    return;
                }
                Cancelando = true;
                btcancelar.Enabled = false;
                HideKeyBoard(etloc);

                var p = new CancelamentoExternoAposta();
                p.AgenciaId = Contexto.Ctx.AuthResp.ConfigsAgente.Agencia.AgenciaId;
                p.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
                p.ApostaId = A.ApostaId;
                p.Observacao = etmot.Text;
                ShowProgressDialog("", true);
                await Contexto.Ctx.RestClient.Post<CancelamentoExternoAposta, string>("/api/v1/root/Aposta/CancelamentoExterno", p, true);
                HideProgressDialog();
                // The log entry is sent only after the post returned without throwing.
                Aposta.EnviarLog(p.ApostaId, "Cancelamento de Aposta Registrado Com Sucesso", "");
                // "Outro" clears the locator, which through TextChanged also clears the loaded
                // bet, ready for another lookup. "Fechar" ends the screen. Both release the guard
                // and re-enable the button.
                GDialog.ShowOptions(this, "Cancelamento de Aposta Registrado Com Sucesso" + (Environment.NewLine) + "Loc:" + A.Localizador.ToString(), "Cancelamento de Aposta", "Outro", () =>
                {
                    etloc.Text = "";
                    Cancelando = false;
                    btcancelar.Enabled = true;
                }, "Fechar", () =>
                {
                    Cancelando = false;
                    btcancelar.Enabled = true;
                    Finish();
                });
            }
            catch (Exception ex)
            {
                // On any failure the guard and the button are restored so the user can retry.
                Cancelando = false;
                btcancelar.Enabled = true;
                HideProgressDialog();
                GDialog.ShowErrorx(this, ex, "Cancelamento Não Executado");
            }
        }


    }
}
