/*
 * Shows a modal configuration dialog over the agency panel activity. Its save button stores the
 * agent configuration held in the shared context under a per-user key and closes the dialog; its
 * close button only closes it.
 */
using System;

using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;

using Newtonsoft.Json;

using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    public class Agente
	{
		public static void Configurar (PainelAgenciaAct act)
        {
			try {                

				var cfg = Utils.Clone<ConfigAgente>(Contexto.Ctx.ConfigAgente);

				var gd = new GDialog (act);

				View v = act.LayoutInflater.Inflate (Resource.Layout.lt_pedestal_config, null);

				var btgravar = v.FindViewById<Button>(Resource.Id.btok);

				var btfechar = v.FindViewById<Button>(Resource.Id.btfechar);

				btgravar.Click += async (s, e) =>
				{
					try
					{                        
										
	                    // The key is "configagente_" followed by the logged-in user's id, so each
	                    // user keeps a separate stored copy; for user id 7 the key is
	                    // "configagente_7".
	                    Contexto.Ctx.ConfigApp.Save("configagente_" + Contexto.Ctx.AuthResp.Identidade.UsuarioId.ToString(), Contexto.Ctx.ConfigAgente, true);

						gd.Dismiss();
					}
					catch(Exception ex)
					{
						// If Save throws, Dismiss is never reached, so the dialog stays open and
						// the error is shown over it.
						act.HideProgressDialog();

						GDialog.ShowErrorx (ex, "", "");
					}												
				};

				btfechar.Click += (s, e) =>
				{										
					gd.Dismiss();
				};

				gd.SetContentView (v);

				gd.SetCanceledOnTouchOutside (true);

				gd.Show (GravityFlags.Center, -1, -1, Utils.PxWidthTelax(90), -1);

            }
            catch(Exception ex)
            {
                GDialog.ShowErrorx(act, ex, "", "");
            }
        }
    }
}
