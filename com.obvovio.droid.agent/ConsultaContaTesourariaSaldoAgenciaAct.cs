/*
 * Shows the treasury balances of a supervisor's agencies in one list. OnCreate checks the
 * supervisor id from the extras and awaits Carregar, which fetches the balances for that id and
 * hands them to the adapter.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

using Android.App;
using Android.Content.PM;
using Android.OS;
using Android.Views;
using Android.Widget;

using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// Balances of the treasury accounts of a supervisor's agencies, grouped by route, opened with
    /// the "supervisorid" extra from the supervisor's panel.
    /// </summary>
    [Activity(Label = "Saldo Agência", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = ConfigChanges.Orientation)]
    public class ConsultaContaTesourariaSaldoAgenciaAct : GActivity
    {
        ListView lv;
        int SupervisorId;

        /// <summary>
        /// Async void, so OnCreate returns to Android at the first await; errors are shown by the
        /// catch.
        /// </summary>
        protected override async void OnCreate(Bundle bundle)
        {
            try
            {
                base.OnCreate(bundle);
                SetContentView(Resource.Layout.consultacontatesourariasaldoagencia);
                xabivback.Visibility = ViewStates.Visible;
                SetTitulo("Saldo Agência");

                lv = FindViewById<ListView>(Resource.Id.lv);

                SupervisorId = this.GetObjeto<int>("supervisorid", 0);
                // A missing id (0) is refused before any request is made.
                if (SupervisorId == 0)
                    throw new Exception("Supervisor Não Informado");

                await Carregar();
            }
            catch (Exception ex)
            {
                GDialog.ShowErrorx(this, ex, "Saldo Agência", "", false);
            }
        }

        async Task Carregar()
        {
            try
            {
                ShowProgressDialog("", true);
                // One request for all of the supervisor's agencies; the route groups them on the
                // adapter side.
                var itens = await Contexto.Ctx.RestClient.Get<List<ContaTesourariaSaldoAgenciaInfo>>("api/v1/root/contatesouraria/saldoagencia/" + SupervisorId.ToString(), true);
                HideProgressDialog();
                // An empty list goes to the catch, which shows the message instead of an empty
                // screen.
                if (itens.Count == 0)
                    throw new Exception("Nenhuma Agência Localizada");
                // Every column is shown: pending payments, linked balance and the last settlement's final balance.
                lv.Adapter = new ConsultaContaTesourariaSaldoAgenciaAdp(this, itens, true, true, true);
            }
            catch (Exception ex)
            {
                // The progress dialog is hidden here too, because a failed request skips the hide
                // above.
                HideProgressDialog();
                GDialog.ShowErrorx(this, ex, "Erro Carregando Saldos", "", false);
            }
        }
    }
}
