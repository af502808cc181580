/*
 * The main launcher screen builds the product menu grid, the highlights pager and the floating
 * feature menu on a fresh start, registers for Pushwoosh push, and sends the user to the logon
 * screen when the shared context has no user. When logon returns through OnActivityResult, it runs
 * the post-login steps: reload highlights, offer an update, check password expiry, prompt for a
 * printer and open the news screen. It also listens for location itself: ResolveGps subscribes to
 * a fine-accuracy provider and prompts for GPS according to the user's location requirement. The
 * notification extension routes pushes into the shared context, or holds the launch message in
 * Startpm until the context exists.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android;
using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.Locations;
using Android.OS;
using Android.Runtime;
using Android.Service.Notification;
using Android.Text;
using Android.Util;
using Android.Views;
using Android.Widget;
using AndroidX.Core.App;
using AndroidX.ViewPager.Widget;
using com.obvovio.droid.agent;
using Java.Util;
using Newtonsoft.Json;
using BelroVan.Pcl;
using Pushwoosh;
using Pushwoosh.Notification;
using Pushwoosh.Tags;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// The listed configuration changes are handled without recreating the activity, SingleTop
    /// reuses an instance already on top, and orientation is locked to portrait.
    /// </summary>
    [Activity(Label = "@string/AppNome", MainLauncher = true, ConfigurationChanges = Android.Content.PM.ConfigChanges.KeyboardHidden | Android.Content.PM.ConfigChanges.Orientation | Android.Content.PM.ConfigChanges.ScreenSize, LaunchMode = LaunchMode.SingleTop, ScreenOrientation = ScreenOrientation.Portrait)]
    public class MainActivity : GActivity, ILocationListener
    {
        /// <summary>
        /// Root layout that receives the background image loaded at the end of OnCreate.
        /// </summary>
        LinearLayout llroot;

        //Menu Principal
        public GridMainActMainMenuAdp gridMainActMainMenuAdp;
        public ViewPagerMainActDestaquesMenuAdp viewPagerMainActDestaquesMenuAdp;
 
        //GPS
    
        public Android.Locations.Location currentLocation;
       /// <summary>
       /// A null manager means no active subscription; ResolveGps and InativarGps both rely on
       /// this.
       /// </summary>
       LocationManager locationManager;
       string locationProvider;
       /// <summary>
       /// Set while a GPS prompt is showing, so repeated ResolveGps calls don't stack dialogs.
       /// </summary>
       bool AlertaGpsAberto;


       /// <summary>
       /// The parameters of the current subscription, compared in ResolveGps so that it
       /// re-registers only when they change.
       /// </summary>
       long lastmintimemili;
       float lastdistancemetros;

       

        /// <summary>
        /// True until the first non-null fix publishes a ping; AtivarGps sets it back to true.
        /// </summary>
        bool PrimGps = true;

        //Notificações
        public static PushMessage Startpm;



		/// <summary>
		/// PonTro records the last step reached, so the error dialog names the stage that threw.
		/// The try also covers the awaited image load.
		/// </summary>
		protected override async void OnCreate(Bundle bundle)
        {
            // This runs before base.OnCreate and outside the try, so an exception here doesn't
            // reach the error dialog below.
            Contexto.AppVersao = Android.App.Application.Context.ApplicationContext.PackageManager.GetPackageInfo(Android.App.Application.Context.ApplicationContext.PackageName,0).VersionName;
            //---------------------------------------------
            string PonTro = "";
            try
            {
               
                base.OnCreate(bundle);

                SetContentView(Resource.Layout.MainAct);

                

                this.ActionBar.SetDisplayUseLogoEnabled(true);
               

                this.xabivapp.Visibility = ViewStates.Visible;
                llroot = FindViewById<LinearLayout>(Resource.Id.mainact_llroot);
                GridView gridmain = FindViewById<GridView>(Resource.Id.mainact_gridviewmenu);
                AndroidX.ViewPager.Widget.ViewPager viewPagerDestaques = FindViewById<AndroidX.ViewPager.Widget.ViewPager>(Resource.Id.mainact_vwpdestaques);
                PonTro = "Setando Contexto";
                // The context is created once and kept across activity instances. TopActivity is
                // refreshed on every create because the GPS prompts start the settings screen
                // through it.
                if (Contexto.Ctx == null)
                {
                    Contexto.Ctx = new Contexto(this);
                }

                Contexto.TopActivity = this;

                PonTro = "Setando Bundle";
                // The menus, notifications and logon run only on a fresh start. A restored
                // instance leaves these adapters null, and OnActivityResult uses the highlights
                // adapter without checking it.
                if (bundle == null)
                {
                    PonTro = "Setando Menu main";
                    gridMainActMainMenuAdp = new GridMainActMainMenuAdp(this, Contexto.Ctx.GetMainMenu(this, GDispatcher.ENCategoriaMenu.Produto));
                    gridmain.Adapter = gridMainActMainMenuAdp;


                    PonTro = "Setando Menu destaques";
                    viewPagerMainActDestaquesMenuAdp = new ViewPagerMainActDestaquesMenuAdp(this);
                    viewPagerDestaques.Adapter = viewPagerMainActDestaquesMenuAdp;


                   PonTro = "Setando Menu Right";
                   AttachFloatRightMenu(Contexto.Ctx.GetMainMenu(this, GDispatcher.ENCategoriaMenu.Funcionalidade).ToList());


                    PonTro = "Setando Notificação";
                    ConfigureNotificacao();
                    if (!Contexto.Ctx.HasUsuario)
                    {//logon
                        LogonUI();
                    }
                }
                // This runs whether or not the instance was restored, and only after the views
                // above are set up.
                await Utils.ResolveAtualizarImageInViewBack(llroot, "droid/etc", "bgmainv.png", 60);

            }
            catch(Exception e)
            {
                GDialog.ShowErrorx(this, e, "Start Local " + PonTro, "", false);
            }
        }



		/// <summary>
		/// Highlights refresh on every resume. Logon expires by calendar date, not by elapsed time:
		/// authenticated yesterday at 23:50 and resumed today at 00:10 gives yesterday &lt; today,
		/// so the session is finalized.
		/// </summary>
		protected override void OnResume()
		{
			base.OnResume();
            if (Contexto.Ctx != null)
            {
                this.viewPagerMainActDestaquesMenuAdp?.NotifyDataSetChanged();

                if (Contexto.Ctx.HasUsuario)
                {

                    if (Contexto.Ctx.AuthResp.DataAuth.Date < DateTime.Now.Date)
                    {
                        GToast.Show("Logon Vencido ", true);
                        Contexto.Ctx.Finalizar();

                    }

                }
            }

		}

		protected override void OnPause()
		{
            base.OnPause();

            
		}



        /// <summary>
        /// Any current user is logged out first. Request code 1 is the value OnActivityResult
        /// checks to run the post-login steps.
        /// </summary>
        public  void LogonUI()
        {
            if (Contexto.Ctx.HasUsuario)
            {
                Contexto.Ctx.LogOutx();
            }

            Intent itLog = new Intent(this, typeof(LogonAct));
            itLog.AddFlags(ActivityFlags.NoAnimation);
            StartActivityForResult(itLog, 1);

            
        }


        /// <summary>
        /// resultCode is ignored; success is judged only by whether the context now holds a user.
        /// The update offer, expired password, soon-expiring password and printer prompt form one
        /// else-if chain, so at most one of them shows per login. The news check after the chain
        /// runs independently.
        /// </summary>
        protected override async void OnActivityResult(int requestCode, Result resultCode, Intent data)
        {
           

            if (requestCode == 1 && Contexto.Ctx.HasUsuario)
            {//Login efeturadoOk


                Contexto.Ctx.AfterLogOn();
                await   this.viewPagerMainActDestaquesMenuAdp.LoadItens();

                // A non-empty update message takes precedence over the password and printer checks
                // in the chain below.
                if (Contexto.Ctx.AuthResp.NovaVersaoMensagem != "")
                {
                    // On a debug station the update dialog is replaced by a toast, but the chain
                    // still stops here.
                    if(Utils.ISDebugEstacao())
                    {
                        GToast.Show("debug Estação - nao roda atualziacao no login", true);

                    }
                    else
                    {
                    // Both buttons only log the user's choice and the network summary; only the
                    // first one starts the update from the URL in the auth response.
                    GDialog.ShowOptions(Contexto.Ctx.AuthResp.NovaVersaoMensagem, "Nova Versão Disponível", "ATUALIZAR AGORA", () =>
                    {
                            Contexto.Ctx.Logger.Enviarx("**ATUAL VERSÃO OPCIONAL: MANDOU ATUALIZAR MSG:" + Contexto.Ctx.AuthResp.NovaVersaoMensagem + " " + Utils.RedeResumo(), "");

                        Utils.UpdateApp(Contexto.TopActivity, Contexto.Ctx.AuthResp.NovaVersaoUrl);
                    }, "ATUALIZAR DEPOIS", () =>
                    {
                            Contexto.Ctx.Logger.Enviarx("**ATUAL VERSÃO OPCIONAL: NAO MANDOU ATUALIZAR MSG:" + Contexto.Ctx.AuthResp.NovaVersaoMensagem + " " + Utils.RedeResumo(), "");
                    });
                }


                }
                else if (Contexto.Ctx.AuthResp.Identidade.DiasValidadeSenha <= 0)
                {
                    // Zero or negative days left means the password has already expired, so the
                    // change is requested immediately.
                    Utils.AlterarSenhax(this, "A Sua Senha Está Vencida" + System.Environment.NewLine + "Mudança de Senha Obrigatória", true);
                }
                else if (Contexto.Ctx.AuthResp.Identidade.DiasValidadeSenha <= 7)
                {
                    // Only 1 to 7 days left reaches here: 1 gives the "tomorrow" text, and 5 gives
                    // "Expira Em 5 Dias". Eight or more days show nothing.
                    var txt = "";

                    if (Contexto.Ctx.AuthResp.Identidade.DiasValidadeSenha == 1)
                    {
                        txt = "A Sua Senha Expira Amanhã.";
                    }
                    else
                    {
                        txt = "A Sua Senha Expira Em " + Contexto.Ctx.AuthResp.Identidade.DiasValidadeSenha + " Dias.";
                    }

                    GDialog.ShowOptions(this, txt + System.Environment.NewLine + "Criar Nova Senha", "Logon", "OK", () =>
                     {
                         Utils.AlterarSenhax(this, txt, false);
                     }, "FECHAR", () =>
                     {
                     });
                }
                else if (Contexto.Ctx.Impressora == "" && Contexto.Ctx.HasAgente && Contexto.Ctx.PadraoAgenteLogado.SlipImpressora && !Contexto.Ctx.PermissaoLiberada("BYPASSTESTEPRINTER_WF"))
                {
                    // Shown only when no printer is set, an agent is logged in, its default
                    // profile wants slip printing, and the bypass permission is not granted.
                    try
                    {
                        GDialog.ShowOptions(this, "Ainda não existe uma impressora selecionada" + System.Environment.NewLine + "Deseja selecionar a impressora agora ?", "", "SIM", () =>
                        {


                            Utils.ShowActivity(this, typeof(SelecionarImpressoraAct), true, "");


                        }, "NÃO", () =>
                        {

                        });
                    }
                    catch (Exception e)
                    {
                        GDialog.ShowErrorx(this, e, "Falha Testando Impressora", "", false);
                    }
                }

                // Lowercasing makes the tag match in any case, so "#Novidade" also counts.
                // Supervisors and agents get different news screens.
                var msgMin = Contexto.Ctx.AuthResp.Mensagem.ToLower();
                var indmsgminnov = msgMin.IndexOf("#novidade");
                if (indmsgminnov >= 0)
                {
                    if (Contexto.Ctx.HasSupervisor)
                    {
                        Utils.ShowActivity(this, typeof(NovidadesSupervisorAct), true, "");
                    }
                    else
                    {
                        Utils.ShowActivity(this, typeof(NovidadesAgenteAct), true, "");
                    }
                }
            }
        }


        /// <summary>
        /// Resetting PrimGps makes the next fix publish a ping again. Clearing the alert flag lets
        /// the prompt reappear. The request asks for updates every 60 seconds or 5 metres.
        /// </summary>
        public void AtivarGps()
        {
            try
            {
                this.PrimGps = true;
                AlertaGpsAberto = false;

                ResolveGps(60 * 1000, 5);
            }
            catch (Exception e)
            {
                GToast.Show("Erro Ativ Gps " + e.Message, true);
            }
        }

        /// <summary>
        /// Clearing the manager forces the next ResolveGps to create and subscribe a new one.
        /// </summary>
        public void InativarGps()
        {
            try
            {
                currentLocation = null;
                if (locationManager != null)
                {
                    locationManager.RemoveUpdates(this);
                    locationManager.Dispose();
                    locationManager = null;
                }
            }
            catch (Exception e)
            {
                GToast.Show("Erro Fin Gps " + e.Message, true);
            }
        }

        /// <summary>
        /// Only the GPS provider counts here; an enabled network provider still returns false.
        /// </summary>
        public bool GpsAtivo()
        {
            LocationManager lm = (LocationManager)GetSystemService(LocationService);
            if (lm != null)
                if (lm.IsProviderEnabled(LocationManager.GpsProvider))
                {

                    return true;
                }
            return false;
        }


        /// <summary>
        /// Calling this twice with 60000 and 5 subscribes only the first time; the second call just
        /// repeats the GPS prompt check. Changing either value drops the old subscription and
        /// requests a new one.
        /// </summary>
        public  void ResolveGps(long mintimemili = 60000,float distancemetros=5)
        {
           

			if (locationManager == null || this.lastdistancemetros != distancemetros || this.lastmintimemili != mintimemili)
			{
                if (locationManager == null)
				{
					locationManager = (LocationManager)GetSystemService(LocationService);
				}
                else
                {
					// Removes the previous subscription before requesting again with the new
					// values.
					locationManager.RemoveUpdates(this);
				}

				Criteria criteria = new Criteria { Accuracy = Accuracy.Fine };
				IList<string> acceptableLocationProviders = locationManager.GetProviders(criteria, true);

				// The first enabled fine-accuracy provider is used. With none, the manager is
				// dropped and the last values stay unchanged, so the next call tries again from
				// scratch.
				if (acceptableLocationProviders.Any())
				{
					locationProvider = acceptableLocationProviders.First();
					locationManager.RequestLocationUpdates(locationProvider, mintimemili, distancemetros, this);
                    this.lastmintimemili = mintimemili;
                    this.lastdistancemetros = distancemetros;
				}
				else
				{
					locationProvider = string.Empty;
                    locationManager = null;

				}
			}


            // Runs on every call, even when a subscription already exists, but is blocked while a
            // prompt is open.
            if ( !AlertaGpsAberto && !GpsAtivo())
            {
                switch (Contexto.Ctx.AuthResp.Identidade.ExigenciaLocalizacao)
                {
                    case BelroVan.Pcl.Dto.Usuario.ENExigenciaLocalizacao.Nao:
                      
                        
                        break;
                    case BelroVan.Pcl.Dto.Usuario.ENExigenciaLocalizacao.Obrigatoria:

                        // The required mode blocks back navigation and gives a single option: open
                        // location settings and end the session. Nothing here clears the alert
                        // flag; AtivarGps does.
                        AlertaGpsAberto = true;
                        CanBack = false;
                        GDialog.ShowOptions("Ative o GPS e Em Seguida Retorne a Aplicação", "", "Ativar", () =>
                        {
                            Contexto.TopActivity.StartActivity(new Intent(Android.Provider.Settings.ActionLocationSourceSettings));
                            Contexto.Ctx.Finalizar();

                            
                        });

                        break;
                    case BelroVan.Pcl.Dto.Usuario.ENExigenciaLocalizacao.Opcional:
                        // Both buttons clear the flag, so a later ResolveGps can prompt again.
                        AlertaGpsAberto = true;
                        GDialog.ShowOptions("Ative o GPS", "", "Fechar", () =>
                        {
                            AlertaGpsAberto = false;
                        }, "Ativar", () =>
                        {
                            AlertaGpsAberto = false;
                            Contexto.TopActivity.StartActivity(new Intent(Android.Provider.Settings.ActionLocationSourceSettings));


                        });

                        break;
                }
            }
            
        }

        /// <summary>
        /// Every fix replaces currentLocation for other readers. Only the first fix after start or
        /// AtivarGps triggers the ping.
        /// </summary>
        public void OnLocationChanged(Android.Locations.Location location)
        {
            if (location != null)
            {
                currentLocation = location;

                try
                {
                    if (PrimGps)
                    {
                        if (currentLocation != null)
                        {
                            this.PrimGps = false;
                            Contexto.PublicarPingx();
                        }


                    }
                }
                catch (Exception e)
                {
                    GToast.Show("Erro Loc Chg Gps " + e.Message, true);
                }
            }


        }


        /// <summary>
        /// ponto marks the step reached for the error toast. Only OnCreate calls this, on a fresh
        /// start.
        /// </summary>
        private void ConfigureNotificacao()
        {
            var ponto = "a";
            try
            {
         
                ponto = "b";
                var pushmanager = Pushwoosh.PushNotificationsManager.Instance;
                pushmanager.RegisterForPushNotifications(new CallbackWrapper
                {
                    Callback = result =>
                    {
                        if (result.IsSuccess)
                        {
                            GToast.Show("Push reg ok", true);
                        }
                        else
                        {
                            GToast.Show("ErroPush:" + System.Environment.NewLine + result.Exception, true);

                        }
                    }
                });
                ponto = "c";
                PushwooshNotificationSettings.SetMultiNotificationMode(true);
                ponto = "d";
                // A push that launched the app before the context existed is processed once here
                // and then cleared, so it isn't handled a second time.
                if (Startpm !=null)
                {
                    Contexto.Ctx.ProcessarNotificacaoPush(Startpm, true);
                    Startpm = null;
                }                

            }
            catch (Exception e)
            {
                GToast.Show(e, "ConfPush:" + ponto);
            }



        }

        /// <summary>
        /// Tags are sent on a thread-pool thread to keep the network call off the UI thread. They
        /// carry the device id and user id, plus the route id for agents.
        /// </summary>
        public void SendNotificacaoTag()
        {

            System.Threading.WaitCallback time = delegate (object O) {

                // Errors are caught inside the work item because an exception escaping a
                // thread-pool callback ends the process. They are both shown and logged.
                try
                {
                    Pushwoosh.Tags.TagsBundle.Builder B = new TagsBundle.Builder();
                    var dic = new Android.Runtime.JavaDictionary<string, Java.Lang.Object>();

                    B.PutString("DIID", Utils.GetDispositivoId(true));
                    B.PutString("USID", Contexto.Ctx.AuthResp.Identidade.UsuarioId.ToString());

                    if (Contexto.Ctx.HasAgente)
                    {

                        B.PutString("ROID", Contexto.Ctx.AuthResp.ConfigsAgente.Agencia.RoteiroId.ToString());
                    }

                    PushNotificationsManager.Instance.SendTags(B.Build());


                }
                catch (System.Exception e)
                {
                    GToast.Show(e.Message, true);
                    Contexto.Ctx.Logger.Enviarx("Erro Send Tags:" + e.Message, "");
                }
            };
            System.Threading.ThreadPool.QueueUserWorkItem(time);


        }


        /// <summary>
        /// Adapts a C# delegate to the Pushwoosh callback interface. Callback must be set before
        /// Pushwoosh calls Process, or invoking it throws.
        /// </summary>
        private class CallbackWrapper : Java.Lang.Object, Pushwoosh.Function.ICallback
        {
            public Action<Pushwoosh.Function.Result> Callback { get; set; }

            public void Process(Pushwoosh.Function.Result result)
            {
                Callback(result);
            }
        }

        /// <summary>
        /// Provider changes are not tracked here; ResolveGps checks GpsAtivo on each call instead.
        /// </summary>
        public void OnProviderDisabled(string provider)
        {
        }

        public void OnProviderEnabled(string provider)
        {
        }

        public void OnStatusChanged(string provider, Availability status, Bundle extras)
        {
        }
    }


    /// <summary>
    /// Exposes the extension to Android and Pushwoosh under this fixed Java class name.
    /// </summary>
    [Register("com.obvovio.droid.agent.YourNotificationServiceExtension")]
    public class YourNotificationServiceExtension : NotificationServiceExtension
    {

        /// <summary>
        /// In the foreground, a message is routed to the context when one exists. It still returns
        /// true when the context is null, so the message is then not processed here.
        /// </summary>
        protected override bool OnMessageReceived(PushMessage p0)
        {
            
            if (this.IsAppOnForeground)
            {
                if (Contexto.Ctx != null)
                {
                    Contexto.Ctx.ProcessarNotificacaoPush(p0,false);

                }

                // App em Primeiro Plano - Tratar aqui lo
                return true;
            }
            // App Em 2 Plano - Se True faz dar a vibraçao de Msg
            return false;
        }


        /// <summary>
        /// If the context isn't ready, the message is parked for ConfigureNotificacao to process
        /// after startup. Otherwise it is processed right after the base launch, with the same flag
        /// as the startup path.
        /// </summary>
        protected override void StartActivityForPushMessage(PushMessage p0)
        {
            if (Contexto.Ctx == null)
            {
                MainActivity.Startpm = p0;
            }


            base.StartActivityForPushMessage(p0);
            if (Contexto.Ctx != null)
            {
                Contexto.Ctx.ProcessarNotificacaoPush(p0, true);

            }


        }
    }
}
