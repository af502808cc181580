/*
 * Lets the user choose a period, one event modality and a set of tournaments, fetches the event
 * results and lists them on screen or prints them as a slip. The modality menu lives in static
 * fields shared by every instance and is fetched in OnCreate when more than an hour has passed
 * since LastLoadMenu or the list is empty. Load wires the pickers and buttons only once the menu
 * is present. Executar builds the query from the pickers and passes a non-empty result to
 * ExecutarTela or ExecutarImpressora.
 */
using Android.App;
using Android.Content.PM;
using Android.OS;
using Android.Widget;
using BelroVan.Pcl.Dto;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using static Android.Content.PM.PackageManager;

namespace com.obvovio.droid.agent
{
    [Activity(Label = "Consultar Resultados", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = Android.Content.PM.ConfigChanges.KeyboardHidden)]
    public class ConsultaResultadosRalroZaAct : GActivity
    {
        /// <summary>
        /// dti runs from four days before today and dtf is today, both at midnight; they bound both
        /// the menu request and the period picker.
        /// </summary>
        DateTime dti;
        DateTime dtf;
        private LinearLayout llheader;

        private PeriodoPicker perpk;
        private ModalidadeEventoPicker modapk;
        private TorneioEventoPicker tornpk;


        private ListView lv;
        /// <summary>
        /// Static, so the time and the menu are shared by every instance of this activity within
        /// the process.
        /// </summary>
        private static DateTime LastLoadMenu;
        private static List<ModalidadeEvento> Menu = new List<ModalidadeEvento>();

        public ConsultaResultadosRalroZaAct()
        {
            dti = DateTime.Now.AddDays(-4).Date;
            dtf = DateTime.Now.Date;
        }

     
        /// <summary>
        /// base.OnCreate and SetContentView run before the first await, but Load runs only after
        /// the menu is present. If the fetch fails, Load is never called and llheader stays null,
        /// which OnBackPressed allows for.
        /// </summary>
        protected override async void OnCreate(Bundle bundle)
        {
            string loc = "a";
            try
            {
                loc = "a01";
                base.OnCreate(bundle);
                SetContentView(Resource.Layout.consultaresultados_layout);
                xabivback.Visibility = Android.Views.ViewStates.Visible;
                SetTitulo("Resultado de Eventos");

                if ((DateTime.Now.Subtract(LastLoadMenu).TotalHours > 1) || Menu == null || Menu.Count == 0)
                {
                    try
                    {
                        ShowProgressDialog("Carregando Menu", true);
                        // The period goes into the URL as yyyyMMdd digits for dti and then dtf.
                        List<ModalidadeEvento> rr = await Contexto.Ctx.RestClient.Get<List<ModalidadeEvento>>("api/v1/root/ModalidadesEvento/" + dti.ToString("yyyyMMdd") + "/" + dtf.ToString("yyyyMMdd") + "/1");
                        Menu = rr;
                      
                        Utils.Resolveww(Menu);

                        HideProgressDialog();
                        Load();

                    }
                    catch (Exception ex)
                    {
                        HideProgressDialog();
                        GToast.Show("cfgagtsant:" + ex.Message, true, ToastLength.Short);
                    }
                }
                else
                    Load();
                loc = "a99";

            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(this, ex, "Erro Create Cons Res  Loc:" + loc, "", false);
            }
        }

        private void Load()
        {
            try
            {
                llheader = FindViewById<LinearLayout>(Resource.Id.llheader);
                Button btperiodo = FindViewById<Button>(Resource.Id.btperiodo);
                Button btmenu = FindViewById<Button>(Resource.Id.btmenu);
                Button bttorn = FindViewById<Button>(Resource.Id.bttorn);
                Button btcons = FindViewById<Button>(Resource.Id.btcons);
                Button btimp = FindViewById<Button>(Resource.Id.btimp);
                lv = FindViewById<ListView>(Resource.Id.lv);

         
                // The picker is bounded by the same dti/dtf range that was used to fetch the menu.
                perpk = new PeriodoPicker(this, btperiodo, DateTime.Now.Date.AddDays(-1), DateTime.Now.Date, dti, dtf, 4);
                modapk = ModalidadeEventoPicker.CreateModalidadeEventoPickerSingle(this, btmenu, false, Menu, null, "Selecionar Modalidade");
                // tornpk is built on modapk, and its button starts disabled.
                tornpk = TorneioEventoPicker.CreateTorneioEventoPickerMultiple(this, bttorn, modapk, 1, 20, "Selecionar Torneios");
                bttorn.Enabled = false;

                

                // Both buttons share Executar: true fills the list, false prints.
                btcons.Click += async (s, e) => await Executar(true);
                btimp.Click += async (s, e) => await Executar(false);

            }
            catch (Exception ex)
            {
                GToast.Show(ex.Message, true, ToastLength.Short);
            }
        }

        private async Task Executar(bool tela)
        {
            try
            {
                modapk.ValidarSelecao();
                tornpk.ValidarSelecao();

                // Filters on an InicioEvento range, then joins ModalidadeId IN and TorneioId IN
                // with "And".
                QueryReq req = Utils.CriarQueryReq(perpk.GetBetween("InicioEvento"), "", "");
                req.AddWhere(modapk.GetIn(false, "ModalidadeId", false), "And");
                req.AddWhere(tornpk.GetIn(false, "TorneioId", false), "And");

                ShowProgressDialog("Carregando Resultados", true);

                List<EventoResultadoInfo> rr = (await Contexto.Ctx.RestClient.Post<QueryReq, QueryResp<List<EventoResultadoInfo>>>("api/v1/root/evento/resultado/info/list", req)).Result;
                // An empty list is raised as an error so the user sees "Nenhum Evento Localizado".
                if (rr.Count == 0)
                    throw new Exception("Nenhum Evento Localizado");
                HideProgressDialog();
                if (tela)
                    ExecutarTela(rr);
                else
                    await ExecutarImpressora(rr);
            }
            catch (Exception ex)
            {
                HideProgressDialog();
                GDialog.ShowErrorx(ex, "", "", false);
                
            }
        }

        /// <summary>
        /// Builds the slip with fixed 48-character separators and groups the games by TorneioId,
        /// each group ordered by start time.
        /// </summary>
        private async Task ExecutarImpressora(List<EventoResultadoInfo> rr)
        {
            GSlip sl = GSlip.Criar();

            sl.Add(sl.FONT_2() + "================================================");
            sl.Add(sl.FONT_3() + "         JOGOS  ");
            sl.Add(sl.FONT_2() + "================================================");

            // toant starts at 0, so the first record gets a heading unless its TorneioId is 0.
            int toant = 0;

            foreach (var r in rr.OrderBy(x => x.TorneioId).ThenBy(x=>x.InicioEvento).ToList())
            {
                if (toant != r.TorneioId)
                {
                    toant = r.TorneioId;
                    string info = "** DIVERSOS";
                    // The heading name comes from the first selected modality in Menu and the
                    // tournament whose TI matches; if either lookup fails, it stays "** DIVERSOS".
                    ModalidadeEvento moda = Menu.FirstOrDefault(x => x.MI == modapk.Selecionados[0].MI);
                    if (moda != null)
                    {
                        
                        var torn = moda.CobPM.Torns.FirstOrDefault(x => x.TI == r.TorneioId);
                        if (torn != null)
                            info = "Torneio " + r.TorneioId.ToString() + " - " + torn.No + " - " + torn.CNo;
                    }
                    sl.Add(sl.FONT_2() + sl.NEGRITOON() + ((String)info).Center(46));
              
                }

                // Each game line holds the start time, the first participant fitted to 11 columns
                // by Left, the result centred in 9, and the second participant fitted to 11 by
                // Right; it reads Participantes[0] and [1].
                sl.Add(sl.FONT_2() + r.InicioEvento.ToString("dd/MM HH:mm") + " " + r.Participantes[0].Nome.Left(11, " ") + " " + ((String)r.Resultado).Center(9) + " " + r.Participantes[1].Nome.Right(11, " "));



            }

            sl.Add(sl.FONT_2() + "================================================");
            sl.AddLF(3);

            await GPrinter.Criar().Imprimir(sl, true, false, -1, -1);

        }

        private void ExecutarTela(List<EventoResultadoInfo> rr)
        {
            try
            {
                ShowHeader(false);

                // The adapter also receives the selected modalities along with the results.
                var cons = new ConsultaResultadosRalroZaAdp(this, modapk.Selecionados, rr);
                lv.Adapter = cons;
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(ex, "", "", false);
            }
        }



        public override void OnBackPressed()
        {
            // llheader is null when Load never ran because the menu fetch failed, and Back then
            // simply leaves the activity.
            if (llheader == null || llheader.Visibility == Android.Views.ViewStates.Visible)
                base.OnBackPressed();
            else
                ShowHeader(true);
        }
        /// <summary>
        /// Keeps llheader and lv mutually exclusive: whenever one is visible, the other is Gone.
        /// </summary>
        private void ShowHeader(bool show)
        {
            llheader.Visibility = show ? Android.Views.ViewStates.Visible : Android.Views.ViewStates.Gone;
            lv.Visibility = llheader.Visibility == Android.Views.ViewStates.Visible ? Android.Views.ViewStates.Gone : Android.Views.ViewStates.Visible;

        }



    }
}
