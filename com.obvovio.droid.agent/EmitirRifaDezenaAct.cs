/*
 * Builds and issues a single RD bet from an Android screen that is shown in portrait only.
 * OnCreate inflates the layouts, binds the views and three grid adapters, and wires click handlers
 * that all act on the bet object held in Aposta. It then calls EmitirAposta to create a fresh bet;
 * EmitirAposta runs again when a bet is deleted. InformarValor opens a numeric-pad dialog that
 * changes the bet amount through ClickValor and SetValorEspecie, and it redraws itself whenever
 * the bet raises CalculoChanged. SolicitarReimpressao reprints the last issued bet from a saved
 * JSON response, within a time limit.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.Graphics;
using Android.Graphics.Drawables;
using Android.Net;
using Android.OS;
using Android.Provider;
using Android.Runtime;
using Android.Text;
using Android.Util;
using Android.Views;
using Android.Views.InputMethods;
using Android.Webkit;
using Android.Widget;
using Java.Lang;
using BelroVan.Pcl.Dto;
using Java.Net;
using Java.IO;
using Newtonsoft.Json;
using System.Net.Http;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// SingleTask keeps at most one instance of this screen in its task. Keyboard-hidden
    /// configuration changes are handled without recreating the activity, so Aposta survives them.
    /// </summary>
    [Activity(Label = "Show De Dezena", Theme = "@style/RifaDezenaTheme", ConfigurationChanges = ConfigChanges.KeyboardHidden, ScreenOrientation = ScreenOrientation.Portrait, LaunchMode = LaunchMode.SingleTask)]
    public class EmitirRifaDezenaAct : GActivity
    {
        /// <summary>
        /// Painted onto the ActionBar in OnCreate so this screen's header stands apart from other
        /// bet types.
        /// </summary>
        public static Android.Graphics.Color CorHeader = Android.Graphics.Color.ParseColor("#fb5340");
        public static Android.Graphics.Color CorForeSelecionada = Android.Graphics.Color.ParseColor("#ffffff");
        public static Android.Graphics.Color CorForeNaoSelecionada = Android.Graphics.Color.ParseColor("#1f1f1f");

        public LinearLayout llpremio;
        public TextView tvpremio;

        public ImageView ivexcluir;
        public ImageView ivfinalizar;
        public ImageView ivrecuperar;

        public LinearLayout llcliente;
        public TextView tvcliente;

        public LinearLayout llsurpresinha;
        public TextView tvfaixa;

        public LinearLayout llvalor;
        public TextView tvvaloraposta;
        public TextView tvvalorapagar;
        public TextView tvvalorpremio;

        public LinearLayout llsurpresinhas;
        /// <summary>
        /// The adapters are built with no arguments in OnCreate and only assigned to their grids
        /// here.
        /// </summary>
        public GridView gvsurpresinhas; public EmitirRifaDezenaSurpresinhasAdp SurpresinhasAdp;
        public Button bt1corridas, bt1a5corridas, bt1axcorridas;


        public GridView gvdezenas; public EmitirRifaDezenaDezenasAdp DezenasAdp;
        public GridView gvextracoes; public EmitirRifaDezenaExtracoesAdp ExtracoesAdp;

        /// <summary>
        /// Points to the most recently created instance of this activity, assigned in OnCreate;
        /// nothing in this class resets it.
        /// </summary>
        public static EmitirRifaDezenaAct Currentx;

        /// <summary>
        /// The bet being composed. EmitirAposta replaces it with a new instance, and OnBackPressed
        /// sets it to null.
        /// </summary>
        public EmitirRifaDezena Aposta;

        /// <summary>
        /// Re-entry guard for InformarValor, so a second tap cannot stack a second value dialog. It
        /// is set before the dialog is built and cleared by the dialog's DismissEvent.
        /// </summary>
        private bool InformarValorOcupado;

        protected override void OnCreate(Bundle bundle)
        {
            // Progress marker updated between steps; both error paths print it so a failure can be
            // traced to the step that raised it.
            var loc = "";
            try
            {
                base.OnCreate(bundle);

                SetContentView(Resource.Layout.EmitirRifaDezenaAct);

                Currentx = this;

                AttachFloatLeftMenu(Contexto.Ctx.GetMainMenu(this));

                AttachFloatRightMenu(GetRightMenu());

                var llx = (LinearLayout)LayoutInflater.Inflate(Resource.Layout.EmitirRifaDezena, null);
                llx.LayoutParameters = new Android.Views.ViewGroup.LayoutParams(Android.Views.ViewGroup.LayoutParams.MatchParent, Android.Views.ViewGroup.LayoutParams.MatchParent);
                xabllmain.AddView(llx);

                this.SetTitulo(TipoAposta.ENTipo.RD.GetLabel());

                loc = "a03";

                ActionBar.SetBackgroundDrawable(new ColorDrawable(CorHeader));

                // With no extraction available the screen closes itself. The FieldAccessException
                // is caught below and shown as a plain toast instead of the generic error dialog.
                if (Contexto.Ctx.ExtracoesRifaDezena().Count == 0)
                {
                    Finish();
                    throw new FieldAccessException("Nenhuma Extração Liberada");
                }

                loc = "a05";

                this.llpremio = FindViewById<LinearLayout>(Resource.Id.llpremio);
                this.tvpremio = FindViewById<TextView>(Resource.Id.tvpremio);

                this.ivexcluir = FindViewById<ImageView>(Resource.Id.ivexcluir);
                this.ivfinalizar = FindViewById<ImageView>(Resource.Id.ivfinalizar);
                this.ivrecuperar = FindViewById<ImageView>(Resource.Id.ivrecuperar);
                loc = "a06";
                this.llcliente = FindViewById<LinearLayout>(Resource.Id.llcliente);
                this.tvcliente = FindViewById<TextView>(Resource.Id.tvcliente);

                this.tvfaixa = FindViewById<TextView>(Resource.Id.tvfaixa);

                this.llsurpresinha = FindViewById<LinearLayout>(Resource.Id.llsurpresinha);

                this.llvalor = FindViewById<LinearLayout>(Resource.Id.llvalor);
                this.tvvaloraposta = FindViewById<TextView>(Resource.Id.tvvaloraposta);
                this.tvvalorapagar = FindViewById<TextView>(Resource.Id.tvvalorapagar);
                this.tvvalorpremio = FindViewById<TextView>(Resource.Id.tvvalorpremio);
                loc = "a07";

                this.bt1corridas = FindViewById<Button>(Resource.Id.bt1corridas);
                this.bt1a5corridas = FindViewById<Button>(Resource.Id.bt1a5corridas);
                this.bt1axcorridas = FindViewById<Button>(Resource.Id.bt1axcorridas);

                this.llsurpresinhas = FindViewById<LinearLayout>(Resource.Id.llsurpresinhas);
                this.gvsurpresinhas = FindViewById<GridView>(Resource.Id.gvsurpresinhas);
                this.gvdezenas = FindViewById<GridView>(Resource.Id.gvdezenas);

                this.gvextracoes = FindViewById<GridView>(Resource.Id.gvextracoes);

                loc = "a08";

                this.SurpresinhasAdp = new EmitirRifaDezenaSurpresinhasAdp();
                this.gvsurpresinhas.Adapter = SurpresinhasAdp;

                loc = "a09";

                this.DezenasAdp = new EmitirRifaDezenaDezenasAdp();
                this.gvdezenas.Adapter = DezenasAdp;

                loc = "a10";

                this.ExtracoesAdp = new EmitirRifaDezenaExtracoesAdp();
                this.gvextracoes.Adapter = ExtracoesAdp;

                loc = "a11";

                // A tap on the content area acts as the finalize button, but only while that
                // button is visible.
                llx.Click += (s, e) =>
                {
                    if (this.ivfinalizar.Visibility == ViewStates.Visible)
                        this.ivfinalizar.PerformClick();
                };

                this.ivexcluir.Click += (s, e) =>
                {
                    GDialog.ShowOptions(this, "Excluir Jogo", "", "Sim", () => { ExcluirAposta(); },
                                           "Não", () => { },
                                           "", null);
                };

                loc = "a12";
                this.llpremio.Click += (s, e) =>
                {
                    // Starts the same confirmation step that the value dialog runs after a
                    // successful finalize.
                    this.Aposta.SolicitarConfirmacaox(this);
                };

                this.bt1corridas.Click += (s, e) =>
                {
                    // All three race buttons share this logic: each passes its layout Tag as a
                    // string, and the bet decides which race range that string selects.
                    this.Aposta.SelecionarCorrida(((Button)s).Tag.ToString());
                };
                this.bt1a5corridas.Click += (s, e) =>
                {
                    this.Aposta.SelecionarCorrida(((Button)s).Tag.ToString());
                };
                this.bt1axcorridas.Click += (s, e) =>
                {
                    this.Aposta.SelecionarCorrida(((Button)s).Tag.ToString());
                };



                // Opens the value dialog in finalizing mode: the summary is shown, and
                // confirmation follows a valid amount.
                this.ivfinalizar.Click += (s, e) =>
                {
                    this.InformarValor(true);
                };

                loc = "a13";

                this.ivrecuperar.Click += (s, e) =>
                {
                    // The current customer text is passed along so a bet can be looked up for that
                    // customer.
                    com.obvovio.droid.agent.Aposta.RecuperarAposta(this, TipoAposta.ENTipo.RD, tvcliente.Text);
                };

                loc = "a14";

                this.llcliente.Click += (s, e) =>
                {
                    // The callback writes the name the user enters back into tvcliente, which
                    // later feeds recovery.
                    Utils.InformarCliente(x => { tvcliente.Text = x; }, this, tvcliente.Text);
                };

                loc = "a15";

                this.llvalor.Click += (s, e) =>
                {
                    this.InformarValor(false);
                };

                loc = "a152";

                this.tvvalorapagar.Click += (s, e) =>
                {
                    this.InformarValor(false);
                };

                loc = "a16";

                this.llsurpresinha.Click += (s, e) =>
                {
                    this.llsurpresinhas.Visibility = ViewStates.Visible;
                    // The surprise count follows the number of selected numbers, with a floor of
                    // one. For example, 0 selected gives 1 and 3 selected gives 3.
                    this.Aposta.SetSurpresinhas(this.Aposta.Dezenas.Count == 0 ? 1 : this.Aposta.Dezenas.Count);
                };

                // Only for the agency group: an extra download button is inserted before the last
                // two children of the root bar.
                if (Contexto.Ctx.isGrupoRifaAgencia)
                {
                    var btRequisitar = Utils.CreateImageView(this, Resource.Drawable.baseline_get_app_white_36, 40, 40, 8, 10, 0);
                    xabllroot.AddView(btRequisitar, xabllroot.ChildCount - 2);
                    btRequisitar.Click += async (s, e) =>
                    {
                        // Passes two nulls and true to start the number download on demand.
                        Contexto.Ctx.AvaliarDownloadRifaJBNumeros(null, null, true);
                    };
                }

                loc = "a17";

                // Must come last, because EmitirAposta uses llsurpresinhas, gvdezenas and
                // DezenasAdp, which are bound above.
                EmitirAposta();

                loc = "a19";

                loc = "a99";
            }
            catch (FieldAccessException ex)
            {
                // Expected condition, such as no extraction available, so only its message is
                // shown.
                GToast.Show(ex.Message, false, ToastLength.Long);
            }
            catch (System.Exception ex)
            {
                GToast.Show("Erro Create na:" + ex.Message + " Loc:" + loc, true);
                GDialog.ShowErrorx(this, ex, loc);
            }
        }
        protected override void OnResume()
        {
            base.OnResume();
        }
        public override void OnBackPressed()
        {
            try
            {
                // Drops the bet before the base back handling closes the screen.
                this.Aposta = null;
            }
            catch (System.Exception ex)
            {
                Utils.Nada(ex);
            }
            base.OnBackPressed();
        }
        protected override void OnPause()
        {
            base.OnPause();
        }
        /// <summary>
        /// Resets the screen for a new bet. It hides the surprise panel, creates a fresh
        /// EmitirRifaDezena bound to this activity, focuses the number grid and tells its adapter
        /// to redraw.
        /// </summary>
        public void EmitirAposta()
        {
            this.llsurpresinhas.Visibility = ViewStates.Gone;

            this.Aposta = new EmitirRifaDezena(this);
            this.gvdezenas.RequestFocus();
            this.DezenasAdp.NotifyDataSetChanged();
        }
        /// <summary>
        /// After the user confirms with "Sim", this discards the current bet by starting a new one.
        /// </summary>
        private void ExcluirAposta()
        {
            GToast.Show("Excluir Aposta", true);
            EmitirAposta();
        }

        /// <summary>
        /// Opens the amount dialog. It returns silently while another bet operation is busy, while
        /// a dialog from this method is already open, or when the chosen numbers are not available
        /// in every selected extraction.
        /// </summary>
        public void InformarValor(bool finalizando)
        {
            if (com.obvovio.droid.agent.Aposta.Ocupado) return;
            if (InformarValorOcupado) return;
            if (!Contexto.Ctx.ValidarNumerosDisponiveisEmTodasAsExtracoes(TipoAposta.ENTipo.RD, Aposta.Extracoes, Aposta.Dezenas)) return;
            InformarValorOcupado = true;
            var loc = "a";
            try
            {
                GDialog gd = new GDialog(this);

                loc = "a1";

                View v = LayoutInflater.Inflate(Resource.Layout.LAYOUT_NUMPAD_EMITIRDEZENA, null);

                var tvresumo2 = v.FindViewById<TextView>(Resource.Id.tvresumo2);
                var ivfinalizar2 = v.FindViewById<ImageView>(Resource.Id.ivfinalizar);
                var etvaloraposta2 = v.FindViewById<EditText>(Resource.Id.etvaloraposta2);
                var ivvoltar = v.FindViewById<ImageView>(Resource.Id.ivvoltar);

                loc = "a2";


                GButton bma00100 = v.FindViewById<GButton>(Resource.Id.bma00100);
                GButton bme00100 = v.FindViewById<GButton>(Resource.Id.bme00100);

                GButton bma00200 = v.FindViewById<GButton>(Resource.Id.bma00200);
                GButton bme00200 = v.FindViewById<GButton>(Resource.Id.bme00200);

                GButton bma00500 = v.FindViewById<GButton>(Resource.Id.bma00500);
                GButton bme00500 = v.FindViewById<GButton>(Resource.Id.bme00500);

                GButton bma01000 = v.FindViewById<GButton>(Resource.Id.bma01000);
                GButton bme01000 = v.FindViewById<GButton>(Resource.Id.bme01000);

                GButton bma02000 = v.FindViewById<GButton>(Resource.Id.bma02000);
                GButton bme02000 = v.FindViewById<GButton>(Resource.Id.bme02000);

                GButton bma05000 = v.FindViewById<GButton>(Resource.Id.bma05000);
                GButton bme05000 = v.FindViewById<GButton>(Resource.Id.bme05000);


                loc = "a3";

                // The summary line appears only when the dialog was opened to finalize.
                tvresumo2.Visibility = finalizando.ViewStateTrueVisibleFalseGone();

                loc = "a3a";
                // The back button passes 0, which ClickValor treats as reset to zero rather than
                // adding nothing.
                ivvoltar.Click += (s, e) => { this.ClickValor(etvaloraposta2, 0M); };

                loc = "a4";
                // Each pair adds or subtracts the same step (1, 2, 5, 10, 20 or 50) from the
                // current gross amount.
                bma00100.Click += (s, e) => { this.ClickValor(etvaloraposta2, 1M); };
                bme00100.Click += (s, e) => { this.ClickValor(etvaloraposta2, -1M); };

                bma00200.Click += (s, e) => { this.ClickValor(etvaloraposta2, 2M); };
                bme00200.Click += (s, e) => { this.ClickValor(etvaloraposta2, -2M); };

                bma00500.Click += (s, e) => { this.ClickValor(etvaloraposta2, 5M); };
                bme00500.Click += (s, e) => { this.ClickValor(etvaloraposta2, -5M); };

                bma01000.Click += (s, e) => { this.ClickValor(etvaloraposta2, 10M); };
                bme01000.Click += (s, e) => { this.ClickValor(etvaloraposta2, -10M); };

                bma02000.Click += (s, e) => { this.ClickValor(etvaloraposta2, 20M); };
                bme02000.Click += (s, e) => { this.ClickValor(etvaloraposta2, -20M); };

                bma05000.Click += (s, e) => { this.ClickValor(etvaloraposta2, 50M); };
                bme05000.Click += (s, e) => { this.ClickValor(etvaloraposta2, -50M); };

                // Strict validation throws with a user-facing message, which is shown as a toast
                // while the dialog stays open. Only a valid amount hides the keyboard, confirms
                // when finalizing and closes the dialog.
                ivfinalizar2.Click += async (s, e) =>
                {
                    try
                    {
                        this.Aposta.ValidarValor(this.Aposta.VlApostaBruta, true);
                    }
                    catch (System.Exception ex)
                    {
                        GToast.Show(ex.Message, true);
                        return;
                    }
                    this.HideKeyBoard(etvaloraposta2);
                    if (finalizando)
                        this.Aposta.SolicitarConfirmacaox(this);
                    gd.Dismiss();
                };

                loc = "a5";

                // Each step button stays visible only if the amount it would produce passes the
                // non-throwing validation. Invisible rather than Gone keeps the keypad layout
                // fixed. For example, at 3 the minus-5 button checks -2.
                etvaloraposta2.TextChanged += (s, e) =>
                {
                    var cur = this.Aposta.VlApostaBruta;
                    bma00100.Visibility = this.Aposta.ValidarValor(cur + 1, false).ViewStateTrueVisibleFalseInvisible();
                    bma00200.Visibility = this.Aposta.ValidarValor(cur + 2, false).ViewStateTrueVisibleFalseInvisible();
                    bma00500.Visibility = this.Aposta.ValidarValor(cur + 5, false).ViewStateTrueVisibleFalseInvisible();
                    bma01000.Visibility = this.Aposta.ValidarValor(cur + 10, false).ViewStateTrueVisibleFalseInvisible();
                    bma02000.Visibility = this.Aposta.ValidarValor(cur + 20, false).ViewStateTrueVisibleFalseInvisible();
                    bma05000.Visibility = this.Aposta.ValidarValor(cur + 50, false).ViewStateTrueVisibleFalseInvisible();
                    bme00100.Visibility = this.Aposta.ValidarValor(cur - 1, false).ViewStateTrueVisibleFalseInvisible();
                    bme00200.Visibility = this.Aposta.ValidarValor(cur - 2, false).ViewStateTrueVisibleFalseInvisible();
                    bme00500.Visibility = this.Aposta.ValidarValor(cur - 5, false).ViewStateTrueVisibleFalseInvisible();
                    bme01000.Visibility = this.Aposta.ValidarValor(cur - 10, false).ViewStateTrueVisibleFalseInvisible();
                    bme02000.Visibility = this.Aposta.ValidarValor(cur - 20, false).ViewStateTrueVisibleFalseInvisible();
                    bme05000.Visibility = this.Aposta.ValidarValor(cur - 50, false).ViewStateTrueVisibleFalseInvisible();
                };

                loc = "a6";

                // Allows at most 10 digits before the decimal point and 2 after it, per the
                // filter's arguments.
                etvaloraposta2.SetFilters(new IInputFilter[] { new DecimalInputFilter(10, 2) });
                // The keyboard's Send action acts like the finalize button, but only while that
                // button is visible.
                etvaloraposta2.EditorAction += (object sender, TextView.EditorActionEventArgs e2) =>
                {
                    if (e2.ActionId == ImeAction.Send)
                    {
                        if (ivfinalizar2.Visibility == ViewStates.Visible)
                            ivfinalizar2.PerformClick();
                    }
                };
                // The typed amount is pushed to the bet only when it differs from the bet's
                // amount. CalculoChanged below writes the text back, so this check stops the two
                // handlers from feeding each other.
                etvaloraposta2.TextChanged += (s, e) => { if (etvaloraposta2.Text.ToDecimal() != Aposta.VlApostaBruta) this.Aposta.SetValorEspecie(etvaloraposta2.Text.ToDecimal()); };

                // Keeps the dialog in step with the bet. Zero shows an empty field; other amounts
                // use the "#,##0.00" pattern, so 1234.5 becomes 1,234.50 with the current
                // culture's separators. When finalizing, finalize is offered only for a positive
                // amount while the screen's own finalize button is visible.
                this.Aposta.CalculoChanged += (s, e) =>
                {
                    tvresumo2.Text = Aposta.GetResumo();
                    if (etvaloraposta2.Text.ToDecimal() != Aposta.VlApostaBruta)
                        etvaloraposta2.Text = Aposta.VlApostaBruta == 0 ? "" :
                                                Aposta.VlApostaBruta.ToString("#,##0.00");

                    if (finalizando)
                        ivfinalizar2.Visibility = (Aposta.VlApostaBruta > 0 && ivfinalizar.Visibility == ViewStates.Visible).ViewStateTrueVisibleFalseInvisible();
                    else
                        ivfinalizar2.Visibility = ViewStates.Visible;
                };

                loc = "a7";

                // The amount is saved first because ClickValor with 0 resets it. Adding it back
                // leaves the amount unchanged but runs SetValorEspecie twice after the handlers
                // above are attached, so the dialog fields start from the bet's values.
                var vip = Aposta.VlApostaBruta;
                ClickValor(etvaloraposta2, 0);
                ClickValor(etvaloraposta2, vip);

                // Releases the re-entry guard however the dialog closes, including a tap outside
                // it.
                gd.DismissEvent += (s, e) =>
                {
                    InformarValorOcupado = false;
                };
                gd.SetContentView(v);
                gd.SetCanceledOnTouchOutside(true);
                // Shown near the top and centred horizontally, with 20 passed as the vertical
                // offset.
                gd.Show(GravityFlags.Top | GravityFlags.CenterHorizontal, -1, 20, -1, -1);
                gd.Window.SetLayout(LinearLayout.LayoutParams.WrapContent, LinearLayout.LayoutParams.WrapContent);
                gd.DismissEvent += (object sender, EventArgs e) =>
                {
                };
                // Focus moves off the edit field and the keyboard is hidden, so the step buttons
                // are what the user sees first.
                ivvoltar.RequestFocus();
                HideKeyBoard(etvaloraposta2);

                loc = "99";
            }
            catch (System.Exception ex)
            {
                GDialog.ShowErrorx(this, ex, "Erro:" + loc);
            }
        }

        /// <summary>
        /// A step of 0 resets the amount to zero; any other step is added to the current gross
        /// amount, and negative steps subtract.
        /// </summary>
        private void ClickValor(TextView tvvalor, decimal v)
        {
            if (v == 0)
                this.Aposta.SetValorEspecie(0);
            else
                this.Aposta.SetValorEspecie(this.Aposta.VlApostaBruta + v);
        }
        /// <summary>
        /// Builds the right-hand menu: reprint and result lookup for this bet type, followed by the
        /// shared entries that AddComumRightMenu appends to the same list.
        /// </summary>
        private List<GDispatcher> GetRightMenu()
        {
            var ret = new List<GDispatcher>();

            ret.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Reimpressão",
                     Resource.Drawable.ic_printer_white_36dp,
                     "REIMPRESSAO_WF",
                     () => { SolicitarReimpressao(this); },
                     null, true));
            ret.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Consultar Resultados",
                    Resource.Drawable.icon_result,
                    "CONSULTARESULTADOS_WF",
                    () => { Resultado.ConsultarResultadosGeral(this, TipoAposta.ENTipo.RD); },
                    null, false));


            Contexto.Ctx.AddComumRightMenu(this, ret);

            return ret;
        }

        /// <summary>
        /// Reprints the last document. If that document was not of type "rd", the generic reprint
        /// handles it. Otherwise the saved response is loaded, its age is checked, it is
        /// deserialized and a picker is opened whose choice is passed to DirecionarSlip. Any
        /// failure is shown in an error dialog.
        /// </summary>
        public static void SolicitarReimpressao(GActivity act)
        {
            try
            {
                if (Contexto.Ctx.LoadTpUltDoc() != "rd")
                {
                    Contexto.Ctx.ReimpressaoUltimoDocumento(act);
                    return;
                }

                var ult = Contexto.Ctx.ConfigApp.Load("ultimardresp", "", true);
                // An empty stored value means no response was saved.
                if (ult == "")
                    throw new System.Exception("última Aposta Não Localizada");

                // Age is measured in minutes from the stored time of the last document. For
                // example, with a limit of 10, a bet issued 12 minutes ago is refused.
                if (DateTime.Now.Subtract(Contexto.Ctx.LoadHrUltDoc()).TotalMinutes > (Contexto.Ctx.AuthResp.ConfigsComum.ReimpresaoLimiteMinutos))
                    throw new System.Exception("Tempo para reimpressão excedido.");

                BelroVan.Pcl.Dto.EmitirRifaDezenaResp ultreq = Utils.DeserializeFromString<EmitirRifaDezenaResp>(ult);

                var np = new ReimpressaoPicker(act, async x => await EmitirRifaDezena.DirecionarSlip(act, ultreq, true, x), x => { });
                np.Show();
            }
            catch (System.Exception ex)
            {
                GDialog.ShowErrorx(act, ex, "Erro Reimpressão de Aposta");
            }
        }
    }
}
