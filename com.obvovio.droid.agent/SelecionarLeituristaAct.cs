/*
 * Shows the leituristas related to the logged-in supervisor in a searchable, name-sorted list,
 * next to a list of recent ones, and opens PainelSupervisorAct for the tapped row. OnCreate builds
 * everything, adds sync and reload icons to the bar, and ends in an error dialog if no supervisor
 * is logged in. Both icons hide themselves and start a load through
 * Contexto.Ctx.LoadSupervisoresApi. When Contexto.Ctx raises SupervisoresChanged, the list is
 * rebuilt through ShowLeituristas, which shows the icons again, and the age text is refreshed. A
 * timer also keeps that text current, and OnDestroy drops the event subscription and stops the
 * timer.
 */
using Android.App;
using Android.Widget;
using Android.OS;
using BelroVan.Pcl.Dto;
using Android.Views.InputMethods;
using Android.Content.PM;
using System.Linq;
using System;
using Android.Graphics.Drawables;
using Android.Graphics;
using Android.Views;

namespace com.obvovio.droid.agent
{
	[Activity(Label = "Leituristas",ScreenOrientation =ScreenOrientation.Portrait,ConfigurationChanges =Android.Content.PM.ConfigChanges.KeyboardHidden)]
	public class SelecionarLeituristaAct : GActivity
	{
        ImageView ivrefresh;
        ImageView ivreload;
		TextView tvlabel;
		EditText etbusca;
		ImageView ivbuscar;
		Button btroteiros;
		TextView tvtstamp;
		ListView lvsupervisores;
		ListView lvrecentes;

		SelecionarLeituristaAdp adpsupervisores;


		SelecionarLeituristaAdp adprecentes;
		GTimer gtimerinfo;

		protected override void OnCreate(Bundle bundle)
		{
            // cp records the last step reached, so the error dialog in the catch says where
            // OnCreate failed.
            string cp = "a";
			try
			{
                cp = "a01";
				base.OnCreate(bundle);
				SetContentView(Resource.Layout.SEL_SUPERVISOR);
				AttachFloatLeftMenu(Contexto.Ctx.GetMainMenu(this));
				cp = "a02";
				SetTitulo("Leituristas");

                ivrefresh = Utils.CreateImageView(this, Resource.Drawable.ic_sync, 40, 40, 8, 10, 0);
                // Inserting at ChildCount - 1 places each icon just before the bar's last child.
                xabllroot.AddView(ivrefresh, xabllroot.ChildCount-1);

                ivreload = Utils.CreateImageView(this, Resource.Drawable.ic_reload, 40, 40, 8, 10, 20);
                xabllroot.AddView(ivreload, xabllroot.ChildCount - 1);



                cp = "a04";

				tvlabel = FindViewById<TextView>(Resource.Id.selsup_label);
				etbusca = FindViewById<EditText>(Resource.Id.selsup_edtbusca);
				etbusca.Text = "";
				ivbuscar = FindViewById<ImageView>(Resource.Id.selsup_imgbusca);
				tvtstamp = FindViewById<TextView>(Resource.Id.selsup_tvtstamp);
				lvsupervisores = FindViewById<ListView>(Resource.Id.selsup_lvsearch);
				lvrecentes = FindViewById<ListView>(Resource.Id.selsup_lvrecentes);




				// Checked before any supervisor data is read. Throwing here skips all the wiring
				// below and ends in the error dialog.
				if (!Contexto.Ctx.HasSupervisor)
				{
					throw new System.Exception("Supervisor Não Logado");
				}

				cp = "a06";

				tvlabel.Text = "Supervisor: " + Contexto.Ctx.AuthResp.ConfigsSupervisor.Supervisor.Nome;


                ivrefresh.Click += async (s, e) =>
                {
                    // Both icons stay hidden while the load runs. ShowLeituristas makes them
                    // visible again once the data changes.
                    ivrefresh.Visibility = ViewStates.Gone;
                    ivreload.Visibility = ViewStates.Gone;
					try
					{
						// Passing false here and true in the reload handler is the only difference
						// between the two icons.
						await Contexto.Ctx.LoadSupervisoresApi(false);
					}
					catch (Exception ex)
					{
						GDialog.ShowErrorx(ex);
					}
				};

				cp = "a08";

                ivreload.Click += async (s, e) =>
				{
					ivrefresh.Visibility = ViewStates.Gone;
                    ivreload.Visibility = ViewStates.Gone;
					try
					{
						await Contexto.Ctx.LoadSupervisoresApi(true);
					}
					catch (Exception ex)
					{
                        GDialog.ShowErrorx(ex);
					}
				};

                cp = "a09";

                etbusca.EditorAction += (sender,e2) => {
                    // Only the IME Search action runs the search; other editor actions are
                    // ignored.
                    if (e2.ActionId == Android.Views.InputMethods.ImeAction.Search)
					{
						Contexto.MainActivity.RunOnUiThread(()=>{ ShowLeituristas(); });
						HideKeyBoard(lvsupervisores);
					}
				};

                cp = "a10";

                ivbuscar.Click += async (s, e) => {
					Contexto.MainActivity.RunOnUiThread(()=>{ ShowLeituristas(); });
                    HideKeyBoard(lvsupervisores);

                };

				cp = "a06";

				lvsupervisores.ItemClick += (s, e) =>
				{
					try
					{
						// adpsupervisores is read at click time, so the position maps into the
						// list currently shown, after any filter.
						Utils.ShowActivity(this, typeof(PainelSupervisorAct), true, "supervisorid", adpsupervisores[e.Position].SupervisorId);
					}
					catch (Exception ex)
					{
						GDialog.ShowErrorx(ex);
					}
				};

				cp = "a06";

                lvrecentes.ItemClick += (s, e) =>
				{
					try
					{
						Utils.ShowActivity(this, typeof(PainelSupervisorAct), true, "supervisorid", adprecentes[e.Position].SupervisorId);
					}
					catch (Exception ex)
					{
						GDialog.ShowErrorx(ex);
					}
				};

                cp = "a10";

                // The recents adapter is built once here; OnResume later swaps in fresh data.
                adprecentes = new SelecionarLeituristaAdp(this, Contexto.Ctx.xSupervisoresRecentes());
				lvrecentes.Adapter = adprecentes;

                cp = "a11";

                ShowLeituristas();

				cp = "a12";

				// Subscribed after the first ShowLeituristas, so later data changes redraw the
				// list. It is unsubscribed in OnDestroy.
				Contexto.Ctx.SupervisoresChanged += OnSupervisoresChanged;

				cp = "a13";

				// The callback only rewrites the age text, so it keeps counting up between data
				// loads.
				gtimerinfo = new GTimer("Timer Leituristas", () => {
					
					tvtstamp.Text = GetUpdateTStamp();

				}, 0);
				gtimerinfo.xStart(60);

                cp = "a99";

			}
			catch (Exception e)
			{
				GDialog.ShowErrorx(this, e, "Erro Create Sel Sup Loc:" + cp);
			}
		}

		protected override void OnResume()
		{
			base.OnResume();

			// The null check covers an OnCreate that failed before the adapter was made. Otherwise
			// the recents are reloaded each time the screen returns, for example after
			// PainelSupervisorAct closes.
			if (adprecentes != null)
			{
				try
				{
                    adprecentes.RefreshDados(Contexto.Ctx.xSupervisoresRecentes());
				}
				catch (Exception e)
				{
					GToast.Show("erro Resume:" + e.Message, true, ToastLength.Short);
				}
			}
		}

		protected override void OnDestroy()
		{
			// Without this, Contexto.Ctx would keep a reference to this activity and call into it
			// after it is destroyed.
			Contexto.Ctx.SupervisoresChanged -= OnSupervisoresChanged;
			gtimerinfo?.Stop();
			base.OnDestroy();
		}

		void OnSupervisoresChanged(object s, int e)
		{
			ShowLeituristas();
			tvtstamp.Text = GetUpdateTStamp();
		}

		void ShowLeituristas()
		{
			try
			{
				// Rebuilds from scratch each time with a filter, a sort and a new adapter, so
				// clearing the box and searching again shows everything.
				var sups = Contexto.Ctx.xSupervisoresRelacionados();

				if (etbusca.Text != null && etbusca.Text != "")
				{
					// Case-insensitive substring match on name or login: searching "ana" matches
					// the name "Mariana".
					sups = sups.Where(x => x.Nome.ToLower().IndexOf(etbusca.Text.ToLower()) >= 0 || x.LoginId.ToLower().IndexOf(etbusca.Text.ToLower()) >= 0).ToList();
				}

				sups = sups.OrderBy(x => x.Nome).ToList();

				adpsupervisores = new SelecionarLeituristaAdp(this, sups);

				lvsupervisores.Adapter = adpsupervisores;

                ivrefresh.Visibility = ViewStates.Visible;
                ivreload.Visibility = ViewStates.Visible;


			}
			catch (Exception e)
			{
				GDialog.ShowErrorx(e);
			}
		}

		string GetUpdateTStamp()
		{
			// Picks the largest unit whose value is above 2, from days down to minutes, and falls
			// back to seconds. Convert.ToInt64 rounds to a whole number, so 80 hours gives "3
			// dias" and 90 minutes gives "90 minutos".
			var t = Contexto.Ctx.SupervisoresTStamp;

			var diffd = (DateTime.Now - t).TotalDays;
			// A timestamp more than a year old is reported as never updated.
			if (diffd > 365) return "Leituristas nunca atualizados.";
			if (diffd > 2) return "Leituristas atualizados a " + Convert.ToInt64(diffd).ToString() +" dias.";

			var diffh = (DateTime.Now - t).TotalHours;
			if (diffh > 2) return "Leituristas atualizados a " + Convert.ToInt64(diffh).ToString() + " horas.";
			var diffm = (DateTime.Now - t).TotalMinutes;
			if (diffm > 2) return "Leituristas atualizados a " + Convert.ToInt64(diffm).ToString() + " minutos.";
			var diffs = (DateTime.Now - t).TotalSeconds;
			return "Leituristas atualizados a " + Convert.ToInt64(diffs).ToString() + " segundos.";
		}
	}
}
