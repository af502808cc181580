/*
 * Shows the open "bolão de dezena" pools from the shared context as tappable cards, and provides
 * an adapter for the 00–99 number grid. OnCreate builds the screen, menus and a new button;
 * OnResume requests a download, subscribes to the channel and refreshes the cards; OnDestroy
 * schedules the unsubscription. RefreshBolaoDezenas filters and sorts Contexto.Ctx.BolaoDezenas
 * and rebuilds the views only when an MD5 of the serialized list changes. The adapter reaches the
 * activity through the static Currentx to inflate its views, takes its selection limit from
 * BolaoDezena.Bolao.QtD and calls BolaoDezena.Calcular after every selection change.
 */
using Android.App;
using Android.Content.PM;
using Android.Graphics;
using Android.Graphics.Drawables;
using Android.OS;
using Android.Views;
using Android.Views.InputMethods;
using Android.Widget;
using System;
using System.Collections.Generic;
using System.Linq;
using BelroVan.Pcl.Dto;
using Newtonsoft.Json;
using Android.Net.Wifi.P2p;
using System.Security.Cryptography;

namespace com.obvovio.droid.agent
{
    [Activity(Label = "Bolao de Dezena", ScreenOrientation = ScreenOrientation.Portrait, LaunchMode = LaunchMode.SingleTop, ConfigurationChanges = ConfigChanges.Orientation, Theme = "@style/BolaoDezenaTheme")]
    public class EmitirBolaoDezenaAct : GActivity
    {
        /// <summary>
        /// Container for the cards, looked up in OnCreate; UpdateBolaoDezenasUi empties and refills
        /// it.
        /// </summary>
        public LinearLayout llbds;

        /// <summary>
        /// Set in OnCreate; the adapter's GetView uses its LayoutInflater, so the adapter needs an
        /// activity to have been created first.
        /// </summary>
        public static EmitirBolaoDezenaAct Currentx;

        /// <summary>
        /// The list currently shown. Its serialized hash is compared with the new list's hash to
        /// decide whether to rebuild. It starts empty, so an empty first refresh hashes the same
        /// and draws nothing.
        /// </summary>
        public List<BolaoDezenaWorkForceAux> BolaoDezenas = new List<BolaoDezenaWorkForceAux>();

        //cores
        public static Color CorHeader = Color.ParseColor("#3975b6");
        /// <summary>
        /// Text colour of a selected number in the adapter; the next field is for unselected
        /// numbers.
        /// </summary>
        public static Color CorForeSelecionada = Color.ParseColor("#ffffff");
        public static Color CorForeNaoSelecionada = Color.ParseColor("#1f1f1f");        

        protected override void OnCreate(Bundle bundle)
        {
            // Progress marker set before each step, reported in the toast and error dialog so the
            // failing step can be found.
            var loc = "a";

            try
            {
                loc = "a01";

                //tela
                base.OnCreate(bundle);
                SetContentView(Resource.Layout.EmitirBolaoDezenaActLayout);
                
                Currentx = this;

                loc = "a02";
                AttachFloatLeftMenu(Contexto.Ctx.GetMainMenu(this));
                AttachFloatRightMenu(GetRightMenu());

                loc = "a02";
                //config dos dados
                var datarow = (LinearLayout)LayoutInflater.Inflate(Resource.Layout.EmitirBolaoDezenaInfoLayout, null);
                // -1 is MatchParent for both width and height.
                datarow.LayoutParameters = new ViewGroup.LayoutParams(-1, -1);
                xabllmain.AddView(datarow);

                //titulo
                this.SetTitulo("Bolão de Dezena");

                loc = "a03";
                //cor da barra
                ActionBar.SetBackgroundDrawable(new ColorDrawable(CorHeader));

                loc = "a06";

                // adiciona botao novo na barra do menu
                var imgNew = Utils.CreateImageView(this, Resource.Drawable.icon_novo, 40, 40, 8, 10, 0);
                // Inserts the button before the last two children already in the bar.
                xabllroot.AddView(imgNew, xabllroot.ChildCount - 2);
                imgNew.Click += async (s, e) =>
                {
                    Contexto.Ctx.AvaliarDownLoadBolaoDezenas(true, true);
                };
                loc = "a07";
                this.llbds = FindViewById<LinearLayout>(Resource.Id.llbds);


                loc = "a99";
            }
            catch (Exception ex)
            {
                GToast.Show("Erro Create na:" + ex.Message + " Loc:" + loc, true);
                GDialog.ShowErrorx(this, ex, loc);
            }
        }

        protected override void OnResume()
        {
            base.OnResume();
            try
            {
                // Runs on every resume, so the list is re-evaluated each time the screen returns.
                Contexto.Ctx.AvaliarDownLoadBolaoDezenas(true);
                Contexto.Ctx.AssinarCanalBolaoDezena();
                this.RefreshBolaoDezenas();
            }
            catch (Exception ex)
            {
                GToast.Show("erro Resume:" + ex.Message, true);
            }
        }

        public override void OnBackPressed()
        {
            base.OnBackPressed();
        }

        protected override void OnPause()
        {
            base.OnPause();
        }

        protected override void OnDestroy()
        {
            try
            {
                // Errors are swallowed so that base.OnDestroy below still runs.
                Contexto.Ctx.AgendarCancelamentoAssinaturaCanalBolaoDezena();
            }
            catch (Exception ex)
            {
            }
            base.OnDestroy();
        }

        

        #region menu
        List<GDispatcher> GetRightMenu()
        {
            var lst = new List<GDispatcher>();

            // The reprint entry calls the static SolicitarReimpressao with this activity.
            lst.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Reimpressão", Resource.Drawable.icon_menurimp, "REIMPRESSAO_WF", () => SolicitarReimpressao(this)));
            lst.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Consultar Resultados", Resource.Drawable.icon_consultar_resultado, "CONSULTARESULTADOS_WF", () => Resultado.ConsultarResultadosGeral(this, TipoAposta.ENTipo.BD)));

            //menu comum
            Contexto.Ctx.AddComumRightMenu(this, lst);
            return lst;
        }
        #endregion

        #region methods


        #region bdesempenho
        public void RefreshBolaoDezenas()
        {
            // Hash of the list shown before it is replaced, compared below.
            var md5 = Utils.GerarMD5Hash(Utils.SerializeToString(this.BolaoDezenas, Formatting.None));

            // Keeps open pools whose closing time SorL, moved earlier by Off minutes, is still in
            // the future. For example, SorL 20:00 with Off 15 is hidden from 19:45 on. Sorted by
            // Ord, then SorL, then Tit.
            var lista = Contexto.Ctx.BolaoDezenas.
                Where(x => x.SorL.AddMinutes(-1 * x.Off) > DateTime.Now && x.St == BelroVan.Pcl.Dto.BolaoDezena.ENStatus.Aberto).
                OrderBy(x => x.Ord).ThenBy(x => x.SorL).ThenBy(x=>x.Tit).ToList();

            var md52 = Utils.GerarMD5Hash(Utils.SerializeToString(lista, Formatting.None));

            // The field is always replaced, but views are rebuilt only on a hash mismatch, which
            // avoids redrawing on every resume when nothing changed.
            this.BolaoDezenas = lista;

            if (md5 != md52)
            {
                UpdateBolaoDezenasUi();
            }
        }

        void UpdateBolaoDezenasUi()
        {
            // The rebuild starts from scratch each time, so all earlier cards and their handlers
            // are dropped.
            this.llbds.RemoveAllViews();

            foreach (var x in this.BolaoDezenas)
            {
                // Each card has its own try, so one bad item shows a toast and the rest still
                // load.
                try
                {
                    var v = (LinearLayout)LayoutInflater.Inflate(Resource.Layout.EmitirBolaoDezenaContainerItemLayout, null);

                    var tvac = v.FindViewById<TextView>(Resource.Id.tvac);
                    // Grouped thousands and two decimals, using the current culture's separators.
                    tvac.Text = "Prêmio Acumulado: " + x.VlP.ToString("#,##0.00");

                    //populando os dados da imagem
                    var iv = v.FindViewById<ImageView>(Resource.Id.iv);
                    Utils.ResolveAtualizarImageInImageView(iv, "BolaoDezena", x.Ic + ".png", 200);
                    // Each handler captures its own foreach item, so tapping a card opens that
                    // pool.
                    iv.Click += (s, e) =>
                    {
                        BolaoDezena.Show(this, x);
                    };

                    this.AddBolaoDezenaView(v, x);

                }
                catch (Exception ex)
                {
                    GToast.Show("Erro Carregando BolaoDezena " + x.Bi + " " + ex.Message, true);
                }
            }
        }

        /// <summary>
        /// Adds a new horizontal row to llbds right away and marks it with Tag "1" when telacheia
        /// is true, otherwise "0".
        /// </summary>
        LinearLayout CreateLl(bool telacheia)
        {
            var lapd = new LinearLayout(this);
            lapd.Orientation = Orientation.Horizontal;
            lapd.Clickable = false;

            ViewGroup.LayoutParams viewGroupLp = new ViewGroup.LayoutParams(-1, -1);
            this.llbds.AddView(lapd, viewGroupLp);
            lapd.SetGravity(GravityFlags.CenterHorizontal);
            if (telacheia)
                lapd.Tag = "1";
            else
                lapd.Tag = "0";

            return lapd;
        }

        /// <summary>
        /// Every card gets a row of its own. When rf.Tc is true the first row is tagged "1", so a
        /// second row is created and the card goes into that one. Weight 1 with 10 px margins
        /// centres the card across the row.
        /// </summary>
        void AddBolaoDezenaView(LinearLayout v, BolaoDezenaWorkForceAux rf)
        {
            LinearLayout ll = null;

            ll = CreateLl(rf.Tc);

            if (ll.Tag.ToString() == "1")
            {
                ll = CreateLl(rf.Tc);
            }

            var lp = new LinearLayout.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.MatchParent);
            lp.SetMargins(10, 10, 10, 10);

            lp.Weight = 1;
            lp.Gravity = GravityFlags.Center;
            ll.AddView(v, lp);

        }

        #endregion

        /// <summary>
        /// When the last document type is not "bd", the generic reprint runs. Otherwise the saved
        /// "ultimabdresp" JSON is used, and it must be non-empty and within the time limit. For
        /// example, a limit of 10 with the last document 12 minutes old throws. Any exception is
        /// shown in the error dialog.
        /// </summary>
        public static void SolicitarReimpressao(GActivity act)
        {
            try
            {
                if (Contexto.Ctx.LoadTpUltDoc() != "bd")
                {
                    Contexto.Ctx.ReimpressaoUltimoDocumento(act);
                }
                else
                {
                    var v = Contexto.Ctx.ConfigApp.Load("ultimabdresp", "", true);
                    if (v == "")
                        throw new Exception("último Bolao Dezena Não Localizada");

                    if (DateTime.Now.Subtract(Contexto.Ctx.LoadHrUltDoc()).TotalMinutes > Contexto.Ctx.AuthResp.ConfigsComum.ReimpresaoLimiteMinutos)
                    {
                        throw new Exception("Tempo para reimpressão excedido.");
                    }

                    EmitirBolaoDezenaResp ultreq = Utils.DeserializeFromString<EmitirBolaoDezenaResp>(v);

                    // The first callback passes the picker's choice s to DirecionarSlip for the
                    // saved response; the second callback does nothing.
                    var dialog = new ReimpressaoPicker(act,
                        async (s) =>
                    {
                        await BolaoDezena.DirecionarSlip(act, ultreq, true, s);
                    },
                        (s) =>
                    {

                    });
                    dialog.Show();
                }
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(act, ex, "Erro Reimpressão de Bolao de Dezena");
            }
        }
        #endregion
    }

    #region adapters
    /// <summary>
    /// Grid adapter holding the 100 two-digit numbers in Itens and the chosen ones, in pick order,
    /// in Selecionados.
    /// </summary>
    public class EmitirBolaoDezenaDezenasAdp : BaseAdapter<string>
    {
        public List<string> Itens = new List<string>();
        public List<string> Selecionados = new List<string>();

        /// <summary>
        /// Fills Itens with "00" to "99", 100 entries, so each position equals its number.
        /// </summary>
        public EmitirBolaoDezenaDezenasAdp()
        {
            Itens.Clear();
            for (int i = 0; i < 100; i++)
                Itens.Add(i.ToString("00"));
        }

        public override long GetItemId(int position)
        {
            return position;
        }
        public override string this[int position]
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
        public override View GetView(int position, View cview, ViewGroup parent)
        {
            var item = this[position];

            // A fresh view is inflated on every call and cview is ignored, so each row gets its
            // own new click handler.
            cview = EmitirBolaoDezenaAct.Currentx.LayoutInflater.Inflate(Resource.Layout.EmitirBolaoDezenaItemLayout, null);
            
            var ll = cview.FindViewById<LinearLayout>(Resource.Id.ll);
            var v = cview.FindViewById<View>(Resource.Id.v);
            var tv = cview.FindViewById<TextView>(Resource.Id.tv);

            ll.Click += (s, e) =>
            {
                SelecionarDezena(item);
            };

            tv.Text = item;

            // A selected number gets the "last" background only when it is the one that completed
            // the set. The other selected numbers get the normal selected background.
            if (ContemDezena(item))
            {
                v.SetBackgroundResource(UltimaDezena(item) ? Resource.Drawable.dezena_ultimo : Resource.Drawable.dezena_selecionado);
                tv.SetTextColor(EmitirBolaoDezenaAct.CorForeSelecionada);
            }
            else
            {
                v.SetBackgroundResource(Resource.Drawable.dezena_naoselecionado);
                tv.SetTextColor(EmitirBolaoDezenaAct.CorForeNaoSelecionada);
            }
            return cview;
        }


        public bool UltimaDezena(string d)
        {
            try
            {
                // Count must equal QtD before indexing. With QtD 0 the index -1 throws, and the
                // exception falls through to false, as any error here does.
                return this.Selecionados.Count == BolaoDezena.Bolao.QtD && this.Selecionados[BolaoDezena.Bolao.QtD-1] == d;
            }
            catch (Exception ex)
            {
            }
            return false;
        }
        public bool ContemDezena(string d)
        {
            return this.Selecionados.Contains(d);
        }

        public void Clear()
        {
            this.Selecionados.Clear();
            this.NotifyDataSetChanged();
            BolaoDezena.Calcular();
        }
        /// <summary>
        /// An empty or already complete selection is cleared first. A partial selection is kept and
        /// topped up to QtD.
        /// </summary>
        public void GerarAleatorio()
        {
           

            //se nada foi selecionado ou se ele ja estava completo
            //a gente reseta os dados
            if (this.Selecionados.Count == 0 || this.Selecionados.Count == BolaoDezena.Bolao.QtD)
                Clear();


            //agora a gente so adiciona se ja nao tiver o total necessario
            while (this.Selecionados.Count < BolaoDezena.Bolao.QtD)
            {
                // Next(1, 99) yields 1 to 98, so "00" and "99" are never drawn here. Numbers
                // already chosen are skipped and drawn again.
                var r = Contexto.Ctx.Rnd.Next(1, 99);

                if (!this.ContemDezena(r.ToString("00")))
                    SelecionarDezena(r.ToString("00"));
            }


            this.NotifyDataSetChanged();
            BolaoDezena.Calcular();
        }
        /// <summary>
        /// Tapping a chosen number removes it. A new number is added only while below QtD, so taps
        /// at the limit are ignored. Each call refreshes the grid and recalculates, including every
        /// pick made by GerarAleatorio.
        /// </summary>
        public void SelecionarDezena(string d)
        {
            if (this.ContemDezena(d))
                this.Selecionados.Remove(d);
            else
                if (this.Selecionados.Count < BolaoDezena.Bolao.QtD)
                this.Selecionados.Add(d);

            this.NotifyDataSetChanged();
            BolaoDezena.Calcular();

        }
    }


    #endregion

}
