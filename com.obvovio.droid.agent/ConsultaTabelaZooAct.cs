/*
 * Shows the logged-in agent's zoo table as a list of text lines, either on screen or printed.
 * OnCreate builds the list once from Agencia.GetTabelaJbxx and hands the same list to both
 * buttons. ExecutarTela binds the list and hides the header. ExecutarImpressora writes the same
 * lines to a slip. Back press returns from the list to the header before closing the screen.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Android.App;
using Android.Content.PM;
using Android.OS;
using Android.Widget;

namespace com.obvovio.droid.agent
{
    [Activity(Label = "Consultar Tabela", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = global::Android.Content.PM.ConfigChanges.KeyboardHidden)]            
	public class ConsultaTabelaZooAct : GActivity {

        private LinearLayout llheader;
        private ListView lv;

        
        protected override async void OnCreate(Bundle bundle) {
            string loc = "a";
            try {
                loc = "a01"; base.OnCreate(bundle);

                SetContentView(Resource.Layout.consulta_tabela_zoo);
                xabivback.Visibility = Android.Views.ViewStates.Visible;
                SetTitulo("Tabela " + Contexto.Ctx.TituloProdutoJB());

                llheader = FindViewById<LinearLayout>(Resource.Id.conresult_llheader);
                Button bt_imprimir = FindViewById<Button>(Resource.Id.conresult_bt_imprimir);
                Button bt_listar = FindViewById<Button>(Resource.Id.conresult_bt_apurar);
                lv = FindViewById<ListView>(Resource.Id.conresult_lv);

                // Computed once, so every listing and printout during this activity's lifetime
                // shows the same snapshot.
                List<string> ls = Agencia.GetTabelaJbxx(Contexto.Ctx.PadraoAgenteLogado.TabelaZoo);

                bt_listar.Click += async (s,e) => {ExecutarTela(ls);};
                // Errors are caught inside the handler because it runs after OnCreate's try block
                // has finished.
                bt_imprimir.Click += async (s,e) => { try { await ExecutarImpressora(ls); } catch (Exception ex) { GDialog.ShowErrorx(ex); } };

                // The screen opens with the list shown and the header hidden; pressing back
                // reveals the header.
                ExecutarTela(ls);
                loc = "a99";
            } catch (Exception ex) {
                GDialog.ShowErrorx(this, ex, " Loc:" + loc);
            }
        }
        /// <summary>
        /// Lines are printed as given in FONT_2, without padding or truncation. The wide layout
        /// uses 48-character rules and the narrow layout 32.
        /// </summary>
        private async Task ExecutarImpressora(List<string> ls) {
            GSlip ss = GSlip.Criar(""); 
            switch (ss.Layout) {
                case GSlip.ENLayout.Largo:
                    ss.Add(ss.FONT_2() + "================================================");
                    ss.Add(ss.FONT_3() + Contexto.Ctx.TituloJB().Center(23));
                    ss.Add(ss.FONT_2() + "================================================");
                    foreach (string l in ls) {
                        ss.Add(ss.FONT_2() + l);
                    }
                    ss.Add(ss.FONT_2() + "================================================");
                    ss.AddLF(3);
                    await GPrinter.Criar("").Imprimir(ss); 
                    break;
                case GSlip.ENLayout.Estreito:
                    ss.Add(ss.FONT_2() + "================================");
                    ss.Add(ss.FONT_3() + Contexto.Ctx.TituloJB().Center(16));
                    ss.Add(ss.FONT_2() + "================================");
                    foreach (string l in ls) {
                        ss.Add(ss.FONT_2() + l);
                    }
                    ss.Add(ss.FONT_2() + "================================");
                    ss.AddLF(3);
                    await GPrinter.Criar("").Imprimir(ss); 
                    break;
            }
                
        }
        private void ExecutarTela(List<string> ls) {
            try {
                ShowHeader(false);
                // This ArrayAdapter constructor needs simple_list_item_6 to be a layout whose root
                // is a TextView.
                lv.Adapter = new ArrayAdapter<string>(this, Resource.Layout.simple_list_item_6, ls.ToArray());
            } catch (Exception ex) {
                GDialog.ShowErrorx(ex);
            }
        }

        /// <summary>
        /// While the list is showing, back brings the header back; only a back press with the
        /// header showing closes the screen.
        /// </summary>
        public override void OnBackPressed() {
            if (llheader.Visibility == Android.Views.ViewStates.Visible) {
                base.OnBackPressed();
            }else{
                ShowHeader(true);
            }
        }
        private void ShowHeader(bool show) {
            llheader.Visibility = Utils.ViewStateTrueVisibleFalseGone(show);
            lv.Visibility = Utils.ViewStateVisibleGoneGoneVisible(llheader.Visibility);
        }
    }
}
