/*
 * Screen for building and issuing a centena raffle bet. OnCreate binds the views, assigns the
 * three grid adapters and wires the click handlers, then calls EmitirAposta to create the
 * EmitirRifaCentena object held in Aposta; the handlers read that field only when clicked, so they
 * always act on the current bet. InformarValor opens a dialog where the value is typed or stepped:
 * the value goes into the bet through SetValorEspecie and comes back to the text box through the
 * bet's CalculoChanged event. SolicitarReimpressao reprints the last saved response if it is
 * recent enough.
 */
using Android.App;
using Android.Content.PM;
using Android.Graphics;
using Android.Graphics.Drawables;
using Android.OS;
using Android.Text;
using Android.Views;
using Android.Views.InputMethods;
using Android.Widget;
using BelroVan.Pcl.Dto;
using Org.Json;
using System;
using System.Collections.Generic;

namespace com.obvovio.droid.agent
{
    [Activity(Label = "Show De Centena", LaunchMode = LaunchMode.SingleTop, ConfigurationChanges = ConfigChanges.Orientation, Theme = "@style/RifaCentenaTheme", ScreenOrientation = ScreenOrientation.Portrait)]
    public class EmitirRifaCentenaAct : GActivity
    {
        /// <summary>
        /// CorHeader paints the action bar in OnCreate.
        /// </summary>
        public static Android.Graphics.Color CorHeader = Android.Graphics.Color.ParseColor("#176028");
        public static Android.Graphics.Color CorForeSelecionada = Android.Graphics.Color.ParseColor("#ffffff");
        public static Android.Graphics.Color CorForeNaoSelecionada = Android.Graphics.Color.ParseColor("#1f1f1f");

        public LinearLayout llpremio; public TextView tvpremio;
        public ImageView ivexcluir; public ImageView ivfinalizar; public ImageView ivrecuperar;
        public LinearLayout llcliente; public TextView tvcliente;
        public LinearLayout llsurpresinha; public TextView tvfaixa;
        public LinearLayout llvalor; public TextView tvvaloraposta; public TextView tvvalorapagar; public TextView tvvalorpremio;
        public LinearLayout llsurpresinhas; public GridView gvsurpresinhas; public EmitirRifaCentenaSurpresinhasAdp SurpresinhasAdp;
        public Button bt1corridas; public Button bt1a5corridas; public Button bt1axcorridas;
        public GridView gvcentenas; public EmitirRifaCentenaCentenasAdp CentenasAdp;
        public GridView gvextracoes; public EmitirRifaCentenaExtracoesAdp ExtracoesAdp;
        
        /// <summary>
        /// Holds the most recently created instance, assigned in OnCreate.
        /// </summary>
        public static EmitirRifaCentenaAct Currentx;
        /// <summary>
        /// The bet being built. EmitirAposta replaces it and OnBackPressed clears it. Every click
        /// handler dereferences it when it runs.
        /// </summary>
        public EmitirRifaCentena Aposta;
        /// <summary>
        /// Stops a second value dialog from opening while one is showing. It is set in
        /// InformarValor and cleared by the dialog's DismissEvent.
        /// </summary>
        bool InformarValorOcupado = false;

        protected override void OnCreate(Bundle bundle)
        {
            // Progress marker, reassigned after each stage so the catch block can report how far
            // OnCreate got before an exception.
            string x = "";
            try
            {
                base.OnCreate(bundle);
                SetContentView(Resource.Layout.EmitirRifaCentenaAct);
                EmitirRifaCentenaAct.Currentx = this;
                AttachFloatLeftMenu(Contexto.Ctx.GetMainMenu(this));
                AttachFloatRightMenu(GetRightMenu());
                var iv = (LinearLayout)LayoutInflater.Inflate(Resource.Layout.EmitirRifaCentenaContent, null);
                iv.LayoutParameters = new ViewGroup.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.MatchParent);
                xabllmain.AddView(iv);
                SetTitulo(TipoAposta.ENTipo.RC.GetLabel());
                x = "a03";
                ActionBar.SetBackgroundDrawable(new ColorDrawable(CorHeader));
                
                // With no extraction available the activity finishes. The FieldAccessException it
                // throws is caught below and shown as a plain toast rather than an error dialog.
                if (Contexto.Ctx.ExtracoesRifaCentena().Count == 0)
                {
                    Finish();
                    throw new FieldAccessException("Nenhuma Extração Liberada");
                }
                
                x = "a05";
                llpremio = FindViewById<LinearLayout>(Resource.Id.llpremio); tvpremio = FindViewById<TextView>(Resource.Id.tvpremio);
                ivexcluir = FindViewById<ImageView>(Resource.Id.ivexcluir); ivfinalizar = FindViewById<ImageView>(Resource.Id.ivfinalizar); ivrecuperar = FindViewById<ImageView>(Resource.Id.ivrecuperar);
                x = "a06";
                llcliente = FindViewById<LinearLayout>(Resource.Id.llcliente); tvcliente = FindViewById<TextView>(Resource.Id.tvcliente);
                tvfaixa = FindViewById<TextView>(Resource.Id.tvfaixa);
                llsurpresinha = FindViewById<LinearLayout>(Resource.Id.llsurpresinha);
                llvalor = FindViewById<LinearLayout>(Resource.Id.llvalor); tvvaloraposta = FindViewById<TextView>(Resource.Id.tvvaloraposta); tvvalorapagar = FindViewById<TextView>(Resource.Id.tvvalorapagar); tvvalorpremio = FindViewById<TextView>(Resource.Id.tvvalorpremio);
                x = "a07";
                bt1corridas = FindViewById<Button>(Resource.Id.bt1corridas); bt1a5corridas = FindViewById<Button>(Resource.Id.bt1a5corridas); bt1axcorridas = FindViewById<Button>(Resource.Id.bt1axcorridas);
                llsurpresinhas = FindViewById<LinearLayout>(Resource.Id.llsurpresinhas); gvsurpresinhas = FindViewById<GridView>(Resource.Id.gvsurpresinhas);
                gvcentenas = FindViewById<GridView>(Resource.Id.gvcentenas); gvextracoes = FindViewById<GridView>(Resource.Id.gvextracoes);
                x = "a08";
                SurpresinhasAdp = new EmitirRifaCentenaSurpresinhasAdp();
                gvsurpresinhas.Adapter = SurpresinhasAdp;
                x = "a09";
                CentenasAdp = new EmitirRifaCentenaCentenasAdp();
                gvcentenas.Adapter = CentenasAdp;
                x = "a10";
                ExtracoesAdp = new EmitirRifaCentenaExtracoesAdp();
                gvextracoes.Adapter = ExtracoesAdp;
                x = "a11";
                // A tap on the content area acts as the finalize icon, but only while that icon is
                // visible.
                iv.Click += (s, e) => { if (ivfinalizar.Visibility == ViewStates.Visible) ivfinalizar.PerformClick(); };
                ivexcluir.Click += (s, e) => GDialog.ShowOptions(this, "Excluir Jogo", "", "Sim", () => ExcluirAposta(), "Não", () => { }); ;
                x = "a12";
                llpremio.Click += (s, e) => Aposta.SolicitarConfirmacaox(this);
                // All three buttons share one handler; only each button's Tag string, passed to
                // SelecionarCorrida, tells them apart.
                bt1corridas.Click += (s, e) => Aposta.SelecionarCorrida(((Button)s).Tag.ToString());
                bt1a5corridas.Click += (s, e) => Aposta.SelecionarCorrida(((Button)s).Tag.ToString());
                bt1axcorridas.Click += (s, e) => Aposta.SelecionarCorrida(((Button)s).Tag.ToString());
                ivfinalizar.Click += (s, e) => InformarValor(true);
                x = "a13";
                ivrecuperar.Click += (s, e) => global::com.obvovio.droid.agent.Aposta.RecuperarAposta(this, TipoAposta.ENTipo.RC, tvcliente.Text);
                x = "a14";
                llcliente.Click += (s, e) => Utils.InformarCliente(cli => tvcliente.Text = cli, this, tvcliente.Text);
                x = "a15";
                llvalor.Click += (s, e) => InformarValor(false);
                x = "a152";
                tvvalorapagar.Click += (s, e) => InformarValor(false);
                x = "a16";
                // Shows the surpresinha panel and requests one surpresinha per chosen centena,
                // with a minimum of one: 0 centenas gives 1, and 3 give 3.
                llsurpresinha.Click += (s, e) => { llsurpresinhas.Visibility = ViewStates.Visible; Aposta.SetSurpresinhas(Aposta.Centenas.Count == 0 ? 1 : Aposta.Centenas.Count); };
                if (Contexto.Ctx.isGrupoRifaAgencia)
                {
                    // For agency groups, a download icon is inserted before the last two children
                    // of the root bar.
                    var imgfiltro = Utils.CreateImageView(this, Resource.Drawable.download_solid, 40, 40, 8, 10, 0);
                    xabllroot.AddView(imgfiltro, xabllroot.ChildCount - 2);
                    imgfiltro.Click += async (s, e) => Contexto.Ctx.AvaliarDownloadRifaJBNumeros(null, null, true);
                }
                x = "a17";
                // Runs after every view and adapter is assigned, because EmitirAposta uses
                // llsurpresinhas, gvcentenas and CentenasAdp.
                EmitirAposta();
                x = "a19";
                x = "a99";

            }
            catch (FieldAccessException x1)
            {
                GToast.Show(x1.Message, false, ToastLength.Long);
            }
            catch (Exception x1)
            {
                GToast.Show("Erro Create na:" + x1.Message + " Loc:" + x, true);
                GDialog.ShowErrorx(this, x1, x, "");
            }
            
        }

        protected override void OnResume()
        {
            
            base.OnResume();
            
        }

        public override void OnBackPressed()
        {
            // Drops the bet before the base back handling leaves the screen.
            try { Aposta = null; } catch (Exception ex) { ex.Nada(); }
            base.OnBackPressed();
        }

        protected override void OnPause()
        {           
            base.OnPause();
        }

        /// <summary>
        /// Starts a fresh bet: hides the surpresinha panel, builds a new EmitirRifaCentena bound to
        /// this activity, focuses the centena grid and refreshes its adapter. It is used both on
        /// creation and after the user confirms deletion.
        /// </summary>
        public void EmitirAposta()
        {
            llsurpresinhas.Visibility = ViewStates.Gone;
            Aposta = new EmitirRifaCentena(this);
            gvcentenas.RequestFocus();
            CentenasAdp.NotifyDataSetChanged();
        }

        private void ExcluirAposta()
        {
            GToast.Show("Excluir Aposta", true);
            EmitirAposta();
        }

        /// <summary>
        /// Opens the value dialog. When finalizando is true, the dialog also shows the bet summary
        /// and its confirm button asks for bet confirmation. The dialog does not open if a bet
        /// operation is busy, if this dialog is already open, or if the chosen centenas fail the
        /// availability check across the chosen extractions.
        /// </summary>
        public void InformarValor(bool finalizando)
        {
            if (global::com.obvovio.droid.agent.Aposta.Ocupado) return;
            if (InformarValorOcupado) return;
            if (!Contexto.Ctx.ValidarNumerosDisponiveisEmTodasAsExtracoes(TipoAposta.ENTipo.RC, Aposta.Extracoes, Aposta.Centenas))
                return;
            InformarValorOcupado = true;

            string x = "a";
            try
            {
                var gd = new GDialog(this);
                x = "a1";
                var dv = LayoutInflater.Inflate(Resource.Layout.EmitirJanelaCentenaContent, null);
                var tvresumo2 = dv.FindViewById<TextView>(Resource.Id.tvresumo);
                var ivfinalizar2 = dv.FindViewById<ImageView>(Resource.Id.ivfinalizar);
                var etvaloraposta2 = dv.FindViewById<EditText>(Resource.Id.etvaloraposta);
                var ivcashregister2 = dv.FindViewById<ImageView>(Resource.Id.ivcashregister);
                x = "a2";
                var bma00100 = dv.FindViewById<GButton>(Resource.Id.bma00100);
                var bme00100 = dv.FindViewById<GButton>(Resource.Id.bme00100);
                var bma00200 = dv.FindViewById<GButton>(Resource.Id.bma00200);
                var bme00200 = dv.FindViewById<GButton>(Resource.Id.bme00200);
                var bma00500 = dv.FindViewById<GButton>(Resource.Id.bma00500);
                var bme00500 = dv.FindViewById<GButton>(Resource.Id.bme00500);
                var bma01000 = dv.FindViewById<GButton>(Resource.Id.bma01000);
                var bme01000 = dv.FindViewById<GButton>(Resource.Id.bme01000);
                var bma02000 = dv.FindViewById<GButton>(Resource.Id.bma02000);
                var bme02000 = dv.FindViewById<GButton>(Resource.Id.bme02000);
                var bma05000 = dv.FindViewById<GButton>(Resource.Id.bma05000);
                var bme05000 = dv.FindViewById<GButton>(Resource.Id.bme05000);
                x = "a3";
                // The summary appears only when finalizing; otherwise it is removed from the
                // layout.
                tvresumo2.Visibility = finalizando.ViewStateTrueVisibleFalseGone();
                x = "a3a";
                // The cash-register icon resets the value to zero (see ClickValor).
                ivcashregister2.Click += (s, e) => ClickValor(etvaloraposta2, 0);
                x = "a4";
                // Each bma button adds its amount to the current value and the matching bme button
                // subtracts it.
                bma00100.Click += (s, e) => ClickValor(etvaloraposta2, Decimal.One);
                bme00100.Click += (s, e) => ClickValor(etvaloraposta2, Decimal.MinusOne);
                bma00200.Click += (s, e) => ClickValor(etvaloraposta2, 2);
                bme00200.Click += (s, e) => ClickValor(etvaloraposta2, -2);
                bma00500.Click += (s, e) => ClickValor(etvaloraposta2, 5);
                bme00500.Click += (s, e) => ClickValor(etvaloraposta2, -5);
                bma01000.Click += (s, e) => ClickValor(etvaloraposta2, 10);
                bme01000.Click += (s, e) => ClickValor(etvaloraposta2, -10);
                bma02000.Click += (s, e) => ClickValor(etvaloraposta2, 20);
                bme02000.Click += (s, e) => ClickValor(etvaloraposta2, -20);
                bma05000.Click += (s, e) => ClickValor(etvaloraposta2, 50);
                bme05000.Click += (s, e) => ClickValor(etvaloraposta2, -50);
                ivfinalizar2.Click += async (s, e) => {
                    try
                    {
                        // ValidarValor with true reports a problem by throwing. The message is
                        // shown and the dialog stays open.
                        Aposta.ValidarValor(Aposta.VlApostaBruta, true);
                    }
                    catch (Exception x1)
                    {
                        GToast.Show(x1.Message, true);
                        return;
                    }
                    // After a valid value the keyboard is hidden and the dialog is dismissed.
                    // Confirmation is requested first only in finalize mode.
                    HideKeyBoard(etvaloraposta2);
                    if (finalizando)
                    {                      
                        Aposta.SolicitarConfirmacaox(this);
                    }
                    gd.Dismiss();
                };
                x = "a5";
                // Each text change re-evaluates every step button against the bet's stored value.
                // A button stays visible only if the value it would produce passes ValidarValor;
                // for example, at 3.00 the minus-5 button tests -2.00. Invisible rather than gone
                // keeps the button grid from shifting.
                etvaloraposta2.TextChanged += (s, e) =>
                {
                    decimal v = Aposta.VlApostaBruta;
                    bma00100.Visibility = Aposta.ValidarValor(v + 1, false).ViewStateTrueVisibleFalseInvisible();
                    bma00200.Visibility = Aposta.ValidarValor(v + 2, false).ViewStateTrueVisibleFalseInvisible();
                    bma00500.Visibility = Aposta.ValidarValor(v + 5, false).ViewStateTrueVisibleFalseInvisible();
                    bma01000.Visibility = Aposta.ValidarValor(v + 10, false).ViewStateTrueVisibleFalseInvisible();
                    bma02000.Visibility = Aposta.ValidarValor(v + 20, false).ViewStateTrueVisibleFalseInvisible();
                    bma05000.Visibility = Aposta.ValidarValor(v + 50, false).ViewStateTrueVisibleFalseInvisible();
                    bme00100.Visibility = Aposta.ValidarValor(v - 1, false).ViewStateTrueVisibleFalseInvisible();
                    bme00200.Visibility = Aposta.ValidarValor(v - 2, false).ViewStateTrueVisibleFalseInvisible();
                    bme00500.Visibility = Aposta.ValidarValor(v - 5, false).ViewStateTrueVisibleFalseInvisible();
                    bme01000.Visibility = Aposta.ValidarValor(v - 10, false).ViewStateTrueVisibleFalseInvisible();
                    bme02000.Visibility = Aposta.ValidarValor(v - 20, false).ViewStateTrueVisibleFalseInvisible();
                    bme05000.Visibility = Aposta.ValidarValor(v - 50, false).ViewStateTrueVisibleFalseInvisible();
                };
                x = "a6";
                etvaloraposta2.SetFilters(new IInputFilter[] { new DecimalInputFilter(10,2) });
                // The keyboard's Done action behaves like the dialog's confirm button, and only
                // while that button is visible.
                etvaloraposta2.EditorAction += (sender, e2) =>
                {
                    if (e2.ActionId == Android.Views.InputMethods.ImeAction.Done)
                    {
                        if (ivfinalizar2.Visibility == ViewStates.Visible) ivfinalizar2.PerformClick();
                    }
                };
                // Typed text is pushed into the bet only when it differs from the stored value.
                // This comparison, together with the one in CalculoChanged, keeps the two handlers
                // from rewriting each other endlessly.
                etvaloraposta2.TextChanged += (s, e) => {
                    if (etvaloraposta2.Text.ToDecimal() != Aposta.VlApostaBruta)
                        Aposta.SetValorEspecie(etvaloraposta2.Text.ToDecimal());
                };
                // When the bet recalculates, the summary is refreshed and the text box is
                // rewritten in #,##0.00 format, or emptied at zero, whenever it disagrees with the
                // stored value. In finalize mode, confirm needs a positive value and a visible
                // main finalize icon. Otherwise confirm is always shown so a value can simply be
                // accepted.
                Aposta.CalculoChanged += (s, e) =>
                {
                    tvresumo2.Text = Aposta.GetResumo();
                    if (etvaloraposta2.Text.ToDecimal() != Aposta.VlApostaBruta)
                        etvaloraposta2.Text = Aposta.VlApostaBruta == 0 ? "" : Aposta.VlApostaBruta.ToString("#,##0.00");

                    if (finalizando)
                        ivfinalizar2.Visibility = (Aposta.VlApostaBruta > 0 && ivfinalizar.Visibility == ViewStates.Visible).ViewStateTrueVisibleFalseInvisible();
                    else
                        ivfinalizar2.Visibility = ViewStates.Visible;
                };
                x = "a7";
                // Setting the value to zero and then adding the saved value leaves it unchanged
                // (12.50, then 0, then 0 + 12.50). Both SetValorEspecie calls run after the
                // handlers above are attached.
                var vlapostabruta = Aposta.VlApostaBruta;
                ClickValor(etvaloraposta2, 0);
                ClickValor(etvaloraposta2, vlapostabruta);
                // Clears the busy flag on every dismissal, including a touch outside the dialog,
                // which is allowed just below.
                gd.DismissEvent += (s, e) => { InformarValorOcupado = false; };     

                gd.SetContentView(dv);
                gd.SetCanceledOnTouchOutside(true);
                // Placed at the top and horizontally centred, then sized to wrap its content.
                gd.Show(GravityFlags.Top | GravityFlags.CenterHorizontal, -1, 20, -1, -1);
                gd.Window.SetLayout(ViewGroup.LayoutParams.WrapContent, ViewGroup.LayoutParams.WrapContent);
                gd.DismissEvent += (s, e) => { };
                // Focus moves to the cash-register icon and the keyboard is hidden, so the dialog
                // opens without the keyboard covering it.
                ivcashregister2.RequestFocus();
                HideKeyBoard(etvaloraposta2);
                x = "99";
            }
            catch (Exception x1)
            {
                GDialog.ShowErrorx(this, x1, "Erro:" + x);
            }
            
        }

        /// <summary>
        /// Zero means reset; any other amount is a step added to the current value. For example,
        /// 10.00 with -2 gives 8.00.
        /// </summary>
        private void ClickValor(TextView tvvalor, decimal v)
        {
            if (v == 0)
                Aposta.SetValorEspecie(0);
            else
                Aposta.SetValorEspecie(Aposta.VlApostaBruta + v);            
        }

        /// <summary>
        /// The two screen-specific entries, reprint and results lookup for this bet type, come
        /// first; the shared entries are appended after them.
        /// </summary>
        List<GDispatcher> GetRightMenu()
        {
            List<GDispatcher> menus = new List<GDispatcher>();
            menus.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Reimpressão", Resource.Drawable.icon_reimp, "REIMPRESSAO_WF", () => SolicitarReimpressao(this), null, true, ""));
            menus.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Consultar Resultados", Resource.Drawable.ic_cronometro, "CONSULTARESULTADOS_WF", () => Resultado.ConsultarResultadosGeral(this, TipoAposta.ENTipo.RC)
                , null, false, ""));
            Contexto.Ctx.AddComumRightMenu(this, menus);
            return menus;
        }

        /// <summary>
        /// Static so any GActivity can request it. When the last document was not of type "rc", the
        /// generic last-document reprint is used instead.
        /// </summary>
        public static void SolicitarReimpressao(GActivity act)
        {
            try
            {
                if (Contexto.Ctx.LoadTpUltDoc() != "rc")
                {
                    Contexto.Ctx.ReimpressaoUltimoDocumento(act);
                    return;
                }
                    

                // The last response is read from the stored setting "ultimarcresp". An empty value
                // means there is nothing to reprint.
                var json = Contexto.Ctx.ConfigApp.Load("ultimarcresp", "", true);
                if (json == "")
                    throw new Exception("última Aposta Não Localizada");

                // The reprint window is counted in minutes from the last document's time. With a
                // limit of 10, a document from 15 minutes ago fails (15 > 10), while one from
                // exactly 10 minutes ago passes.
                if (DateTime.Now.Subtract(Contexto.Ctx.LoadHrUltDoc()).TotalMinutes > Contexto.Ctx.AuthResp.ConfigsComum.ReimpresaoLimiteMinutos)
                    throw new Exception("Tempo para reimpressão excedido.");

                var ultreq = json.DeserializeFromString<EmitirRifaCentenaResp>();
                // The picker's chosen option is passed to DirecionarSlip along with the saved
                // response and true; the cancel callback does nothing.
                var picker = new ReimpressaoPicker(act, async x => await EmitirRifaCentena.DirecionarSlip(act, ultreq, true, x), x => { });
                picker.Show();
            }
            catch (Exception x)
            {
                // Every failure above, including the thrown messages, ends in this error dialog.
                GDialog.ShowErrorx(act, x, "Erro Reimpressão de Aposta");
            }         
        }
    }
}
