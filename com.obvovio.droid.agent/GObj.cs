/*
 * Supplies a base Activity that, whenever content is set, applies the secure-window flag and
 * installs a custom action bar whose wait spinner and training icon follow events raised by the
 * shared Contexto.Ctx; it also offers floating side menus, keyboard helpers and a single blocking
 * progress dialog. GToast reuses one toast to show messages on the main activity's UI thread, and
 * GTimer wraps a System.Timers.Timer whose ticks run an action on that same thread. The action-bar
 * fields stay null until SetContentView has run SetActionBar, so subclasses must set content
 * before using SetTitulo or the menu helpers.
 */
using System;
using System.Collections.Generic;
using System.Runtime;

using Android.App;
using Android.Content;
using Android.Content.Res;
using Android.Graphics;
using Android.OS;
using Android.Runtime;
using Android.Text;
using Android.Views;
using Android.Widget;
using Android.Util;

using AndroidX.ViewPager.Widget;

using BelroVan.Pcl.Dto;
using System.Threading;
using Java.Util.Concurrent;
using System.Timers;
using AndroidX.Work;
using System.Net.Http.Headers;
using System.Net.Http;

namespace com.obvovio.droid.agent
{
    public class GActivity : Activity
    {
        

        /// <summary>
        /// Null until SetActionBar runs; OnResume uses it as the sign that the action-bar views
        /// exist.
        /// </summary>
        protected LinearLayout xabllroot;
        public ImageView xabivapp;
        protected ImageView xabivback,xabivleftmenu;
        protected LinearLayout xabllmain;

        TextView xabtvtitulo;
        ProgressBar xabpbwait;

        protected ImageView xabivtreinamento;
        protected ImageView xabivrightmenu;

        /// <summary>
        /// Both flags are static, so a change affects every screen; Secure is applied at each
        /// screen's next SetContentView, and CanBack is read on every back press.
        /// </summary>
        public static bool Secure = true;
        public static bool CanBack = true;

        /// <summary>
        /// Set to false before SetContentView to skip the custom bar; the xab views then stay null
        /// and SetTitulo or AttachFloat*Menu would throw a NullReferenceException.
        /// </summary>
        public bool SetActionBarInSetContentView = true;


        #region Dialogx
        /// <summary>
        /// The dialog currently shown, or null when none is open.
        /// </summary>
        public ProgressDialog pd;
        #endregion

        /// <summary>
        /// The layout is inflated first, so a failure while applying the flag or building the bar
        /// only shows a toast ending in "sec" and leaves the layout in place.
        /// </summary>
        public override void SetContentView(int layoutResID)
        {
            base.SetContentView(layoutResID);

            try
            {
                if (Secure)
                {
                    // FLAG_SECURE makes Android block screenshots and hide the window on
                    // non-secure displays.
                    this.Window.AddFlags(Android.Views.WindowManagerFlags.Secure);
                }
                else
                {
                    this.Window.ClearFlags(Android.Views.WindowManagerFlags.Secure);
                }
                if (SetActionBarInSetContentView)
                {
                    SetActionBar();
                }
            }catch(Exception ex)
            {
                GToast.Show(ex.Message + "sec");
            }
        }            

        

        protected override void OnCreate(Bundle savedInstanceState)
        {
            base.OnCreate(savedInstanceState);
        }

        protected override void OnResume()
        {
            base.OnResume();
            // Updated on every resume so TopActivity points to the screen in the foreground.
            Contexto.TopActivity = this;
            // The training icon exists only once the custom bar has been built.
            if (xabllroot != null)
            {
                xabivtreinamento.Visibility = Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.ModoOperacao == ENModoOperacao.Treinamento);
            }

        }
        protected override void OnPause()
        {
            base.OnPause();
        }

        protected override void OnDestroy()
        {
            // Contexto.Ctx can outlive this screen, so the handlers are detached here; otherwise
            // the context would keep holding this activity and firing into its dead views.
            if (Contexto.Ctx != null)
            {
                Contexto.Ctx.WaitChanged -= OnCtxWaitChanged;
                Contexto.Ctx.ModoOperacaoChanged -= OnCtxModoOperacaoChanged;
            }
            base.OnDestroy();
        }

        private void OnCtxWaitChanged(object s, bool v)
        {
            xabpbwait.Visibility = Utils.ViewStateTrueVisibleFalseGone(v);
        }

        private void OnCtxModoOperacaoChanged(object s, EventArgs v)
        {
            xabivtreinamento.Visibility = Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.ModoOperacao == ENModoOperacao.Treinamento);
        }


        /// <summary>
        /// Subclasses override CanBackPress to block back navigation per screen; by default the
        /// static CanBack decides.
        /// </summary>
        public override void OnBackPressed()
        {
            if (CanBackPress())
            {
                base.OnBackPressed();
            }
        }
        public virtual bool CanBackPress()
        {
            return CanBack;
        }


        /// <summary>
        /// Shows the title in the custom bar and also sets the activity Title.
        /// </summary>
        public void SetTitulo(string tit)
        {

            xabtvtitulo.Text = tit;
            xabtvtitulo.Visibility = ViewStates.Visible;
            
            this.Title = tit;
        }

        /// <summary>
        /// Inflates a fresh bar and hides every child view, so subclasses show only the parts they
        /// need; it relies on the theme providing an ActionBar.
        /// </summary>
        protected void SetActionBar()
        {            
            xabllroot = (LinearLayout)LayoutInflater.Inflate(Resource.Layout.appactionbar, null, false);

            xabivapp = xabllroot.FindViewById<ImageView>(Resource.Id.appactionbar_ivapp);
            xabivapp.Visibility = ViewStates.Gone;

            xabivback = xabllroot.FindViewById<ImageView>(Resource.Id.appactionbar_ivback);
            xabivback.Visibility = ViewStates.Gone;

            xabivleftmenu = xabllroot.FindViewById<ImageView>(Resource.Id.appactionbar_ivleftmenu);
            xabivleftmenu.Visibility = ViewStates.Gone;

            
            

            xabtvtitulo = xabllroot.FindViewById<TextView>(Resource.Id.appactionbar_tvtitulo);
            xabtvtitulo.Visibility = ViewStates.Gone;

            xabllmain = xabllroot.FindViewById<LinearLayout>(Resource.Id.appactionbar_llmain);

            xabpbwait = xabllroot.FindViewById<ProgressBar>(Resource.Id.appactionbar_pbwait);
            xabpbwait.Visibility = ViewStates.Gone;

            xabivtreinamento = xabllroot.FindViewById<ImageView>(Resource.Id.appactionbar_ivix);
            xabivtreinamento.Visibility = ViewStates.Gone;

            xabivrightmenu = xabllroot.FindViewById<ImageView>(Resource.Id.appactionbar_ivrightmenu);
            xabivrightmenu.Visibility = ViewStates.Gone;

            // The built-in logo, title and home views are turned off so only the custom view
            // appears.
            ActionBar.SetDisplayUseLogoEnabled(false);
            ActionBar.SetDisplayShowTitleEnabled(false);
            ActionBar.SetDisplayShowHomeEnabled(false);
            ActionBar.SetDisplayShowCustomEnabled(true);

            ActionBar.SetCustomView(xabllroot, new ActionBar.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.MatchParent, GravityFlags.Left | GravityFlags.CenterVertical));
            // These handlers replace any added by an earlier call and are removed when the
            // screen is destroyed.
            if (Contexto.Ctx != null)
            {
                Contexto.Ctx.WaitChanged -= OnCtxWaitChanged;
                Contexto.Ctx.ModoOperacaoChanged -= OnCtxModoOperacaoChanged;
                Contexto.Ctx.WaitChanged += OnCtxWaitChanged;
                Contexto.Ctx.ModoOperacaoChanged += OnCtxModoOperacaoChanged;
            }

            // The back button is new on each call, so it gets exactly one click handler that
            // closes the screen.
            xabivback.Click += (s, e) =>
            {
                Finish();
            };
        }

        /// <summary>
        /// Each call adds another click handler to the same icon, so it should be called once per
        /// screen. Every tap builds a new GDialog and hands it to each item through gdlx before
        /// listing the items in it.
        /// </summary>
        protected void AttachFloatLeftMenu(List<GDispatcher> itens)
        {
            xabivleftmenu.Visibility = ViewStates.Visible;
            xabivleftmenu.Click += (s, e) =>
            {
                try
                {
                    var gdl = new GDialog(this);
                    foreach (GDispatcher itx in itens)
                    {
                        itx.gdlx = gdl;
                    }


                    var vwpopmenu = LayoutInflater.Inflate(Resource.Layout.appfloatleftmenu_content, null);
                    var ivclearpopsaudits_ivclose = (ImageView)vwpopmenu.FindViewById(Resource.Id.appfloatleftmenu_content_ifclose);

                    var ivclearpopsaudits_lv = (ListView)vwpopmenu.FindViewById(Resource.Id.appfloatleftmenu_content_lv);
                    ivclearpopsaudits_lv.Adapter = new FloatLeftMenuAdp(this, itens);


                    gdl.SetContentView(vwpopmenu);
                    gdl.SetCanceledOnTouchOutside(true);
                    // The dialog is anchored at the top left with offsets 4 and 10, and its width
                    // is taken from Utils.PxWidthTelax(70).
                    gdl.Show(GravityFlags.Left | GravityFlags.Top, 4, 10, Utils.PxWidthTelax(70), -1);

                }
                catch (Exception exx6)
                {
                    GToast.Show(exx6.Message);
                }


            };

        }
        /// <summary>
        /// Mirror of AttachFloatLeftMenu: it uses the right-menu layout and adapter and anchors the
        /// dialog at the top right.
        /// </summary>
        protected void AttachFloatRightMenu(List<GDispatcher> itens)
        {
            xabivrightmenu.Visibility = ViewStates.Visible;
            xabivrightmenu.Click += (s, e) =>
            {
                try
                {
                    var gdl = new GDialog(this);
                    foreach (GDispatcher itx in itens)
                    {
                        itx.gdlx = gdl;
                    }


                    var vwpopmenu = LayoutInflater.Inflate(Resource.Layout.appfloatrightmenu_content, null);
                    var ivclearpopsaudits_ivclose = (ImageView)vwpopmenu.FindViewById(Resource.Id.appfloatleftmenu_content_ifclose);

                    var ivclearpopsaudits_lv = (ListView)vwpopmenu.FindViewById(Resource.Id.appfloatleftmenu_content_lv);
                    ivclearpopsaudits_lv.Adapter = new FloatRightMenuAdp(this, itens);


                    gdl.SetContentView(vwpopmenu);
                    gdl.SetCanceledOnTouchOutside(true);
                    gdl.Show();
                    gdl.Show(GravityFlags.Top | GravityFlags.Right, 10, 20, Utils.PxWidthTelax(75), -1);

                }
                catch (Exception exx7)
                {
                    GToast.Show(exx7.Message);
                }


            };

        }


        /// <summary>
        /// The view is disabled only around the hide call; any exception is swallowed, so a failed
        /// hide leaves the keyboard as it was.
        /// </summary>
        public void HideKeyBoard(View v)
        {
            try
            {
                v.RequestFocus();
                v.Enabled = false;
                Android.Views.InputMethods.InputMethodManager imm = (Android.Views.InputMethods.InputMethodManager)GetSystemService(InputMethodService);
                imm.HideSoftInputFromWindow(v.WindowToken, Android.Views.InputMethods.HideSoftInputFlags.NotAlways);
                v.Enabled = true;
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Focuses the view, requests the keyboard with the Forced flag and then toggles it; any
        /// exception is swallowed.
        /// </summary>
        public void ShowKeyBoard(View v)
        {
            try
            {
                v.RequestFocus();
                Android.Views.InputMethods.InputMethodManager imm = (Android.Views.InputMethods.InputMethodManager)GetSystemService(InputMethodService);
                imm.ShowSoftInput(v, Android.Views.InputMethods.ShowFlags.Forced);
                imm.ToggleSoftInput(Android.Views.InputMethods.ShowFlags.Forced, Android.Views.InputMethods.HideSoftInputFlags.ImplicitOnly);
            }
            catch (Exception)
            {

            }
        }

        #region Dialog
        /// <summary>
        /// Runs on the UI thread, so it may be called from any thread. An empty message is replaced
        /// by a default text, and msg is inserted into red, enlarged HTML without escaping, so any
        /// markup in it takes effect.
        /// </summary>
        public void ShowProgressDialog(string msg = "", bool pbvisi = true)
        {
            RunOnUiThread(() =>
            {

                // Called from the UI thread, RunOnUiThread runs at once, so the old dialog is
                // already dismissed before the new one is created.
                HideProgressDialog();
                if (msg == "")
                {
                    msg = "PLAY bet";
                }

                pd = new ProgressDialog(this);

                pd.Indeterminate = true;
               
                // The user cannot dismiss it, so it stays up until HideProgressDialog is called.
                pd.SetCancelable(false);
                pd.SetMessage(Html.FromHtml("<font color='red'  ><big>" + msg + "</big></font>"));

                pd.Show();
            });
        }
        /// <summary>
        /// Not posted to the UI thread, so call it from there. It does nothing when no dialog is
        /// open, and the new text loses the red, enlarged styling.
        /// </summary>
        public void SetMessageProgressDialog(string msg)
        {
            if (pd == null)
            {
                return;
            }
            pd.SetMessage(Html.FromHtml(msg));
        }
        /// <summary>
        /// Does nothing when no dialog is open, and it clears pd so the next
        /// SetMessageProgressDialog is ignored.
        /// </summary>
        public void HideProgressDialog()
        {
            RunOnUiThread(() =>
            {
                if (pd == null)
                {
                    return;
                }
                pd.Dismiss();
                pd = null;
            });
        }
        #endregion


    }




    class GToast
    {
        /// <summary>
        /// The last toast shown; it is reused when the previous call allowed that.
        /// </summary>
        static Toast Anterior = null;
        /// <summary>
        /// Set from the previous call's cancelavel argument.
        /// </summary>
        static bool Cancelavel = true;
        /// <summary>
        /// Builds the text as an optional loc line, then the message, then the stack trace when
        /// detalhar is set. For example, loc "Stop Timer a" with detalhar false yields "Stop Timer
        /// a", a newline, then ex.Message. Failures are written to the Android log.
        /// </summary>
        public static void Show(Exception ex, string loc, bool detalhar = true, bool cancelavel = true)
        {
            try
            {
                var mensx = "";
                if (loc != "")
                {
                    mensx = loc + Environment.NewLine;
                }
                mensx += ex.Message;
                if (detalhar)
                {
                    mensx += Environment.NewLine + ex.StackTrace;
                }
                Show(mensx, cancelavel);
            }
            catch (Exception x7)
            {
                Android.Util.Log.Error("xyz", "erro show 2 " + x7.Message+ x7.StackTrace);
            }
        }
        /// <summary>
        /// When the previous toast may be reused, only its text changes and dur is ignored;
        /// otherwise a new toast is made. Passing cancelavel false makes the next call create a
        /// fresh toast instead of overwriting this one. Requires Contexto.MainActivity to be set.
        /// </summary>
        public static void Show(string msg, bool cancelavel = true, ToastLength dur = ToastLength.Short)
        {
            try
            {
                Contexto.MainActivity.RunOnUiThread(() =>
                {
                    if (Cancelavel && Anterior != null)
                    {
                        try
                        {
                            Anterior.SetText(msg);
                        }
                        catch (System.Exception ext52)
                        {
                            Utils.Nada(ext52);
                        }

                    }
                    else
                    {
                        Anterior = Toast.MakeText(Contexto.MainActivity, msg, dur);
                    }
                    // Stored after the choice, so the flag only affects the next call.
                    Cancelavel = cancelavel;
                    Anterior.Show();
                });
            }
            catch (System.Exception ex7)
            {
                Utils.Nada(ex7);
            }

        }
    }

    public class GTimer
    {
        System.Timers.Timer t;
        Action epalsedaction;
        int intervaloemx;
        string nome = "";
        /// <summary>
        /// Only stores the settings; the timer does not run until xStart is called.
        /// </summary>
        public GTimer(string nome, Action elapsedaction, int intervaloemseg = 0)
        {
            this.nome = nome;
            epalsedaction = elapsedaction;
            intervaloemx = intervaloemseg;
        }
        /// <summary>
        /// Intervals are in seconds; for example, 600 becomes 600000 ms. A value of zero or less is
        /// caught and toasted as an error, leaving the timer as it was. The timer and its handler
        /// are created only once, and later calls just reset the interval and restart it.
        /// </summary>
        public void xStart(int intervaloemseg, bool raisenow = false)
        {
            try
            {
                if (intervaloemseg <= 0)
                {
                    throw new Exception("Intervalo Inválido");
                }
                intervaloemx = intervaloemseg;
                if (t == null)
                {
                    t = new System.Timers.Timer(Convert.ToDouble(intervaloemx * 1000));
                    t.Enabled = false;
                    t.Stop();
                    // Elapsed fires on a pool thread, so the action is posted to the main
                    // activity's UI thread; the timer repeats because AutoReset is left at its
                    // default of true.
                    t.Elapsed += (s, e) =>
                    {
                        Contexto.MainActivity.RunOnUiThread(() =>
                        {
                            epalsedaction();
                        });
                    };
                }
                else
                {
                    t.Enabled = false;
                    t.Stop();
                    t.Interval = Convert.ToDouble(intervaloemseg * 1000);
                }
                t.Enabled = true;
                t.Start();
                // raisenow posts one extra run right away, without waiting for the first interval.
                if (raisenow)
                {
                    Contexto.MainActivity.RunOnUiThread(() =>
                    {
                        epalsedaction();
                    });

                }
            }
            catch (Exception ex)
            {
                GToast.Show(ex, "Start Timer " + nome, false);
            }
        }
        /// <summary>
        /// Restarts with the last interval; if the interval is still the constructor's default of
        /// 0, this only shows the error toast.
        /// </summary>
        public void xStart()
        {
            xStart(intervaloemx);
        }

        /// <summary>
        /// Does nothing before the first start; the timer keeps its handler, so xStart() can resume
        /// it.
        /// </summary>
        public void Stop()
        {
            try
            {
                if (t == null)
                {
                    return;
                }
                t.Enabled = false;
                t.Stop();
            }
            catch (Exception ex)
            {
                GToast.Show(ex, "Stop Timer " + nome, false);
            }
        }
    }
}
