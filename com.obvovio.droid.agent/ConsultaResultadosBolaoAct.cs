/*
 * Lists bolões fetched from the server while the screen is created, with a header row first, and
 * opens the details of the one tapped. OnCreate is async void, so the request runs under a
 * progress dialog after the layout is set. An empty list or a failed request is reported with a
 * toast and an error dialog tagged with the last step reached.
 */
using System;
using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using System.Collections.Generic;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    [Activity(Label = "Consultar Resultados de Bolão", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = ConfigChanges.ScreenSize)]
    public class ConsultaResultadosBolaoAct : GActivity
    {
        ListView lv;

        protected override async void OnCreate(Bundle bundle)
        {
            string loc = "a";
            try
            {
                loc = "a01";
                base.OnCreate(bundle);
                SetContentView(Resource.Layout.consultaresultadosbolao);
                xabivback.Visibility = ViewStates.Visible;
                SetTitulo("Resultado Bolão");
                loc = "a03";
                lv = FindViewById<ListView>(Resource.Id.lv);
                loc = "a04";

                ShowProgressDialog("", true);
                var boloes = await Contexto.Ctx.RestClient.Get<BoloesWorkForce>("api/v1/root/Boloes/Lista", true);
                // An empty list is thrown so that the catch shows it like any other error.
                if (boloes.Boloes.Count == 0)
                {
                    throw new Exception("Nenhum Bolão Localizado");
                }
                var l = new List<string>();
                // The header takes position 0, so the bolão at index i in Boloes appears at list
                // position i + 1.
                l.Add("BOLÃO".Right(50, " ") + " INÍCIO   STATUS");
                foreach (var b in boloes.Boloes)
                {
                    l.Add(b.No.Right(50, " ") + " " + b.IniL.ToString("dd/MM/yyyy") + " " + b.St.ToString());
                }
                lv.Adapter = new ArrayAdapter<string>(this, Resource.Layout.consultaresultadosbolaoitem, l.ToArray());
                lv.ItemClick += async (s, e) =>
                {
                    try
                    {
                        // Example: tapping position 3 opens Boloes[2]. Tapping the header at
                        // position 0 does nothing.
                        if (e.Position == 0) { return; }
                        Bolao.ShowDetalhes(boloes.Boloes[e.Position - 1], this);
                    }
                    catch (Exception ex)
                    {
                        // The dialog is closed before the error is shown, in case one is still
                        // open.
                        HideProgressDialog();
                        GDialog.ShowOptions(this, ex.Message);
                    }
                };
                HideProgressDialog();
                loc = "a99";
            }
            catch (Exception ex)
            {
                HideProgressDialog();
                GToast.Show("Erro Create na:" + ex.Message + " Loc:" + loc, false);
                GDialog.ShowErrorx(this, ex, "Erro Create Cons Res  Loc:" + loc);
            }
        }
    }

}
