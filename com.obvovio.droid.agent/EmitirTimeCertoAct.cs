/*
 * An Android activity screen for building one bet: the user taps items in grids of leagues, clubs
 * and draws, sets a stake through a value dialog, and then finishes or reprints. OnCreate inflates
 * the layout, binds the views, attaches the adapters and wires the handlers, then calls
 * EmitirAposta to create a fresh EmitirTimeCerto tied to this activity. The grid adapters reach
 * that bet through the static Currentx. They render selection state from it and forward taps to
 * it, so Currentx must be set before any grid draws. InformarValor opens a dialog whose buttons
 * and text box feed the bet's value, and the bet's CalculoChanged event writes the value back.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Android.App;
using Android.Content;
using Android.Runtime;
using Android.Util;
using Android.Views;
using Android.Views.InputMethods;
using Android.Widget;
using Android.OS;
using Android.Text;
using Android.Graphics;
using Android.Graphics.Drawables;
using BelroVan.Pcl.Dto;
using System.Net.Http;
using System.Runtime.CompilerServices;
using Java.Util.Zip;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// SingleTask keeps a single instance of this activity in its task. Declaring ScreenSize as
    /// handled means a screen size change is delivered to the running activity instead of
    /// recreating it.
    /// </summary>
    [Activity(Label = "Time Certo do Zenvivik", LaunchMode = Android.Content.PM.LaunchMode.SingleTask, ConfigurationChanges = Android.Content.PM.ConfigChanges.ScreenSize, Theme = "@style/TimeCertoTheme", ScreenOrientation = Android.Content.PM.ScreenOrientation.SensorPortrait)]
    public class EmitirTimeCertoAct : GActivity
    {
        public LinearLayout llpremio;
        public TextView tvpremio;
        public ImageView ivexcluir;
        public ImageView ivfinalizar;
        public ImageView ivrecuperar;
        public LinearLayout llcliente;
        public TextView tvcliente;
        public LinearLayout llsurpresinha;
        public LinearLayout llvalor;
        public TextView tvvaloraposta;
        public TextView tvvalorapagar;
        public LinearLayout llsurpresinhas;
        public GridView gvsurpresinhas;
        public EmitirTimeCertoSurpresinhasAdp SurpresinhasAdp;
        public FrameLayout flligas;
        public GridView gvligas;
        public EmitirTimeCertoDezenasAdp LigasAdp;
        public GridView gvclubes;
        public EmitirTimeCertoDezenasAdp ClubesAdp;
        public GridView gvapostas;
        public EmitirTimeCertoApostasAdp ApostasAdp;
        public GridView gvextracoes;
        public EmitirTimeCertoExtracoesAdp ExtracoesAdp;

        public static Color CorHeader = Color.ParseColor("#7330eb");
        public static Color CorForeSelecionada = Color.ParseColor("#ffffff");
        public static Color CorForeNaoSelecionada = Color.ParseColor("#1f1f1f");

        /// <summary>
        /// Holds the most recently created instance. The adapters below have no reference to the
        /// activity and reach it and its Aposta only through this field, which OnCreate assigns
        /// before creating them.
        /// </summary>
        public static EmitirTimeCertoAct Currentx;

        /// <summary>
        /// Holds the bet being built. EmitirAposta replaces it and OnBackPressed clears it. The
        /// adapters check it for null before asking about selection.
        /// </summary>
        public EmitirTimeCerto Aposta;

        /// <summary>
        /// Re-entry guard for InformarValor so that only one value dialog is open at a time. It is
        /// set when the dialog is built and cleared in the dialog's DismissEvent.
        /// </summary>
        bool InformarValorOcupado = false;
        protected override void OnCreate(Bundle bundle)
        {
            // Progress marker updated between steps and appended to the error message, so a
            // failure report shows how far creation got.
            var loc = "";

            try
            {
                loc = "a01 tc";
                base.OnCreate(bundle);
                SetContentView(Resource.Layout.EmitirAposta);
                Currentx = this;
                loc = "a02";

                AttachFloatLeftMenu(Contexto.Ctx.GetMainMenu(this));
                AttachFloatRightMenu(GetRightMenu());
                loc = "a02";

                // The bet-specific layout is appended into the base activity's container. The
                // values -1,-1 make it match the parent in both width and height.
                LinearLayout root = (LinearLayout)LayoutInflater.Inflate(Resource.Layout.EmitirTimeCerto, null);
                root.LayoutParameters = new ViewGroup.LayoutParams(-1, -1);
                xabllmain.AddView(root);
                SetTitulo("Time Certo Zenvivik");

                loc = "a03";

                ActionBar.SetBackgroundDrawable(new ColorDrawable(CorHeader));

                loc = "a05";

                llpremio = FindViewById<LinearLayout>(Resource.Id.llpremio);
                tvpremio = FindViewById<TextView>(Resource.Id.tvpremio);
                ivexcluir = FindViewById<ImageView>(Resource.Id.ivexcluir);
                ivfinalizar = FindViewById<ImageView>(Resource.Id.ivfinalizar);

                llcliente = FindViewById<LinearLayout>(Resource.Id.llcliente);
                tvcliente = FindViewById<TextView>(Resource.Id.tvcliente);

                llsurpresinha = FindViewById<LinearLayout>(Resource.Id.llsurpresinha);
                llvalor = FindViewById<LinearLayout>(Resource.Id.llvalor);
                tvvaloraposta = FindViewById<TextView>(Resource.Id.tvvaloraposta);
                tvvalorapagar = FindViewById<TextView>(Resource.Id.tvvalorapagar);

                loc = "a07a";
                llsurpresinhas = FindViewById<LinearLayout>(Resource.Id.llsurpresinhas);
                gvsurpresinhas = FindViewById<GridView>(Resource.Id.gvsurpresinhas);

                loc = "a07";
                flligas = FindViewById<FrameLayout>(Resource.Id.flligas);
                gvligas = FindViewById<GridView>(Resource.Id.gvligas);
                gvclubes = FindViewById<GridView>(Resource.Id.gvclubes);

                gvapostas = FindViewById<GridView>(Resource.Id.gvapostas);

                gvextracoes = FindViewById<GridView>(Resource.Id.gvextracoes);

                loc = "a08";
                SurpresinhasAdp = new EmitirTimeCertoSurpresinhasAdp();
                gvsurpresinhas.Adapter = SurpresinhasAdp;
                loc = "a09";
                LigasAdp = new EmitirTimeCertoDezenasAdp(true);
                gvligas.Adapter = LigasAdp;
                ClubesAdp = new EmitirTimeCertoDezenasAdp(false);
                gvclubes.Adapter = ClubesAdp;

                loc = "a092";
                ApostasAdp = new EmitirTimeCertoApostasAdp();
                gvapostas.Adapter = ApostasAdp;

                loc = "a10";
                ExtracoesAdp = new EmitirTimeCertoExtracoesAdp();
                gvextracoes.Adapter = ExtracoesAdp;

                // A tap on an empty part of the screen acts as the finish icon, but only while
                // that icon is visible.
                root.Click += (s, e) =>
                {
                    if (ivfinalizar.Visibility == ViewStates.Visible) ivfinalizar.PerformClick();
                };

                loc = "a11";
                //Comandos

                //Excluir
                ivexcluir.Click += (s, e) =>
                {
                    // Asks for confirmation. "Sim" discards the bet through ExcluirAposta and
                    // "Não" does nothing.
                    GDialog.ShowOptions(this, "Excluir Jogo", "", "Sim", () =>
                    {
                        ExcluirAposta();
                    }, "Não", () => { },"",null);
                };

                loc = "a12";
                //Premio Garantido
                llpremio.Click += (s, e) =>
                {
                    // Opens the value dialog without the summary and without requesting
                    // confirmation on accept.
                    InformarValor(false);
                };

                //Finalizar
                ivfinalizar.Click += (s, e) =>
                {
                    // Opens the value dialog in finishing mode: the summary is shown, and
                    // accepting a valid value goes on to Aposta.SolicitarConfirmacaox.
                    InformarValor(true);
                };

                loc = "a13";

                loc = "a14";
                llcliente.Click += (s, e) =>
                {
                    // The callback writes the chosen client text into tvcliente. The current text
                    // is passed in as the starting value.
                    Utils.InformarCliente(x=>tvcliente.Text = x, this, tvcliente.Text);
                };

                loc = "a15";
                llvalor.Click += (s, e) =>
                {
                    InformarValor(false);
                };

                loc = "a152";
                tvvalorapagar.Click += (s, e) =>
                {
                    InformarValor(false);
                };

                loc = "a16";
                llsurpresinha.Click += (s, e) =>
                {
                    // Reveals the surprise panel and asks the bet to generate surprises sized by
                    // how many items it currently holds in Dezenasx.
                    llsurpresinhas.Visibility = ViewStates.Visible;
                    Aposta.SetSurpresinhas(Aposta.Dezenasx.Count);
                };

                loc = "a17";
                // Without any draw available the activity finishes itself and throws
                // FieldAccessException. The dedicated catch below shows only a toast, and no bet
                // is created.
                if (Contexto.Ctx.ExtracoesTimeCerto.Count == 0)
                {
                    Finish();
                    throw new FieldAccessException("Nenhuma Extração Liberada");
                }

                // Creates the first bet only after every view and adapter exists, because
                // EmitirAposta notifies the adapters and focuses the clubs grid.
                EmitirAposta();

                loc = "a99";
            }
            catch (FieldAccessException e)
            {
                GToast.Show(e.Message, false, ToastLength.Long);
            }
            catch (Exception e)
            {
                // Any other failure shows a toast with the loc marker and then the error dialog.
                GToast.Show("Erro Create na:" + e.Message + " Loc:" + loc, true);
                GDialog.ShowErrorx(this, e, loc, "", false);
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
                // Clearing the bet before leaving lets the adapters' null checks treat the screen
                // as having no selection.
                this.Aposta = null;
            }
            catch (Exception e) { Utils.Nada(e); }

            base.OnBackPressed();
        }

        protected override void OnPause()
        {
            base.OnPause();
        }

        /// <summary>
        /// Resets the screen for a new bet. It hides the surprise panel, creates a new
        /// EmitirTimeCerto bound to this activity, redraws the league and club grids so no stale
        /// highlight remains, and focuses the clubs grid.
        /// </summary>
        public void EmitirAposta()
        {
            llsurpresinhas.Visibility = ViewStates.Gone;
            Aposta = new EmitirTimeCerto(this);
            NotificarAdapters();
            gvclubes.RequestFocus();
        }
        /// <summary>
        /// Discards the current bet by starting a new one. No state is carried over.
        /// </summary>
        void ExcluirAposta()
        {
            GToast.Show("Excluir Aposta", true);

            EmitirAposta();
        }
        /// <summary>
        /// Redraws only the league and club grids. The draw and bet grids are not notified here.
        /// </summary>
        public void NotificarAdapters()
        {
            LigasAdp.NotifyDataSetChanged();
            ClubesAdp.NotifyDataSetChanged();
        }

        /// <summary>
        /// Builds and shows the stake dialog. It returns at once while the static Aposta.Ocupado
        /// flag is set or while a dialog from this method is still open. The global:: qualification
        /// is needed because the field named Aposta would otherwise hide the class of the same
        /// name.
        /// </summary>
        public void InformarValor(bool finalizando)
        {
            if (global::com.obvovio.droid.agent.Aposta.Ocupado)
            {
                return;
            }
            if (InformarValorOcupado) return;
            InformarValorOcupado = true;
            var loc = "a";

            try
            {
                // The dialog is created first so the confirm handler can dismiss it. All views are
                // wired before Show is called.
                GDialog gd = new GDialog(this);

                loc = "a1";

                var vw = LayoutInflater.Inflate(Resource.Layout.EmitirTimeCertoValor, null);
                var tvresumo = vw.FindViewById<TextView>(Resource.Id.tvresumo);
                var ivfinalizarvalor = vw.FindViewById<ImageView>(Resource.Id.ivfinalizar);
                var etvaloraposta = vw.FindViewById<EditText>(Resource.Id.etvaloraposta);
                var ivbackspace = vw.FindViewById<ImageView>(Resource.Id.ivbackspace);

                loc = "a2";
                // Buttons come in pairs: each bma adds its step and the matching bme subtracts it.
                // The steps are 0.10, 0.50, 1, 5, 10 and 20, as passed to ClickValor below.
                var bma00010 = vw.FindViewById<GButton>(Resource.Id.bma00010);
                var bme00010 = vw.FindViewById<GButton>(Resource.Id.bme00010);
                var bma00050 = vw.FindViewById<GButton>(Resource.Id.bma00050);
                var bme00050 = vw.FindViewById<GButton>(Resource.Id.bme00050);

                var bma00100 = vw.FindViewById<GButton>(Resource.Id.bma00100);
                var bme00100 = vw.FindViewById<GButton>(Resource.Id.bme00100);
                var bma00500 = vw.FindViewById<GButton>(Resource.Id.bma00500);
                var bme00500 = vw.FindViewById<GButton>(Resource.Id.bme00500);

                var bma01000 = vw.FindViewById<GButton>(Resource.Id.bma01000);
                var bme01000 = vw.FindViewById<GButton>(Resource.Id.bme01000);

                var bma02000 = vw.FindViewById<GButton>(Resource.Id.bma02000);
                var bme02000 = vw.FindViewById<GButton>(Resource.Id.bme02000);

                loc = "a3";
                // The summary text is visible only in finishing mode; otherwise it takes no space.
                tvresumo.Visibility = Utils.ViewStateTrueVisibleFalseGone(finalizando);

                //Limpar
                loc = "a3a";
                ivbackspace.Click += (s, e) =>
                {
                    // The backspace icon resets the stake to zero rather than removing one digit,
                    // because ClickValor treats 0 as a reset.
                    ClickValor(etvaloraposta, 0);
                };

                loc = "a4";
                //Valor
                bma00010.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta, (decimal)0.1);
                };

                bme00010.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta, -(decimal)0.1);
                };

                bma00050.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta, (decimal)0.5);
                };

                bme00050.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta, -(decimal)0.5);
                };

                bma00100.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta, 1);
                };

                bme00100.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta, -1);
                };

                bma00500.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta, 5);
                };

                bme00500.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta, -5);
                };

                bma01000.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta, 10);
                };

                bme01000.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta, -10);
                };

                bma02000.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta, 20);
                };

                bme02000.Click += (s, e) =>
                {
                    ClickValor(etvaloraposta, -20);
                };

                //Confirmar
                ivfinalizarvalor.Click += async (s, e) =>
                {
                    if (Aposta.VlApostaBruta < Aposta.VlApostaMinima())
                    {
                        GToast.Show("Valor Mínimo:" + Aposta.VlApostaMinima().ToString("n2"), true);
                    }
                    else if (Aposta.VlApostaBruta > Aposta.VlApostaMaxima())
                    {
                        GToast.Show("Valor Máximo:" + Aposta.VlApostaMaxima().ToString("n2"), true);
                    }
                    else
                    {
                        HideKeyBoard(etvaloraposta);
                        gd.Dismiss();
                        if (finalizando)
                        {
                            Aposta.SolicitarConfirmacaox(this);
                        }
                    }
                };

                loc = "a5";
                //Atualizar botões de +/-
                etvaloraposta.TextChanged += (s, e) =>
                {
                    var vlmin = Aposta.VlApostaMinima();
                    var vlmax = Aposta.VlApostaMaxima();
                    var valoratual = Aposta.VlApostaBruta;

                    bma00010.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((valoratual + 0.1M) <= vlmax);
                    bma00050.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((valoratual + 0.5M) <= vlmax);
                    bma00100.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((valoratual + 1) <= vlmax);
                    bma00500.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((valoratual + 5) <= vlmax);
                    bma01000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((valoratual + 10) <= vlmax);
                    bma02000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((valoratual + 20) <= vlmax);

                    bme00010.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((valoratual - 0.1M) >= vlmin);
                    bme00050.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((valoratual - 0.5M) >= vlmin);
                    bme00100.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((valoratual - 1) >= vlmin);
                    bme00500.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((valoratual - 5) >= vlmin);
                    bme01000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((valoratual - 10) >= vlmin);
                    bme02000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((valoratual - 20) >= vlmin);

                };


                loc = "a6";
                etvaloraposta.SetFilters(new IInputFilter[]
                {
                    new DecimalInputFilter(10, 2)
                });

                // The keyboard's Done action confirms the stake, but only while the confirm icon
                // is visible.
                etvaloraposta.EditorAction += (s, e) =>
                {
                    if (e.ActionId == ImeAction.Done && ivfinalizarvalor.Visibility == ViewStates.Visible)
                    {
                        //Intercepta o Done e chama o click do finalizar
                        ivfinalizarvalor.PerformClick();
                    }
                };

                // Typed text is parsed and pushed into the bet only when it differs from the bet's
                // value. This matters because CalculoChanged writes the value back into this box,
                // and without the check each write would trigger another update.
                etvaloraposta.TextChanged += (s, e)
                    =>
                {
                    if (etvaloraposta.Text.ToDecimal() != Aposta.VlApostaBruta)
                    {
                        Aposta.SetValorEspecie(etvaloraposta.Text.ToDecimal());
                    }
                };

                // Refreshes the scrollable summary and writes the bet's value back into the box
                // only when it differs, showing zero as an empty box. In finishing mode the
                // confirm icon appears only for a stake above zero while the activity's own finish
                // icon is visible. Otherwise the confirm icon is always shown.
                Aposta.CalculoChanged += (s, e) =>
                {
                    tvresumo.MovementMethod = new Android.Text.Method.ScrollingMovementMethod();
                    tvresumo.Text = Aposta.GetResumo();
                    if (etvaloraposta.Text.ToDecimal() != Aposta.VlApostaBruta)
                    {
                        etvaloraposta.Text = Aposta.VlApostaBruta == 0 ? "" : Aposta.VlApostaBruta.ToString("#,##0.00");
                    }
                    if (finalizando)
                    {
                        ivfinalizarvalor.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Aposta.VlApostaBruta > 0 && ivfinalizar.Visibility == ViewStates.Visible);
                    }
                    else
                    {
                        ivfinalizarvalor.Visibility = ViewStates.Visible;
                    }
                };

                loc = "a7";

                // Seeds the dialog with the current stake by setting zero and then adding the
                // saved value back, so a stake of 5.00 goes 5.00 → 0 → 5.00. A saved value of 0
                // simply resets twice.
                var tmpvlapostabruta = Aposta.VlApostaBruta;
                ClickValor(etvaloraposta, 0);

                ClickValor(etvaloraposta, tmpvlapostabruta);

                // Clears the re-entry flag however the dialog closes, including a tap outside it,
                // which is allowed by the next lines.
                gd.DismissEvent += (s, e) =>
                {
                    InformarValorOcupado = false;
                };

                gd.SetContentView(vw);
                gd.SetCanceledOnTouchOutside(true);
                gd.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(90), -1);
                // The values -1,-2 make the window match the screen width and wrap its content
                // height.
                gd.Window.SetLayout(-1, -2);
                // Focus goes to the backspace icon and the keyboard is hidden, so the dialog opens
                // showing only the buttons.
                ivbackspace.RequestFocus();
                HideKeyBoard(etvaloraposta);
                loc = "99";
            }
            catch (Exception e)
            {
                GDialog.ShowErrorx(this, e, "Erro:" + loc);
            }
        }
        /// <summary>
        /// Changes the stake: 0 resets it to zero, and any other amount is added to the current
        /// stake. Negative steps subtract, so 3.00 with -0.50 gives 2.50. No limits are checked
        /// here; the button visibility and the confirm handler enforce the range.
        /// </summary>
        void ClickValor(TextView tvvalor, decimal v)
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
        /// Builds the right-side menu with reprint and a results query filtered to the TC type,
        /// then lets the shared context append its common entries.
        /// </summary>
        List<GDispatcher> GetRightMenu()
        {
            List<GDispatcher> disps = new List<GDispatcher>();

            disps.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Reimpressão", Resource.Drawable.reprint24, "REIMPRESSAO_WF", () => { SolicitarReimpressao(this); }));

            disps.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Consultar Resultados", Resource.Drawable.consultar24, "CONSULTARESULTADOS_WF", () =>
            {
                Resultado.ConsultarResultadosGeral(this, BelroVan.Pcl.Dto.TipoAposta.ENTipo.TC);
            }, null, false));

            Contexto.Ctx.AddComumRightMenu(this, disps);

            return disps;
        }

        /// <summary>
        /// Reprints the last document. If that document's type is not "TC", it delegates to the
        /// generic reprint. Otherwise it loads the stored response, fails if that is empty or older
        /// than ReimpresaoLimiteMinutos (with a limit of 10 minutes, a document issued 12 minutes
        /// ago is refused), then lets the picker pass the chosen option to DirecionarSlip. It is
        /// static so that any GActivity can call it.
        /// </summary>
        public static void SolicitarReimpressao(GActivity act)
        {
            try
            {
                if (Contexto.Ctx.LoadTpUltDoc() != "TC")
                {
                    Contexto.Ctx.ReimpressaoUltimoDocumento(act);
                    return;
                }

                var ultresp = Contexto.Ctx.ConfigApp.Load("ultimaTCresp", "", true);

                if (ultresp == "") throw new Exception("última Aposta Não Localizada");

                if (DateTime.Now.Subtract(Contexto.Ctx.LoadHrUltDoc()).TotalMinutes > Contexto.Ctx.AuthResp.ConfigsComum.ReimpresaoLimiteMinutos) throw new Exception("Tempo para reimpressão excedido.");


                var ultreq = Utils.DeserializeFromString<EmitirTimeCertoResp>(ultresp);

                ReimpressaoPicker pck = new ReimpressaoPicker(act, async x =>
                {
                    await EmitirTimeCerto.DirecionarSlip(act, ultreq, true, x);
                }, x => { });
                pck.Show();
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(act, ex, "Erro Reimpressão de Aposta");
            }
        }




    }

    /// <summary>
    /// One adapter class serves both the league grid and the club grid. The constructor flag picks
    /// which TipoDezena entries from ClubesTipoCerto are kept. The list is fixed at construction
    /// and stays empty when there is no agent or no AuthResp.
    /// </summary>
    public class EmitirTimeCertoDezenasAdp : BaseAdapter<ClubeTimeCerto>
    {
        public bool Ligas;

        public static Color CorSel = Color.ParseColor("#7330eb");
        public static Color CorNaoSel = Color.Transparent;
        public static Color CorBranco = Color.White;

        public List<ClubeTimeCerto> Itens = new List<ClubeTimeCerto>();

        public EmitirTimeCertoDezenasAdp(bool ligas)
        {
            Ligas = ligas;
            if (Contexto.Ctx.HasAgente && Contexto.Ctx.AuthResp != null)
            {
                Itens = Contexto.Ctx.AuthResp.ConfigsComum.ClubesTipoCerto.Where(x=>(x.TipoDezena == ClubeTimeCerto.ENTipoDezena.Liga && ligas) || (x.TipoDezena == ClubeTimeCerto.ENTipoDezena.Clube && !ligas)).ToList();
            }


        }

        /// <summary>
        /// The position doubles as the item id, since items have no other id here.
        /// </summary>
        public override long GetItemId(int position)
        {
            return position;
        }

        public override ClubeTimeCerto this[int position]
        {
            get
            {
                return Itens[position];
            }
        }

        public override int Count
        {
            get
            {
                return Itens.Count;
            }
        }

        /// <summary>
        /// The holder is stored in the row view's Tag. Its disp is rebound on every GetView, so the
        /// click handler attached once at inflation always acts on the item the recycled row
        /// currently shows.
        /// </summary>
        class ViewHolder : Java.Lang.Object
        {
            public LinearLayout llroot;
            public View vborder;
            public ImageView ivicon;
            public ClubeTimeCerto disp;
            public TextView tvnome;
        }

        ViewHolder GetViewHolder(View v)
        {
            return v.Tag as ViewHolder;
        }

        public override View GetView(int position, View cview, ViewGroup parent)
        {
            var item = this[position];
            // A recycled row reuses its holder. Only a new row is inflated and given its click
            // handler, so handlers are never stacked on one view.
            var holder = cview == null ? new ViewHolder() : GetViewHolder(cview);
            holder.disp = item;
            if (cview == null)
            {
                cview = EmitirTimeCertoAct.Currentx.LayoutInflater.Inflate(Resource.Layout.EmitirTimeCertoDezenasGridAdapter, null);

                holder.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
                holder.llroot.Click += (s, e) =>
                {
                    // Selection logic lives in the bet. After a tap, the bet decides what changes,
                    // and the grid reflects it on its next redraw.
                    EmitirTimeCertoAct.Currentx.Aposta.SelecionarDezena(holder.disp);
                };

                holder.vborder = cview.FindViewById<View>(Resource.Id.vborder);

                holder.tvnome = cview.FindViewById<TextView>(Resource.Id.tvnome);

                holder.ivicon = cview.FindViewById<ImageView>(Resource.Id.ivicon);
                holder.ivicon.Visibility = ViewStates.Invisible;

            }

            // A null icon name becomes an empty string, so the requested file is just ".png".
            SetIcone(item.Icone??"", holder.ivicon);



            holder.tvnome.Text = item.Nome;

            // The highlight comes from whether the current bet contains the item. The background
            // drawable and the text color switch together.
            if (EmitirTimeCertoAct.Currentx.Aposta != null && EmitirTimeCertoAct.Currentx.Aposta.ContemDezena(item))
            {
                holder.llroot.SetBackgroundResource(Resource.Drawable.timecertogriditenselecionado);
                holder.tvnome.SetTextColor(EmitirTimeCertoDezenasAdp.CorBranco);
            }
            else
            {
                holder.llroot.SetBackgroundResource(Resource.Drawable.timecertogriditemnaoselecionado);

                holder.tvnome.SetTextColor(EmitirTimeCertoDezenasAdp.CorSel);
            }
            // Names are shown only in the clubs grid. League cells keep the name invisible, with
            // its space reserved, and rely on the icon.
            holder.tvnome.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(!Ligas);
            cview.Tag = holder;

            return cview;
        }

        /// <summary>
        /// Builds the icon's resource URL from the name plus ".png", the app token and a width of
        /// 60, along with a cache file name. The cache name is stored in the ImageView's Tag before
        /// the download helper is called.
        /// </summary>
        private void SetIcone(string ico, ImageView iv)
        {
            var file = ico + ".png";


            string CacheBitmapUrl = Contexto.Ctx.AuthResp.ApiResourceUrl + "/api/v1/resources/timecerto/" + file + "?apptoken=" + Contexto.AppToken + "&width=60";
            string CacheBitmapFile = "cache_622x622" + file;

            iv.Tag = CacheBitmapFile;
            Utils.DownloadImagex(CacheBitmapUrl, CacheBitmapFile, iv, true);
        }

    }

    /// <summary>
    /// Serves the draws grid directly from Contexto.Ctx.ExtracoesTimeCerto on every call, so the
    /// count and items reflect that list at the moment the grid asks.
    /// </summary>
    public class EmitirTimeCertoExtracoesAdp : BaseAdapter<ExtracaoWorkForceAux>
    {
        public EmitirTimeCertoExtracoesAdp()
        {

        }

        public override long GetItemId(int position)
        {
            return position;
        }

        public override ExtracaoWorkForceAux this[int position]
        {
            get
            {
                return Contexto.Ctx.ExtracoesTimeCerto[position];
            }
        }

        public override int Count
        {
            get
            {
                return Contexto.Ctx.ExtracoesTimeCerto.Count;
            }
        }

        class ViewHolder : Java.Lang.Object
        {
            public ExtracaoWorkForceAux disp;
            public LinearLayout llroot;
            public View vborder;
            public TextView tvdata;
            public TextView tvhora;
        }

        ViewHolder GetViewHolder(View v)
        {
            return v.Tag as ViewHolder;
        }

        /// <summary>
        /// Uses the same holder pattern as the dezenas adapter: the tap handler is attached once
        /// and uses the rebound disp to select or unselect the draw through the bet.
        /// </summary>
        public override View GetView(int position, View cview, ViewGroup parent)
        {
            var item = this[position];
            var holder = cview == null ? new ViewHolder() : GetViewHolder(cview);
            holder.disp = item;
            if (cview == null)
            {
                cview = EmitirTimeCertoAct.Currentx.LayoutInflater.Inflate(Resource.Layout.EmitirTimeCertoExtracoesGridAdapter, null);

                holder.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
                holder.llroot.Click += (s, e) =>
                {
                    EmitirTimeCertoAct.Currentx.Aposta.SelecionarExtracao(holder.disp);
                };

                holder.vborder = cview.FindViewById<View>(Resource.Id.vborder);

                holder.tvdata = cview.FindViewById<TextView>(Resource.Id.tvdata);

                holder.tvhora = cview.FindViewById<TextView>(Resource.Id.tvhora);

            }



            // Each cell shows the draw's DL as day/month on one line and hour:minute on the other.
            holder.tvdata.Text = item.DL.ToString("dd/MM");
            holder.tvhora.Text = item.DL.ToString("HH:mm");

            // Selection styling uses drawables and foreground colors from EmitirSuper5Act, not
            // this activity's own color fields.
            if (EmitirTimeCertoAct.Currentx.Aposta != null && EmitirTimeCertoAct.Currentx.Aposta.ContemExtracao(item))
            {
                holder.vborder.SetBackgroundResource(Resource.Drawable.super5gridgeritemselecionado);

                holder.tvdata.SetTextColor(EmitirSuper5Act.CorForeSelecionada);
                holder.tvhora.SetTextColor(EmitirSuper5Act.CorForeSelecionada);

            }
            else
            {
                holder.vborder.SetBackgroundResource(Resource.Drawable.super5gridgeritemnaoselecionado);


                holder.tvdata.SetTextColor(EmitirSuper5Act.CorForeNaoSelecionada);
                holder.tvhora.SetTextColor(EmitirSuper5Act.CorForeNaoSelecionada);
            }

            cview.Tag = holder;

            return cview;
        }
    }

}
