/*
 * Runs the screen where a sports bet is built and sent: OnCreate binds the event-group spinner,
 * odd-group grid, event list and filter grid to their adapters, wires the buttons, creates the
 * working bet in Aposta and loads events for modality 1. Selecting a spinner entry pushes that
 * group into EventosAdp, and OnResume refreshes the same adapter. InformarValor opens a stake
 * dialog that changes the bet only through SetValorEspecie (via ClickValor or typing) and redraws
 * itself from the bet's CalculoChanged event. Two guards stop a second dialog from opening: the
 * shared Aposta.Ocupado flag and InformarValorOcupado, which is cleared when the dialog is
 * dismissed. SolicitarReimpressao is static, so any GActivity can reprint the last stored bet
 * receipt.
 */
using System;
using System.Collections.Generic;
using System.Runtime;

using Android.App;
using Android.Content;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using Android.OS;
using Android.Graphics;
using Android.Views.Animations;
using Android.Graphics.Drawables;
using Android.Content.PM;
using Android.Text;
using Android.Views.InputMethods;

using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.Mercado;
using static com.obvovio.droid.agent.GDispatcher;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// ConfigurationChanges tells Android that this activity handles size, orientation and keyboard
    /// changes itself, so rotating the device does not rerun OnCreate and the bet held in Aposta is
    /// kept.
    /// </summary>
    [Activity (Label = "PLAY bet", ConfigurationChanges = ConfigChanges.ScreenSize | ConfigChanges.Orientation | ConfigChanges.KeyboardHidden)]
    public class EmitirRalroZaAct : GActivity
    {
        /// <summary>
        /// Points to the most recently created instance; it is assigned in OnCreate right after the
        /// layout is set and is not reset anywhere in this class.
        /// </summary>
        public static EmitirRalroZaAct Currentx;
        /// <summary>
        /// Parsed once when the class loads; CorHeader paints the action bar in OnCreate, and the
        /// unselected foreground colour uses the same value.
        /// </summary>
        public static Android.Graphics.Color CorHeader = Android.Graphics.Color.ParseColor ("#e81b00");
        public static Android.Graphics.Color CorForeSelecionada = Android.Graphics.Color.ParseColor ("#ffffff");
        public static Android.Graphics.Color CorForeNaoSelecionada = Android.Graphics.Color.ParseColor ("#e81b00");
        public LinearLayout llheader;
        public LinearLayout llinputs;
        public ImageView ivexcluir;
        public ImageView ivfinalizar;
        public ImageView ivrecuperar;
        public LinearLayout llcliente;
        public TextView tvcliente;
        public TextView tvjogos;
        public LinearLayout llvaloraposta;
        public TextView tvvaloraposta;
        public TextView tvvalorpremio;
        public Spinner spgruposevento;
        public EmitirRalroZaGruposEventoAdp GruposEventoAdp;
        public GridView gvgruposodd;
        public EmitirRalroZaGruposOddAdp GruposOddAdp;
        public ImageView ivdropdowngruposodd;
        public ListView lveventos;
        public EmitirRalroZaEventosAdp EventosAdp;
        public GridView gvfiltros;
        public EmitirRalroZaFiltrosAdp FiltrosAdp;

        /// <summary>
        /// Bet being built; EmitirAposta replaces it and OnBackPressed sets it to null, and
        /// InformarValor and ClickValor use it without a null check.
        /// </summary>
        public EmitirRalroZa Aposta = null;
        
        protected override void OnCreate(Bundle bundle)
        {
            // Progress marker that is updated before each block, so the error dialog in the
            // generic catch reports the last step reached before a failure.
            string loc = "a";
            try
            {
                loc = "a01";
                base.OnCreate (bundle);

                SetContentView(Resource.Layout.EmitirRalroZaAct);

                Currentx = this;

                loc = "a02";
                this.AttachFloatLeftMenu(Contexto.Ctx.GetMainMenu(this));
                this.AttachFloatRightMenu(this.GetRightMenu());
                loc = "a02";
                // Width and height of -1 are MatchParent; the inflated link fills xabllmain, and
                // its click further down only forwards to ivfinalizar while that button is
                // visible.
                LinearLayout llmaisopcoes = (LinearLayout)this.LayoutInflater.Inflate(Resource.Layout.UltimaApostaLinkx, null);
                llmaisopcoes.LayoutParameters = new ViewGroup.LayoutParams(-1, -1);
                this.xabllmain.AddView(llmaisopcoes);

                this.SetTitulo("Esportiva");

                loc = "a03";
                this.ActionBar.SetBackgroundDrawable(new ColorDrawable(EmitirRalroZaAct.CorHeader));

                loc = "a05";
                tvjogos = this.FindViewById<TextView>(Resource.Id.tvjogos);
                tvvalorpremio = this.FindViewById<TextView>(Resource.Id.tvvalorpremio);
                ivexcluir = this.FindViewById<ImageView>(Resource.Id.ivexcluir);
                ivfinalizar = this.FindViewById<ImageView>(Resource.Id.ivfinalizar);
                ivrecuperar = this.FindViewById<ImageView>(Resource.Id.ivrecuperar);

                loc = "a06";
                llinputs = this.FindViewById<LinearLayout>(Resource.Id.llinputs);
                llcliente = this.FindViewById<LinearLayout>(Resource.Id.llcliente);
                tvcliente = this.FindViewById<TextView>(Resource.Id.tvcliente);
                llvaloraposta = this.FindViewById<LinearLayout>(Resource.Id.llvaloraposta);
                tvvaloraposta = this.FindViewById<TextView>(Resource.Id.tvvaloraposta);

                loc = "a06b";
                spgruposevento = this.FindViewById<Spinner>(Resource.Id.spgruposevento);
                gvgruposodd = this.FindViewById<GridView>(Resource.Id.gvgruposodd);
                ivdropdowngruposodd = this.FindViewById<ImageView>(Resource.Id.ivdropdowngruposodd);

                lveventos = this.FindViewById<ListView>(Resource.Id.lveventos);
                gvfiltros = this.FindViewById<GridView>(Resource.Id.gvfiltros);

                loc = "a081a";
                // Grupos Eventos
                this.GruposEventoAdp = new EmitirRalroZaGruposEventoAdp(this);
                spgruposevento.Adapter = this.GruposEventoAdp;
                // The handler reads this.EventosAdp when the event fires, not when it is attached,
                // so it uses the adapter created further down in this method.
                spgruposevento.ItemSelected += (object s, AdapterView.ItemSelectedEventArgs e) =>
                    {
                        try
                        {
                            this.EventosAdp.SetGrupoEvento(this.GruposEventoAdp[e.Position]);
                        }
                        catch (Exception ex)
                        {
                            // Exceptions are shown as a toast here because a throw inside a UI
                            // event handler would not reach the catch blocks of OnCreate.
                            GToast.Show("Err Cbo " + ex.Message, true);
                        }
                    };

                // Grupos Odds
                this.GruposOddAdp = new EmitirRalroZaGruposOddAdp(this);
                loc = "a081b";
                gvgruposodd.Adapter = this.GruposOddAdp;

                loc = "a082";
                // Eventos
                this.EventosAdp = new EmitirRalroZaEventosAdp(this);
                this.lveventos.Adapter = this.EventosAdp;

                loc = "a09";
                // Filtros
                this.FiltrosAdp = new EmitirRalroZaFiltrosAdp(this);
                this.gvfiltros.Adapter = this.FiltrosAdp;

                llmaisopcoes.Click += (s, e) => 
                {
                    if (this.ivfinalizar.Visibility == ViewStates.Visible)
                    { this.ivfinalizar.PerformClick(); }
                };
                loc = "a10";
                // Asks for confirmation first; "Sim" runs ExcluirAposta, which discards the
                // current bet, and "Não" does nothing.
                ivexcluir.Click += (object sender, EventArgs e) => 
                { GDialog.ShowOptions(this, "Excluir Jogo", "", "Sim", () => this.ExcluirAposta(), "Não", () => { }, ""); };
                loc = "a12";
                ivfinalizar.Click += (object sender, EventArgs e) =>
                { this.InformarValor(true); };

                loc = "a13";
                ivrecuperar.Click += (object sender, EventArgs e) => 
                {
                    // Recovery is requested for the bet type AE and receives whatever client text
                    // is shown at that moment.
                    com.obvovio.droid.agent.Aposta.RecuperarAposta(this, TipoAposta.ENTipo.AE, this.tvcliente.Text);
                };

                // InformarCliente starts from the current client text and hands the chosen value
                // back through the callback, which writes it into tvcliente.
                loc = "a13"; llcliente.Click += (object sender, EventArgs e) => { Utils.InformarCliente((x) => { this.tvcliente.Text = x; }, this, this.tvcliente.Text); }; 
                loc = "a14"; llvaloraposta.Click += (object sender, EventArgs e) => { this.InformarValor(false); };

                // The first empty bet must exist before InformarValor is used, because that method
                // reads Aposta.Odds and Aposta.Cobertura without checks.
                loc = "a15"; this.EmitirAposta();
                // * Modalidade: Futebol
                loc = "a16"; this.EventosAdp.SetModalidade(1, ENCobertura.PM);

                loc = "a99";
            }
            catch (FieldAccessException ex)
            {
                GToast.Show(ex.Message, false, ToastLength.Long);
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(ex, "Erro Create  Loc:" + loc);
            }
        }

        protected override void OnResume()
        {
            base.OnResume();
            try
            {
                // EventosAdp can still be null when OnCreate caught an exception before creating
                // it, so the check keeps OnResume from failing; the refresh also waits until a
                // modality id above zero is set.
                if(this.EventosAdp != null && this.EventosAdp.ModalidadeId > 0)
                {
                    this.EventosAdp.RefreshItensz();
                }
            }
            catch(Exception ex)
            {
                GToast.Show("erro Resume:" + ex.Message);
            }
        }

        public override void OnBackPressed()
        {
            try
            {
                // Drops the working bet before leaving; any exception is passed to Utils.Nada so
                // that base.OnBackPressed still runs.
                this.Aposta = null;
            }
            catch (Exception ex)
            {
                Utils.Nada(ex);
            }
            base.OnBackPressed();
        }

		protected override void OnPause()
		{
			base.OnPause();
		}

		protected override void OnDestroy()
		{
            base.OnDestroy();

		}

        public void EmitirAposta()
        {
            // Each call builds a new bet for this activity; handlers attached to the previous bet
            // by InformarValor stay on that old object.
            this.Aposta = new EmitirRalroZa(this);
        }

        private void ExcluirAposta()
        {
            // Deleting only shows a toast and replaces the bet with a new one through
            // EmitirAposta.
            GToast.Show("Excluir Aposta");
            this.EmitirAposta();
        }

        /// <summary>
        /// Re-entry guard for InformarValor: it is set before the dialog is built and cleared only
        /// by the dialog's DismissEvent handler.
        /// </summary>
        private bool InformarValorOcupado = false;
        /// <summary>
        /// Builds and shows the stake dialog; when finalizando is true the finalize section is
        /// shown and confirming submits the bet, otherwise confirming only closes the dialog after
        /// the limit checks.
        /// </summary>
        public void InformarValor(bool finalizando)
        {
            
            // A static busy flag on the Aposta class blocks the dialog while another bet operation
            // is running.
            if (com.obvovio.droid.agent.Aposta.Ocupado) { return; }
            if (this.InformarValorOcupado) { return; }
            this.InformarValorOcupado = true;
            string loc = "a";
            try
            {
                GDialog gdInformarValor = new GDialog(this);
                loc = "a1";
                View vwInformarValor = this.LayoutInflater.Inflate(Resource.Layout.EmitirRalroZaInformarValorAct, null);
                LinearLayout llfinalizando = vwInformarValor.FindViewById<LinearLayout>(Resource.Id.llfinalizando);
                LinearLayout llcliente = vwInformarValor.FindViewById<LinearLayout>(Resource.Id.llcliente);
                TextView tvcliente2 = vwInformarValor.FindViewById<TextView>(Resource.Id.tvcliente);
                TextView tvvalorpremio2 = vwInformarValor.FindViewById<TextView>(Resource.Id.tvvalorpremio);
                TextView tvqtjogos = vwInformarValor.FindViewById<TextView>(Resource.Id.tvqtjogos);
                ListView lvodds = vwInformarValor.FindViewById<ListView>(Resource.Id.lvodds);
                ImageView ivfinalizar2 = vwInformarValor.FindViewById<ImageView>(Resource.Id.ivfinalizar);
                
                EditText etvaloraposta2 = vwInformarValor.FindViewById<EditText>(Resource.Id.etvaloraposta);
                ImageView ivback = vwInformarValor.FindViewById<ImageView>(Resource.Id.ivback);

                loc = "a2";
                GButton bma00100 = vwInformarValor.FindViewById<GButton>(Resource.Id.bma00100);
                GButton bme00100 = vwInformarValor.FindViewById<GButton>(Resource.Id.bme00100);
                GButton bma00200 = vwInformarValor.FindViewById<GButton>(Resource.Id.bma00200);
                GButton bme00200 = vwInformarValor.FindViewById<GButton>(Resource.Id.bme00200);
                GButton bma00500 = vwInformarValor.FindViewById<GButton>(Resource.Id.bma00500);
                GButton bme00500 = vwInformarValor.FindViewById<GButton>(Resource.Id.bme00500);
                GButton bma01000 = vwInformarValor.FindViewById<GButton>(Resource.Id.bma01000);
                GButton bme01000 = vwInformarValor.FindViewById<GButton>(Resource.Id.bme01000);
                GButton bma02000 = vwInformarValor.FindViewById<GButton>(Resource.Id.bma02000);
                GButton bme02000 = vwInformarValor.FindViewById<GButton>(Resource.Id.bme02000);
                GButton bma05000 = vwInformarValor.FindViewById<GButton>(Resource.Id.bma05000);
                GButton bme05000 = vwInformarValor.FindViewById<GButton>(Resource.Id.bme05000);
                // Gone rather than invisible, so the finalize section takes no space when only the
                // stake is being edited.
                llfinalizando.Visibility = Utils.ViewStateTrueVisibleFalseGone(finalizando);
                
                loc = "a3";
                // The back icon resets the stake, because ClickValor treats 0 as a reset rather
                // than as an amount to add.
                ivback.Click += (object s, EventArgs e) => this.ClickValor(etvaloraposta2, 0);

                loc = "a4";
                // Each button pair adds or subtracts a fixed amount from the bet's current stake;
                // the text field is not written here but updated by the CalculoChanged handler
                // below.
                bma00100.Click += (object s, EventArgs e) => this.ClickValor(etvaloraposta2, 1M);
                bme00100.Click += (object s, EventArgs e) => this.ClickValor(etvaloraposta2, -1M);
                bma00200.Click += (object s, EventArgs e) => this.ClickValor(etvaloraposta2, 2M);
                bme00200.Click += (object s, EventArgs e) => this.ClickValor(etvaloraposta2, -2M);
                bma00500.Click += (object s, EventArgs e) => this.ClickValor(etvaloraposta2, 5M);
                bme00500.Click += (object s, EventArgs e) => this.ClickValor(etvaloraposta2, -5M);
                bma01000.Click += (object s, EventArgs e) => this.ClickValor(etvaloraposta2, 10M);
                bme01000.Click += (object s, EventArgs e) => this.ClickValor(etvaloraposta2, -10M);
                bma02000.Click += (object s, EventArgs e) => this.ClickValor(etvaloraposta2, 20M);
                bme02000.Click += (object s, EventArgs e) => this.ClickValor(etvaloraposta2, -20M);
                bma05000.Click += (object s, EventArgs e) => this.ClickValor(etvaloraposta2, 50M);
                bme05000.Click += (object s, EventArgs e) => this.ClickValor(etvaloraposta2, -50M);
                
                loc = "a4b";
                tvcliente2.Text = tvcliente.Text;
                llcliente.Click += (object s, EventArgs e) =>
                {
                    // The chosen client is written to both the activity label and the dialog label
                    // so that the two stay the same.
                    Utils.InformarCliente((x) => { this.tvcliente.Text = x; tvcliente2.Text = x; }, this, this.tvcliente.Text);
                };
                
                loc = "a4c";
                tvqtjogos.Text = this.Aposta.Odds.Count.ToString();

                EmitirRalroZaFinalizarOddAdp FinalizarOddAdp = new EmitirRalroZaFinalizarOddAdp();
                lvodds.Adapter = FinalizarOddAdp;

                // Both limits are chosen by the bet's coverage (PM uses the plain limits, anything
                // else the AV ones) and are read once, when the dialog opens.
                decimal vlmin = this.Aposta.Cobertura == ENCobertura.PM ? Contexto.Ctx.PadraoAgenteLogado.VlMinimoAposta : Contexto.Ctx.PadraoAgenteLogado.VlMinimoApostaAV;
                decimal vlmax = this.Aposta.Cobertura == ENCobertura.PM ? Contexto.Ctx.PadraoAgenteLogado.VlMaximoAposta : Contexto.Ctx.PadraoAgenteLogado.VlMaximoApostaAV;
                // Both limits are inclusive; with vlmin 2 and a stake of 1.50 the minimum message
                // is shown and the dialog stays open. Otherwise the bet is submitted only when
                // finalizando is true, and the dialog is dismissed even after a submit error.
                ivfinalizar2.Click += async (object s, EventArgs e) =>
                {
                    if (Aposta.VlApostaBruta < vlmin)
                    {
                        GToast.Show("Valor Mínimo:" + vlmin.ToString("n2"));
                        return;
                    }
                    if (Aposta.VlApostaBruta > vlmax)
                    {
                        GToast.Show("Valor Máximo:" + vlmax.ToString("n2"));
                        return;
                    }
                    this.HideKeyBoard(etvaloraposta2);
                    try
                    {
                        if (finalizando == true)
                        { 
                            this.Aposta.SolicitarConfirmacaox(this, "");
                        }
                    }
                    catch (Exception ex)
                    {
                        GDialog.ShowErrorx(this, ex, "", "Falha Enviando a Aposta");
                    }
                    gdInformarValor.Dismiss();
                };

                loc = "a5";
                // Hides the step buttons that would leave the allowed range; with vlmax 100 and a
                // stake of 95 the +1 and +5 buttons stay visible (96 and 100) but +10 hides (105).
                // With vlmin 2 and a stake of 5, -2 stays (3) but -5 hides (0). Invisible rather
                // than gone keeps the button grid in place.
                etvaloraposta2.TextChanged += (object sender, Android.Text.TextChangedEventArgs e) =>
                {
                    decimal x = this.Aposta.VlApostaBruta;
                    bma00100.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(x + 1M <= vlmax);
                    bma00200.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(x + 2M <= vlmax);
                    bma00500.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(x + 5M <= vlmax);
                    bma01000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(x + 10M <= vlmax);
                    bma02000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(x + 20M <= vlmax);
                    bma05000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(x + 50M <= vlmax);
                    bme00100.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(x - 1M >= vlmin);
                    bme00200.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(x - 2M >= vlmin);
                    bme00500.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(x - 5M >= vlmin);
                    bme01000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(x - 10M >= vlmin);
                    bme02000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(x - 20M >= vlmin);
                    bme05000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(x - 50M >= vlmin);
                };
                
                loc = "a6";
                etvaloraposta2.SetFilters(new IInputFilter[]
                {
                    new DecimalInputFilter(10, 2)
                });
                // Pressing the keyboard's Send action confirms the dialog, but only while the
                // confirm button is visible.
                etvaloraposta2.EditorAction += (object sender, TextView.EditorActionEventArgs e) =>
                { 
                    if (e.ActionId == ImeAction.Send && ivfinalizar2.Visibility == ViewStates.Visible)
                    { ivfinalizar2.PerformClick(); }
                    
                };
                // Keeps the dialog in step with the bet: it refreshes the odds list and the prize
                // text, and rewrites the stake field only when its number differs, so the user's
                // own formatting is kept and this handler and the TextChanged handler below do not
                // keep re-setting each other. A stake of zero is shown as an empty field.
                Aposta.CalculoChanged += (s, e) =>
                {
                    // The handler stays subscribed to the bet after the dialog closes; the dismiss
                    // handler nulls this local, which turns later calls into no-ops.
                    if (FinalizarOddAdp == null) { return; }
                    FinalizarOddAdp.NotifyDataSetChanged();
                    tvvalorpremio2.Text = "R$ " + Aposta.VlPremioMaximo.ToString("#,##0.00");
                    if (etvaloraposta2.Text.ToDecimal() != Aposta.VlApostaBruta)
                    { etvaloraposta2.Text = Aposta.VlApostaBruta == 0 ? "" : Aposta.VlApostaBruta.ToString("#####0.00"); }
                    if (finalizando)
                    {
                        // While finalizing, confirming requires a positive stake and also requires
                        // the activity's own finalize button to be visible.
                        ivfinalizar2.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Aposta.VlApostaBruta > 0 && ivfinalizar.Visibility == ViewStates.Visible);
                    }
                    else
                    {
                        ivfinalizar2.Visibility = ViewStates.Visible;
                    }
                };

                etvaloraposta2.TextChanged += (object sender, Android.Text.TextChangedEventArgs e) =>
                {
                    // Typed text reaches the bet only when its number differs from the current
                    // stake, which breaks the loop with CalculoChanged writing the field.
                    if (etvaloraposta2.Text.ToDecimal() != Aposta.VlApostaBruta)
                    { Aposta.SetValorEspecie(etvaloraposta2.Text.ToDecimal()); }
                };

                loc = "a7";

                // Reset, then reapply: a stake of 10 goes 10 -> 0 -> 0 + 10 = 10, so the current
                // value passes through a real change while the dialog fields are filled.
                decimal valorApostaBruta = Aposta.VlApostaBruta;
                ClickValor(etvaloraposta2, 0);
                ClickValor(etvaloraposta2, valorApostaBruta);
                
                // Closing the dialog in any way, including a touch outside it, disables the
                // CalculoChanged handler and frees the guard so the dialog can open again.
                gdInformarValor.DismissEvent += (s, e) => 
                {
                    FinalizarOddAdp = null;
                    this.InformarValorOcupado = false;
                };

                gdInformarValor.SetContentView(vwInformarValor);
                gdInformarValor.SetCanceledOnTouchOutside(true);
                gdInformarValor.Window.SetLayout(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.WrapContent);
                gdInformarValor.Show(GravityFlags.CenterHorizontal, -1, -1, Utils.PxWidthTelax(94M), -1);
                // Focus moves to the back icon and the keyboard is hidden so that the stake field
                // does not open the keyboard as soon as the dialog appears.
                ivback.RequestFocus();
                this.HideKeyBoard(etvaloraposta2);
                loc = "99";
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(this, ex, "Erro:" + loc);
            }
        }

        /// <summary>
        /// A value of 0 resets the stake to zero; any other value is a change added to the current
        /// stake, so a stake of 7 with v = -5 becomes 2. Range limits are not checked here.
        /// </summary>
        private void ClickValor(TextView tvvalor, decimal v)
        {
            if (v == 0)
            {
                Aposta.SetValorEspecie(0);
            }
            else
            {
                Aposta.SetValorEspecie(Aposta.VlApostaBruta + v);
            }
        }
        
        /// <summary>
        /// Three fixed entries (reprint, results, quotes) are built first, and AddComumRightMenu
        /// then adds the shared entries to the same list before it is returned.
        /// </summary>
        private List<GDispatcher> GetRightMenu()
        {
            List<GDispatcher> lg = new List<GDispatcher>();
            lg.Add(new GDispatcher(ENCategoriaMenu.Funcionalidade, "Reimpressão", Resource.Drawable.printer, "REIMPRESSAO_WF", () => EmitirRalroZaAct.SolicitarReimpressao(this), null, true, ""));
            lg.Add(new GDispatcher(ENCategoriaMenu.Funcionalidade, "Consultar Resultados", Resource.Drawable.ampulhetahxx, "CONSULTARESULTADOS_WF", () => Utils.ShowActivity(this, typeof(ConsultaResultadosRalroZaAct), true), null, false, ""));
            lg.Add(new GDispatcher(ENCategoriaMenu.Funcionalidade, "Consultar Cotações", Resource.Drawable.relatedxx, "CONSULTACOTACOES_WF", () => Utils.ShowActivity(this, typeof(ConsultaCotacoesRalroZaAct), true), null, false, ""));

            Contexto.Ctx.AddComumRightMenu(this, lg);
            return lg;
        }

        /// <summary>
        /// Receipts of a type other than "ae" go to the shared last-document reprint. An "ae"
        /// receipt is read from stored base64 config, must be within ReimpresaoLimiteMinutos of the
        /// last document time, and is then deserialized and sent to DirecionarSlip with the option
        /// chosen in the picker. With a 10-minute limit, a document from 12 minutes ago throws the
        /// time-exceeded message.
        /// </summary>
        public static void SolicitarReimpressao(GActivity act)
        {
            try
            {
                if (Contexto.Ctx.LoadTpUltDoc() != "ae")
                {
                    Contexto.Ctx.ReimpressaoUltimoDocumento(act);
                    return;
                }
                string b64 = Contexto.Ctx.ConfigApp.Load("ultimaaeresp", "", true);
                // A missing saved response and an expired time limit are both raised as
                // exceptions, so the user sees them through the same error dialog as any other
                // failure.
                if (b64 == "") { throw new Exception("última Aposta Não Localizada"); }
                if (DateTime.Now.Subtract(Contexto.Ctx.LoadHrUltDoc()).TotalMinutes > Contexto.Ctx.AuthResp.ConfigsComum.ReimpresaoLimiteMinutos) { throw new Exception("Tempo para reimpressão excedido."); }
                EmitirApostaResp ultreq = Utils.DeserializeFromString<EmitirApostaResp>(b64);

                ReimpressaoPicker rp = new ReimpressaoPicker(act, new Action<string>(async (x) =>
                {
                    await EmitirRalroZa.DirecionarSlip(act, ultreq, true, x);
                }), (x) => { });
                rp.Show();
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(act, ex, "Erro Reimpressão de Aposta", "PLAY bet");
            }
        }
    }
}
