/*
 * Runs an Android screen that builds and issues an RG-type bet, whose state lives in an
 * EmitirRifaGrupo object held in Aposta. OnCreate inflates the layout, wires three grid adapters
 * and the click handlers, then creates the bet last, so every handler forwards to an Aposta that
 * already exists. InformarValor opens a value dialog that syncs its text field and the bet both
 * ways: typed text goes to SetValorEspecie, and the bet's CalculoChanged event writes the amount
 * and summary back. SolicitarReimpressao is static and reprints the last stored RG response within
 * a time limit.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using System.Net.Http;
using Newtonsoft.Json;
using Android.Graphics;
using Android.Graphics.Drawables;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// SingleTask keeps one instance of this activity in its task, and listing KeyboardHidden means
    /// that configuration change does not recreate it, so the bet in Aposta survives it.
    /// </summary>
    [Activity(Label = "Show de Grupo", Theme = "@style/RifaGrupoTheme", LaunchMode = Android.Content.PM.LaunchMode.SingleTask, ConfigurationChanges = ConfigChanges.KeyboardHidden, ScreenOrientation =ScreenOrientation.Portrait)]
    public class EmitirRifaGrupoAct : GActivity
    {
        /// <summary>
        /// Header color, applied to the action bar in OnCreate.
        /// </summary>
        public static Android.Graphics.Color CorHeader = Android.Graphics.Color.ParseColor("#f9b007");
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
        public GridView gvsurpresinhas;
        public EmitirRifaGrupoSurpresinhasAdp SurpresinhasAdp;

        public Button bt1corridas, bt1a5corridas, bt1axcorridas;

        public GridView gvdezenas;
        public EmitirRifaGrupoGruposAdp GruposAdp;

        public GridView gvextracoes;
        public EmitirRifaGrupoExtracoesAdp ExtracoesAdp;

        /// <summary>
        /// Static reference to the most recently created instance, assigned in OnCreate and never
        /// cleared here.
        /// </summary>
        public static EmitirRifaGrupoAct Currentx;
        /// <summary>
        /// Current bet. EmitirAposta replaces it, and OnBackPressed sets it to null.
        /// </summary>
        public EmitirRifaGrupo Aposta;

        /// <summary>
        /// Set while the value dialog is open so that a second tap cannot stack another dialog.
        /// DismissEvent clears it.
        /// </summary>
        bool InformarValorOcupado = false;

        protected override void OnCreate(Bundle bundle)
        {
            // Progress marker updated after each setup stage. The generic catch reports it, so a
            // failure can be placed within OnCreate.
            string loc = "";
            try
            {
                base.OnCreate(bundle);

                SetContentView(Resource.Layout.EmitirBaseLayout);
                Currentx = this;
                AttachFloatLeftMenu(Contexto.Ctx.GetMainMenu(this));
                AttachFloatRightMenu(GetRightMenu());

                var cview =(Android.Widget.LinearLayout) LayoutInflater.Inflate(Resource.Layout.EmitirRifaGrupoLayout, null);
                cview.LayoutParameters = new Android.Views.ViewGroup.LayoutParams(Android.Views.ViewGroup.LayoutParams.MatchParent, Android.Views.ViewGroup.LayoutParams.MatchParent);
                // The RG-specific layout is nested inside the base layout's xabllmain container,
                // filling it in both directions.
                this.xabllmain.AddView(cview);

                SetTitulo(BelroVan.Pcl.Dto.TipoAposta.ENTipo.RG.GetLabel());
                loc = "a03";
                ActionBar.SetBackgroundDrawable(new ColorDrawable(CorHeader));
                // With no extractions available, the activity finishes itself. The throw then
                // skips all remaining setup and lands in the FieldAccessException catch, which
                // shows only a long toast with the message.
                if (Contexto.Ctx.ExtracoesRifaGrupo().Count == 0)
                {
                    this.Finish();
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

                this.SurpresinhasAdp = new EmitirRifaGrupoSurpresinhasAdp();
                this.gvsurpresinhas.Adapter = this.SurpresinhasAdp;
                loc = "a09";

                this.GruposAdp = new EmitirRifaGrupoGruposAdp();
                this.gvdezenas.Adapter = this.GruposAdp;

                loc = "a10";

                this.ExtracoesAdp = new EmitirRifaGrupoExtracoesAdp();
                this.gvextracoes.Adapter = this.ExtracoesAdp;
                loc = "a11";

                // A tap anywhere on the content acts as the finalize button, but only while that
                // button is visible, so the background cannot bypass whatever hides it.
                cview.Click += (s, e) =>
                {
                    if (this.ivfinalizar.Visibility == ViewStates.Visible)
                    {
                        this.ivfinalizar.PerformClick();
                    }
                };

                this.ivexcluir.Click += (s, e) =>
                {
                    // The bet is reset only on the confirm choice. The other choice has an empty
                    // callback.
                    GDialog.ShowOptions(this, "Excluir Jogo", "", "Sim", () => { ExcluirAposta(); }, "Não", () => { }, "");
                };
                loc = "a12";

                this.llpremio.Click += (s, e) => { this.Aposta.SolicitarConfirmacaox(this); };

                // All three run-selection buttons share one behavior: each passes its own Tag
                // string to SelecionarCorrida, so the layout's tags decide which option is chosen.
                this.bt1corridas.Click += (s, e) => { this.Aposta.SelecionarCorrida(((Button)s).Tag.ToString()); };
                this.bt1a5corridas.Click += (s, e) => { this.Aposta.SelecionarCorrida(((Button)s).Tag.ToString()); };
                this.bt1axcorridas.Click += (s, e) => { this.Aposta.SelecionarCorrida(((Button)s).Tag.ToString()); };

                this.ivfinalizar.Click += (s, e) =>
                {
                    // Passing true opens the value dialog in finalizing mode, with the summary
                    // shown and confirmation requested after a valid amount.
                    InformarValor(true);
                };
                loc = "a13";

                this.ivrecuperar.Click += (s, e) =>
                {
                    com.obvovio.droid.agent.Aposta.RecuperarAposta(this, BelroVan.Pcl.Dto.TipoAposta.ENTipo.RG, this.tvcliente.Text);
                };
                loc = "a14";

                this.llcliente.Click += (s, e) =>
                {
                    // The callback writes the entered client back into tvcliente. The current text
                    // is passed in, and the recovery button also reads it.
                    Utils.InformarCliente(x => { this.tvcliente.Text = x; }, this, this.tvcliente.Text);
                };
                loc = "a15";

                this.llvalor.Click += (s, e) =>
                {
                    // Both the value row and the amount-to-pay text open the dialog in
                    // non-finalizing mode: the summary is hidden and no confirmation follows.
                    InformarValor(false);
                };
                loc = "a152";

                this.tvvalorapagar.Click += (s, e) =>
                {
                    InformarValor(false);
                };
                loc = "a16";

                this.llsurpresinha.Click += (s, e) =>
                {
                    this.llsurpresinhas.Visibility = ViewStates.Visible;
                    // Shows the surprise panel and sizes it to the number of selected groups, with
                    // a minimum of 1. For example, 0 groups gives 1 and 3 groups gives 3.
                    this.Aposta.SetSurpresinhas(this.Aposta.Grupos.Count == 0 ? 1 : this.Aposta.Grupos.Count);
                };


                if (Contexto.Ctx.isGrupoRifaAgencia)
                {
                    ImageView ivatc = Utils.CreateImageView(this, Resource.Drawable.download48b, 40, 40);
                    // Inserted at ChildCount - 2, so the icon lands before the last two existing
                    // children of xabllroot.
                    this.xabllroot.AddView(ivatc, this.xabllroot.ChildCount - 2);
                    ivatc.Click += (s, e) =>
                    {
                        Contexto.Ctx.AvaliarDownloadRifaJBNumeros(null, null, true);
                    };
                }

                loc = "a17";

                //tem Q ser por ultimo, o click do numero precisa de todos os componentes prontos
                EmitirAposta();
                loc = "a19";

                // Runs after EmitirAposta, so the adapter refreshes against the new bet.
                GruposAdp.RefreshNumeros(true);
                loc = "a99";
            }
            catch (FieldAccessException fa)
            {
                // Reached by the deliberate throw above. The activity has already called Finish,
                // so only the message is shown.
                GToast.Show(fa.Message, false, ToastLength.Long);
            }
            catch (Exception err)
            {
                // Any other setup failure is reported twice, as a toast with the loc marker and as
                // an error dialog, and the activity stays open.
                GToast.Show("Erro Create na:" + err.Message + " Loc:" + loc, true);
                GDialog.ShowErrorx(this, err, loc, "", false);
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
                // The bet is dropped before the base back handling. Any exception here is passed
                // to Utils.Nada so that back navigation still proceeds.
                this.Aposta = null;
            }
            catch (Exception e)
            {
                Utils.Nada(e);
            }
            base.OnBackPressed();
        }

        protected override void OnPause()
        {
            base.OnPause();
        }

        /// <summary>
        /// Starts a fresh bet. The surprise panel is hidden, a new EmitirRifaGrupo bound to this
        /// activity replaces the old one, and the numbers grid is refocused and told to redraw.
        /// </summary>
        public void EmitirAposta()
        {
            this.llsurpresinhas.Visibility = ViewStates.Gone;
            this.Aposta = new EmitirRifaGrupo(this);
            this.gvdezenas.RequestFocus();
            this.GruposAdp.NotifyDataSetChanged();
        }

        /// <summary>
        /// Reached only from the delete confirmation. It shows a toast and then discards the
        /// current bet by starting a new one.
        /// </summary>
        private void ExcluirAposta()
        {
            GToast.Show("Excluir Aposta", true);
            EmitirAposta();
        }

        /// <summary>
        /// Opens the amount dialog. It returns early while an Aposta operation is busy, while a
        /// dialog is already open, or when the chosen numbers are not available in every selected
        /// extraction, so no dialog appears in those cases.
        /// </summary>
        public void InformarValor(bool finalizando)
        {
            if (com.obvovio.droid.agent.Aposta.Ocupado) return;
            if (InformarValorOcupado) return;

            if (!Contexto.Ctx.ValidarNumerosDisponiveisEmTodasAsExtracoes(BelroVan.Pcl.Dto.TipoAposta.ENTipo.RG, this.Aposta.Extracoes, this.Aposta.Grupos))
                return;

            // Set only after every early return, so a rejected call never leaves the flag stuck.
            InformarValorOcupado = true;
            string loc = "a";
            try
            {
                GDialog gd = new GDialog(this);
                loc = "a1";

                var ll = LayoutInflater.Inflate(Resource.Layout.EmitirValor, null);
                var tvresumo2 = ll.FindViewById<TextView>(Resource.Id.tvresumo);
                var ivfinalizar2 = ll.FindViewById<ImageView>(Resource.Id.ivfinalizar);
                var etvaloraposta2 = ll.FindViewById<EditText>(Resource.Id.tvvaloraposta);
                var ivok2 = ll.FindViewById<ImageView>(Resource.Id.ivok);
                loc = "a2";

                // Six add/remove button pairs. Each pair steps the amount by 1, 2, 5, 10, 20 or 50
                // through ClickValor, while the ok button passes 0 to reset it.
                var bma00100 = ll.FindViewById<GButton>(Resource.Id.bnumpadvalue_00100add);
                var bme00100 = ll.FindViewById<GButton>(Resource.Id.bnumpadvalue_00100del);

                var bma00200 = ll.FindViewById<GButton>(Resource.Id.bnumpadvalue_00200add);
                var bme00200 = ll.FindViewById<GButton>(Resource.Id.bnumpadvalue_00200del);

                var bma00500 = ll.FindViewById<GButton>(Resource.Id.bnumpadvalue_00500add);
                var bme00500 = ll.FindViewById<GButton>(Resource.Id.bnumpadvalue_00500del);

                var bma01000 = ll.FindViewById<GButton>(Resource.Id.bnumpadvalue_01000add);
                var bme01000 = ll.FindViewById<GButton>(Resource.Id.bnumpadvalue_01000del);

                var bma02000 = ll.FindViewById<GButton>(Resource.Id.bnumpadvalue_02000add);
                var bme02000 = ll.FindViewById<GButton>(Resource.Id.bnumpadvalue_02000del);

                var bma05000 = ll.FindViewById<GButton>(Resource.Id.bnumpadvalue_05000add);
                var bme05000 = ll.FindViewById<GButton>(Resource.Id.bnumpadvalue_05000del);
                loc = "a3";
 
                // The summary line appears only when finalizing. Otherwise it is removed from the
                // layout entirely.
                tvresumo2.Visibility = Utils.ViewStateTrueVisibleFalseGone(finalizando);
                loc = "a3a";

                ivok2.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta2, 0);
                };

                loc = "a4";
                bma00100.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta2, 1);
                };

                bme00100.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta2, -1);
                };

                bma00200.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta2, 2);
                };

                bme00200.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta2, -2);
                };

                bma00500.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta2, 5);
                };

                bme00500.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta2, -5);
                };

                bma01000.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta2, 10);
                };

                bme01000.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta2, -10);
                };

                bma02000.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta2, 20);
                };

                bme02000.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta2, -20);
                };

                bma05000.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta2, 50);
                };

                bme05000.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta2, -50);
                };

                // ValidarValor with true is expected to throw on a bad amount. Its message is
                // shown and the dialog stays open so the value can be corrected.
                ivfinalizar2.Click += async (s, e) =>
                {
                    try
                    {
                        this.Aposta.ValidarValor(this.Aposta.VlApostaBruta, true);
                    }
                    catch (Exception x)
                    {
                        GToast.Show(x.Message, true);
                        return;
                    }

                    this.HideKeyBoard(etvaloraposta2);

                    // In finalizing mode, confirmation is requested before the dialog closes. In
                    // value-only mode the dialog just closes with the amount already applied.
                    if (finalizando)
                    {
                        this.Aposta.SolicitarConfirmacaox(this);
                    }
                    gd.Dismiss();
                };

                loc = "a5";

                // Each step button is shown only if the amount it would produce passes
                // ValidarValor. For example, at a current value of 3 the remove-5 button tests -2.
                // Invisible rather than Gone keeps the keypad grid from shifting.
                etvaloraposta2.TextChanged += (s, e) =>
                {
                    decimal dvalor = this.Aposta.VlApostaBruta;

                    bma00100.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(this.Aposta.ValidarValor(dvalor + 1, false));
                    bme00100.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(this.Aposta.ValidarValor(dvalor - 1, false));

                    bma00200.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(this.Aposta.ValidarValor(dvalor + 2, false));
                    bme00200.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(this.Aposta.ValidarValor(dvalor - 2, false));

                    bma00500.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(this.Aposta.ValidarValor(dvalor + 5, false));
                    bme00500.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(this.Aposta.ValidarValor(dvalor - 5, false));

                    bma01000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(this.Aposta.ValidarValor(dvalor + 10, false));
                    bme01000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(this.Aposta.ValidarValor(dvalor - 10, false));

                    bma02000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(this.Aposta.ValidarValor(dvalor + 20, false));
                    bme02000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(this.Aposta.ValidarValor(dvalor - 20, false));

                    bma05000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(this.Aposta.ValidarValor(dvalor + 50, false));
                    bme05000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(this.Aposta.ValidarValor(dvalor - 50, false));
                };
                loc = "a6";

                etvaloraposta2.SetFilters(new Android.Text.IInputFilter[] { new DecimalInputFilter(10, 2) });

                // The keyboard's send action finalizes only when the finalize button is visible,
                // so it obeys the same gating as a tap.
                etvaloraposta2.EditorAction += (sender, e2) =>
                {
                    if (e2.ActionId == Android.Views.InputMethods.ImeAction.Send)
                    {
                        if (ivfinalizar2.Visibility == ViewStates.Visible) ivfinalizar2.PerformClick();
                    }
                };

                // Typed text reaches the bet only when it differs from VlApostaBruta. The
                // CalculoChanged handler below writes back only on a difference too, which keeps
                // the two handlers from repeatedly re-setting each other.
                etvaloraposta2.TextChanged += (s, e) =>
                {
                    if (etvaloraposta2.Text.ToDecimal() != this.Aposta.VlApostaBruta)
                    {
                        this.Aposta.SetValorEspecie(etvaloraposta2.Text.ToDecimal());
                    }               
                };

                // Keeps the dialog in step with the bet's calculation. It refreshes the summary,
                // rewrites the field when it disagrees, and in finalizing mode offers finalize
                // only for a positive amount while the main finalize button is visible.
                this.Aposta.CalculoChanged += (s, e) =>
                {
                    tvresumo2.Text = this.Aposta.GetResumo();

                    if (etvaloraposta2.Text.ToDecimal() != this.Aposta.VlApostaBruta)
                    {
                        // A zero amount shows as an empty field rather than a formatted zero.
                        // Other values are formatted with two decimals and group separators in the
                        // current culture.
                        etvaloraposta2.Text = this.Aposta.VlApostaBruta == 0 ? "" : this.Aposta.VlApostaBruta.ToString("#,##0.00");
                    }

                    if (finalizando)
                    {
                        ivfinalizar2.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(this.Aposta.VlApostaBruta > 0 && this.ivfinalizar.Visibility == ViewStates.Visible);
                    }
                    else
                    {
                        ivfinalizar2.Visibility = ViewStates.Visible;
                    }
                };

                gd.DismissEvent += (s, e) =>
                {
                    InformarValorOcupado = false;
                };
                loc = "a7";

                // The current amount is captured, the amount is reset, and the captured value is
                // added back through ClickValor. All handlers are attached by now, so any
                // calculation events raised by these calls populate the new dialog's field,
                // summary and buttons before it is shown.
                decimal onde = this.Aposta.VlApostaBruta;
                ClickValor(etvaloraposta2, 0);
                ClickValor(etvaloraposta2, onde);

                gd.SetContentView(ll);
                gd.SetCanceledOnTouchOutside(true);
                // The dialog is anchored at the top and centered horizontally, then resized to
                // wrap its content.
                gd.Show(GravityFlags.Top | GravityFlags.CenterHorizontal, -1, 20, -1, -1);
                gd.Window.SetLayout(ViewGroup.LayoutParams.WrapContent, ViewGroup.LayoutParams.WrapContent);

                gd.DismissEvent += (s, e) => 
                {
                };

                // Focus moves to the ok button and the keyboard is hidden, so the keypad buttons
                // are the initial input method.
                ivok2.RequestFocus();
                HideKeyBoard(etvaloraposta2);
                loc = "99";
            }
            catch (Exception err)
            {
                GDialog.ShowErrorx(this, err, "Erro:" + loc, "", false);
            }
        }

        /// <summary>
        /// Applies a step to the bet rather than to the text field: 0 resets the amount to 0, and
        /// any other value is added to VlApostaBruta. For example, 10 with a step of -2 becomes 8.
        /// The tvvalor argument is not read.
        /// </summary>
        private void ClickValor(TextView tvvalor, decimal v)
        {
            if (v == 0)
            {
                this.Aposta.SetValorEspecie(0);
                return;
            }

            this.Aposta.SetValorEspecie(this.Aposta.VlApostaBruta + v);
        }

        /// <summary>
        /// The right-hand menu gets reprint and results entries, then AddComumRightMenu appends its
        /// own entries to the same list.
        /// </summary>
        private List<GDispatcher> GetRightMenu()
        {
            List<GDispatcher> menuRight = new List<GDispatcher>();
            menuRight.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Reimpressão", Resource.Drawable.print, "REIMPRESSAO_WF", () => { SolicitarReimpressao(this); }, null, true, ""));
            menuRight.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Consultar Resultados", Resource.Drawable.find48, "CONSULTARESULTADOS_WF", () => { Resultado.ConsultarResultadosGeral(this, BelroVan.Pcl.Dto.TipoAposta.ENTipo.RG); }, null, false, ""));
            Contexto.Ctx.AddComumRightMenu(this, menuRight);
            return menuRight;
        }

        /// <summary>
        /// Static, so it can reprint from any GActivity. It handles only a last document of type
        /// "rg" and delegates every other type to the shared reprint routine.
        /// </summary>
        public static void SolicitarReimpressao(GActivity act)
        {
            try
            {
                if(Contexto.Ctx.LoadTpUltDoc() != "rg")
                {
                    Contexto.Ctx.ReimpressaoUltimoDocumento(act);
                    return;
                }

                // The last RG response is stored as JSON. An empty string means none was saved,
                // which raises the not-found error.
                string js = Contexto.Ctx.ConfigApp.Load("ultimargresp", "", true);
                if(js == "")
                {
                    throw new Exception("última Aposta Não Localizada");
                }

                // The reprint is refused once more minutes have passed since the last document
                // than the configured limit allows. For example, with a limit of 10, a document
                // from 12 minutes ago fails, while one from exactly 10 minutes ago passes.
                if(DateTime.Now.Subtract(Contexto.Ctx.LoadHrUltDoc() ).TotalMinutes > Contexto.Ctx.AuthResp.ConfigsComum.ReimpresaoLimiteMinutos) 
                {
                    throw new Exception("Tempo para reimpressão excedido.");
                }

                var ultreq = Utils.DeserializeFromString<EmitirRifaGrupoResp>(js);

                // The first callback sends the stored response to DirecionarSlip with the copy
                // choice the picker supplies. The second callback does nothing.
                ReimpressaoPicker rp = new ReimpressaoPicker(act, async (xcpy) =>
                {
                    await EmitirRifaGrupo.DirecionarSlip(act, ultreq, true, xcpy);
                }, 
                (xcpy) =>
                {

                });
                rp.Show();
            }
            catch(Exception e)
            {
                // Missing data, an expired time limit and deserialization failures all end in this
                // single error dialog.
                GDialog.ShowErrorx(act, e, "Erro Reimpressão de Aposta", "", false);
            }
        }
    }
}
