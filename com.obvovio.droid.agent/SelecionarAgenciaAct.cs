/*
 * Lists the agencies of one supervisor, filtered by selected routes and by a search text, next to
 * a list of recent agencies. Tapping either list opens PainelAgenciaAct with the agency id. The
 * supervisor is looked up as in the supervisor panel. Two title-bar icons call
 * LoadAgenciasApiz(false or true) and hide themselves. ShowAgentes shows them again when it
 * rebuilds the list, and it runs on AgenciasChanged. A GTimer keeps the "last updated" label
 * current. OnDestroy removes the event handler and stops the timer.
 */
using System;
using System.Linq;
using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.Graphics;
using Android.OS;
using Android.Runtime;
using Android.Util;
using Android.Views;
using Android.Widget;
using Newtonsoft.Json;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
    [Activity(Label = "Agências", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = ConfigChanges.Orientation)]
    public class SelecionarAgenciaAct : GActivity
    {
        ImageView ivrefresh, ivreload;
        TextView tvlabel;
        Button btexato, btroteiros;
        EditText etbusca2;
        ImageView ivbuscar;
        TextView tvtstamp;
        ListView lvagencias, lvrecentes;
        RoteiroPicker rotepk;
        /// <summary>
        /// Timer that refreshes tvtstamp; stopped in OnDestroy.
        /// </summary>
        GTimer gtx;
        /// <summary>
        /// adpagencias is replaced on every ShowAgentes call; the click handler reads whichever
        /// adapter is current.
        /// </summary>
        SelecionarAgenciaAdp adpagencias, adprecentes;

        int SupervisorId;
        SupervisorBaseWorkForce SupervisorWf;

        protected override void OnCreate(Bundle bundle)
        {
            // Progress marker appended to the error toast and dialog in the catch.
            string li = "a";
            try
            {
                li = "a01";
                base.OnCreate(bundle);

                SetContentView(Resource.Layout.ascreen_selecionaragencia);
                AttachFloatLeftMenu(Contexto.Ctx.GetMainMenu(this));

                li = "a02";
                this.SetTitulo("Agências");
                li = "a03";
                this.ivrefresh = Utils.CreateImageView(this, Resource.Drawable.nsm_refresh, 40, 40, 8, 10, 0);
                this.xabllroot.AddView(this.ivrefresh, this.xabllroot.ChildCount - 1);
                // Both icons go in at ChildCount-1. The second lands between the first icon and
                // the last child, so ivrefresh comes before ivreload.
                this.ivreload = Utils.CreateImageView(this, Resource.Drawable.nsm_reload, 40, 40, 8, 10, 20);
                this.xabllroot.AddView(this.ivreload, this.xabllroot.ChildCount - 1);

                li = "a04";
                tvlabel = FindViewById<TextView>(Resource.Id.tvsubtitle);
                btexato = FindViewById<Button>(Resource.Id.btexata);
                etbusca2 = FindViewById<EditText>(Resource.Id.ettxt);
                this.etbusca2.Text = "";
                ivbuscar = FindViewById<ImageView>(Resource.Id.ivbuscar);
                btroteiros = FindViewById<Button>(Resource.Id.btroteiros);
                tvtstamp = FindViewById<TextView>(Resource.Id.tvtstamp);
                lvagencias = FindViewById<ListView>(Resource.Id.listagencias);
                lvrecentes = FindViewById<ListView>(Resource.Id.listarecente);

                li = "a05";
                SupervisorId = this.GetObjeto<int>("supervisorid", 0);
                if (SupervisorId == 0)
                    throw new Exception("Supervisor Não Informado");


                // If there is a logged-in supervisor and its id matches, its config is used;
                // otherwise the general list is searched, and null is rejected below.
                if (Contexto.Ctx.HasSupervisor && SupervisorId == ((SupervisorBaseWorkForce)Contexto.Ctx.AuthResp.ConfigsSupervisor.Supervisor).SupervisorId)
                    SupervisorWf = Contexto.Ctx.AuthResp.ConfigsSupervisor.Supervisor;
                else
                    SupervisorWf = Contexto.Ctx.xSupervisoresGeral.FirstOrDefault(x => x.SupervisorId == SupervisorId);

                if (SupervisorWf == null)
                    throw new Exception("Supervisor Não Localizado " + SupervisorId.ToString());

                li = "a06";
                // Perfil Leitura gives "Leiturista"; any other profile gives "Supervisor".
                this.tvlabel.Text = "Agências do " + ((SupervisorWf.Perfil == BelroVan.Pcl.Dto.Supervisor.ENPerfil.Leitura) ? "Leiturista" : "Supervisor") + " " + SupervisorWf.Nome;

                li = "a07";
                // Multi-select picker over this supervisor's routes sorted by name; its
                // Selecionados feed ShowAgentes.
                rotepk = RoteiroPicker.CreateRoteiroPickerMultiple(this, btroteiros, false, Contexto.Ctx.RoteirosDoSupervisor(SupervisorWf).OrderBy(x => x.Nome).ToList(), 0, -1, "Selecionar Roteiros");

                ivrefresh.Click += async delegate
                {
                    // Both icons stay hidden until ShowAgentes makes them visible again.
                    ivrefresh.Visibility = ViewStates.Gone; ivreload.Visibility = ViewStates.Gone;
                    try
                    {
                        await Contexto.Ctx.LoadAgenciasApiz(false);
                    }
                    catch (Exception ex1)
                    {
                        GDialog.ShowErrorx(ex1, "", "", false);
                    }
                };

                li = "a08";
                this.ivreload.Click += async delegate
                {
                    ivrefresh.Visibility = ViewStates.Gone; ivreload.Visibility = ViewStates.Gone;
                    try
                    {
                        await Contexto.Ctx.LoadAgenciasApiz(true);
                    }
                    catch (Exception ex1)
                    {
                        GDialog.ShowErrorx(ex1, "", "", false);
                    }
                };

                li = "a09";
                // Only the Done key triggers a search, and it is a partial-match search.
                etbusca2.EditorAction += delegate (object sender, TextView.EditorActionEventArgs e2)
                {
                    if (e2.ActionId == Android.Views.InputMethods.ImeAction.Done)
                    {
                        // The list is rebuilt on the UI thread of Contexto.MainActivity.
                        Contexto.MainActivity.RunOnUiThread(() => ShowAgentes());
                        HideKeyBoard(lvagencias);

                    }
                };

                li = "a10";
                // Exact-match search.
                btexato.Click += async delegate
                {
                    Contexto.MainActivity.RunOnUiThread(() => ShowAgentes(true));
                    HideKeyBoard(lvagencias);
                };

                li = "a10";
                ivbuscar.Click += async delegate
                {
                    Contexto.MainActivity.RunOnUiThread(() => ShowAgentes());
                    HideKeyBoard(lvagencias);
                };

                li = "a12";
                // Closing the route picker re-applies all filters.
                rotepk.PickerClosed += delegate
                {
                    ShowAgentes();
                };

                //--------------------------------------------
                // Agentes Recentes
                //--------------------------------------------
                li = "a13";
                // Recent agencies are bound once here and reloaded in OnResume.
                adprecentes = new SelecionarAgenciaAdp(this, Contexto.Ctx.xAgenciasRecentes(), true);
                lvrecentes.Adapter = adprecentes;

                //--------------------------------------------
                // Lista Agentes
                //--------------------------------------------
                li = "a14";
                lvagencias.ItemClick += delegate (object s, AdapterView.ItemClickEventArgs e1)
                {
                    try
                    {
                        // e1.Position indexes the adapter currently bound, so the filtered list
                        // and the click target match.
                        Utils.ShowActivity(this, typeof(PainelAgenciaAct), true, "agenciaid", adpagencias[e1.Position].AgenciaId);
                    }
                    catch (Exception ex1)
                    {
                        GDialog.ShowErrorx(ex1, "", "", false);
                    }
                };

                //--------------------------------------------
                // Lista Agentes Recentes
                //--------------------------------------------
                li = "a15";
                lvrecentes.ItemClick += delegate (object s, AdapterView.ItemClickEventArgs e1)
                {
                    try
                    {
                        Utils.ShowActivity(this, typeof(PainelAgenciaAct), true, "agenciaid", adprecentes[e1.Position].AgenciaId);
                    }
                    catch (Exception ex1)
                    {
                        GDialog.ShowErrorx(ex1, "", "", false);
                    }
                };

                li = "a16";
                this.ShowAgentes(false);

                li = "a17";
                // Subscribed after the first ShowAgentes call; removed in OnDestroy.
                Contexto.Ctx.AgenciasChanged += OnAgenciasChanged;

                li = "a18";
                gtx = new GTimer("Timer Agentes", new Action(() => {
                    tvtstamp.Text = GetUpdateTStamp();

                }), 0);
                // Started with 60 and true; each tick rewrites the age label.
                gtx.xStart(60, true);

                li = "a99";
            }
            catch (Exception ex)
            {
                GToast.Show("Erro Create na:" + ex.Message + " Loc:" + li, false);
                GDialog.ShowErrorx(this, ex, "Erro Create Sel Agt Loc:" + li, "", false);
            }
        }

        protected override void OnResume()
        {
            base.OnResume();

            // Null when OnCreate failed before creating it, and then the refresh is skipped.
            if (adprecentes != null)
            {
                try
                {
                    adprecentes.xRefreshDados(Contexto.Ctx.xAgenciasRecentes());
                }
                catch (Exception ex2)
                {
                    GToast.Show("erro Resume:" + ex2.Message, true);
                }
            }
        }

        protected override void OnDestroy()
        {
            Contexto.Ctx.AgenciasChanged -= OnAgenciasChanged;
            gtx?.Stop();
            base.OnDestroy();
        }

        private void OnAgenciasChanged(object s, int e)
        {
            ShowAgentes();
            tvtstamp.Text = GetUpdateTStamp();
        }

        /// <summary>
        /// Starts from all agencies of the supervisor, keeps only the selected routes, applies the
        /// text filter, then sorts by RoteiroId and then Nome.
        /// </summary>
        private void ShowAgentes(bool exato = false)
        {

            try
            {
                var lst = Contexto.Ctx.xAgenciasDoSupervisor(this.SupervisorWf);
                // An empty selection means no route filter.
                if (this.rotepk.Selecionados.Count != 0)
                    lst = lst.Where(x => this.rotepk.Selecionados.Select(y => y.RoteiroId).Contains(x.RoteiroId)).ToList();

                // A null or empty text skips the text filter.
                if (etbusca2.Text != null && etbusca2.Text != "")
                {
                    // Exact: for text "12", a name equal to "12" ignoring case, or AgenciaId 12.
                    // Partial: any name containing "12", or ids such as 312 or 1205.
                    if (exato)
                        lst = lst.Where(x => x.Nome.ToLower() == etbusca2.Text.ToLower() || x.AgenciaId.ToString() == etbusca2.Text.ToLower()).ToList();
                    else
                        lst = lst.Where(x => (x.Nome.ToLower().IndexOf(etbusca2.Text.ToLower()) >= 0) || x.AgenciaId.ToString().IndexOf(etbusca2.Text.ToLower()) >= 0).ToList();
                }

                lst = lst.OrderBy(x => x.RoteiroId).ThenBy(x => x.Nome).ToList();

                adpagencias = new SelecionarAgenciaAdp(this, lst, false);
                lvagencias.Adapter = adpagencias;

                // The icons hidden by a refresh or reload become visible here.
                ivrefresh.Visibility = ViewStates.Visible; ivreload.Visibility = ViewStates.Visible;
            }
            catch (Exception ex1)
            {
                GDialog.ShowErrorx(ex1, "", "", false);
            }
        }

        /// <summary>
        /// Reports the age of AgenciasTStamp in the coarsest unit that exceeds 2. Example: 30 hours
        /// is 1.25 days, not over 2, so the result is "30 horas". More than 365 days counts as
        /// never updated.
        /// </summary>
        private string GetUpdateTStamp()
        {
            var tst = Contexto.Ctx.AgenciasTStamp;
            double diff = DateTime.Now.Subtract(tst).TotalDays;
            if (diff > 365)
                return "Agências nunca atualizadas.";

            if (diff > 2)
                return "Agências atualizadas a " + Convert.ToInt64(diff).ToString() + " dias.";

            diff = DateTime.Now.Subtract(tst).TotalHours;
            if (diff > 2)
                return "Agências atualizadas a " + Convert.ToInt64(diff).ToString() + " horas.";

            diff = DateTime.Now.Subtract(tst).TotalMinutes;
            if (diff > 2)
                return "Agências atualizadas a " + Convert.ToInt64(diff).ToString() + " minutos.";

            diff = DateTime.Now.Subtract(tst).TotalSeconds;
            // Reached when the age is 2 minutes or less, and shown in whole seconds.
            return "Agências atualizadas a " + Convert.ToInt64(diff).ToString() + " segundos.";
        }

    }

}
