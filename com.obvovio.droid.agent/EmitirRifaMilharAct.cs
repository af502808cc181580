/*
 * Drives the screen where an RM bet ("Show De Milhar") is built. OnCreate inflates the layouts,
 * binds the views and wires click handlers that forward to the EmitirRifaMilhar held in Aposta,
 * then calls EmitirAposta to create that bet. The extractions adapter reads the bet and the
 * inflater through the static Currentx, so Currentx must be set before its grid draws.
 * InformarValor opens a dialog where the stake is typed or stepped by fixed amounts, and keeps the
 * field in sync with Aposta through CalculoChanged. SolicitarReimpressao reprints the last RM
 * response saved in config, within a time limit.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Content.PM;
using Android.Views;
using Android.Widget;
using Android.OS;
using Android.Animation;
using Android.Content;
using Android.App;
using Android.Graphics;
using Android.Graphics.Drawables;
using Android.InputMethodServices;
using Android.Runtime;
using Android.Speech;
using Android.Text;
using Android.Text.Style;
using Android.Media;
using Android.Net;
using Android.Views.InputMethods;
using BelroVan.Pcl.Dto;
using System.Runtime.CompilerServices;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// SingleTask keeps a single instance in its task and orientation is locked to portrait; only
	/// KeyboardHidden changes are handled without recreating the activity.
	/// </summary>
	[Activity(Label = "Show De Milhar", LaunchMode = LaunchMode.SingleTask, ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = Android.Content.PM.ConfigChanges.KeyboardHidden, Theme = "@style/RifaMilharTheme")]
	public class EmitirRifaMilharAct : GActivity
	{
		public LinearLayout llpremio;
		public TextView tvpremio;
		public ImageView ivexcluir;
		public ImageView ivfinalizar;
		public ImageView ivrecuperar;

		public LinearLayout llcliente;
		public TextView tvcliente;

		public LinearLayout llsurpresinha;
		public TextView tvfaixa;

		public LinearLayout llvalor;
		public TextView tvvaloraposta, tvvalorapagar, tvvalorpremio;

		public LinearLayout llsurpresinhas;
		public GridView gvsurpresinhas;
		public EmitirRifaMilharSurpresinhasAdp SurpresinhasAdp;

		public Button bt1corridas;
		public Button bt1a5corridas;
		public Button bt1axcorridas;

		public GridView gvmilhares;
		public EmitirRifaMilharMilharesAdp MilharesAdp;

		/// <summary>
		/// The header color paints the action bar, and the two fore colors mark selected and
		/// unselected rows in the extractions adapter.
		/// </summary>
		public static Color CorHeader = Color.ParseColor("#f0cc08");
		public static Color CorForeSelecionada = Color.ParseColor("#ffffff");
		public static Color CorForeNaoSelecionada = Color.ParseColor("#1f1f1f");

		public GridView gvextracoes;
		public EmitirRifaMilharExtracoesAdp ExtracoesAdp;

		/// <summary>
		/// Set in OnCreate to the newest instance; the extractions adapter reaches Aposta, the
		/// inflater and the colors through it.
		/// </summary>
		public static EmitirRifaMilharAct Currentx;
		/// <summary>
		/// Replaced by each EmitirAposta and set to null on back press, so readers outside this
		/// class check it for null first.
		/// </summary>
		public EmitirRifaMilhar Aposta;
		#region Core

		protected override void OnCreate(Bundle bundle)
		{
			// Records the last step reached, so the error toast and dialog can point to where
			// setup failed.
			string loca = "";
			try
			{
				base.OnCreate(bundle);
				SetContentView(Resource.Layout.emitirrifamilhar);
				Currentx = this;
				AttachFloatLeftMenu(Contexto.Ctx.GetMainMenu(this));
				AttachFloatRightMenu(GetRightMenu());

				// The items layout is added to xabllmain before the lookups below, which is what
				// lets FindViewById on the activity find its views.
				LinearLayout vlancamento = (LinearLayout)LayoutInflater.Inflate(Resource.Layout.emitirrifamilharitens, null);
				vlancamento.LayoutParameters = new ViewGroup.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.MatchParent);
				xabllmain.AddView(vlancamento);

				SetTitulo(TipoAposta.ENTipo.RM.GetLabel());

				loca = "a03";

				ActionBar.SetBackgroundDrawable(new ColorDrawable(CorHeader));

				// With no RM extractions the activity finishes, and the throw skips the rest of
				// setup; the FieldAccessException catch shows only a toast, not the error dialog.
				if (Contexto.Ctx.ExtracoesRifaMilhar().Count == 0)
				{
					Finish();
					throw new FieldAccessException("Nenhuma Extração Liberada");
				}

				loca = "a05";
				llpremio = FindViewById<LinearLayout>(Resource.Id.llrifamilharpremio);
				tvpremio = FindViewById<TextView>(Resource.Id.tvnaoajanelar);
				ivexcluir = FindViewById<ImageView>(Resource.Id.ivremover);
				ivfinalizar = FindViewById<ImageView>(Resource.Id.ivfinalizar);
				ivrecuperar = FindViewById<ImageView>(Resource.Id.ivrecuperar);

				loca = "a06";
				llcliente = FindViewById<LinearLayout>(Resource.Id.llrifamilharcliente);
				tvcliente = FindViewById<TextView>(Resource.Id.tvrifamilharcliente);
				tvfaixa = FindViewById<TextView>(Resource.Id.tvrifamilharfaixa);
				llsurpresinha = FindViewById<LinearLayout>(Resource.Id.llrifamilharsurpresinha);
				llvalor = FindViewById<LinearLayout>(Resource.Id.llrifamilharvalor);
				tvvaloraposta = FindViewById<TextView>(Resource.Id.tvrifamilharvaloraposta);
				tvvalorapagar = FindViewById<TextView>(Resource.Id.tvrifamilharvalorapagar);
				tvvalorpremio = FindViewById<TextView>(Resource.Id.tvrifamilharvalorpremio);

				loca = "a07";
				bt1corridas = FindViewById<Button>(Resource.Id.btrifamilharcorrida1);
				bt1a5corridas = FindViewById<Button>(Resource.Id.btrifamilharcorrida1a5);
				bt1axcorridas = FindViewById<Button>(Resource.Id.btrifamilharcorrida1ax);

				llsurpresinhas = FindViewById<LinearLayout>(Resource.Id.llrifamilharsurpresinhas);
				gvsurpresinhas = FindViewById<GridView>(Resource.Id.gvrifamilharsurpresinhas);

				gvmilhares = FindViewById<GridView>(Resource.Id.gvrifamilharmilhares);
				gvextracoes = FindViewById<GridView>(Resource.Id.gvrifamilharextracoes);

				loca = "a08";
				SurpresinhasAdp = new EmitirRifaMilharSurpresinhasAdp();
				gvsurpresinhas.Adapter = SurpresinhasAdp;

				loca = "a09";
				MilharesAdp = new EmitirRifaMilharMilharesAdp();
				gvmilhares.Adapter = MilharesAdp;

				loca = "a10";
				ExtracoesAdp = new EmitirRifaMilharExtracoesAdp();
				gvextracoes.Adapter = ExtracoesAdp;

				loca = "a11";

				// A tap on the blank item area acts as the finalize button, but only while that
				// button is visible.
				vlancamento.Click += delegate {
					if (ivfinalizar.Visibility == ViewStates.Visible)
					{
						ivfinalizar.PerformClick();
					}
				};
				ivexcluir.Click += delegate
				{
					// Only "Sim" discards the bet; "Não" closes the prompt and does nothing else.
					GDialog.ShowOptions(this, "Excluir Jogo", "", "Sim", delegate
					{
						ExcluirAposta();
					}, "Não", delegate
					{
					});
				};

				loca = "a12";
				// The prize area asks for confirmation directly, without first opening the value
				// dialog.
				llpremio.Click += delegate
				{
					Aposta.SolicitarConfirmacaox(this);
				};

				// All three race buttons pass their own Tag string to the bet, so the layout tags
				// decide which race option is selected.
				bt1corridas.Click += delegate (object sender, EventArgs e)
				{
					Aposta.SelecionarCorrida(((Button)sender).Tag.ToString());
				};
                bt1a5corridas.Click += delegate (object sender, EventArgs e)
				{
					Aposta.SelecionarCorrida(((Button)sender).Tag.ToString());
				};
				bt1axcorridas.Click += delegate (object sender, EventArgs e)
				{
					Aposta.SelecionarCorrida(((Button)sender).Tag.ToString());
				};

				// Opens the value dialog in finalizing mode, which shows the summary and confirms
				// after a valid value.
				ivfinalizar.Click += delegate
				{
					InformarValor(true);
				};

				loca = "a13";
				ivrecuperar.Click += delegate
				{
					// Fully qualified because inside this class the simple name Aposta resolves to
					// the field, not to the class holding the static RecuperarAposta.
					com.obvovio.droid.agent.Aposta.RecuperarAposta(this, TipoAposta.ENTipo.RM, tvcliente.Text);
				};

				loca = "a14";
				llcliente.Click += delegate
				{
					// The current client text is passed in as the starting value, and the callback
					// writes the chosen client back.
					Utils.InformarCliente((cli) =>
					{
						tvcliente.Text = cli;
					}, this, tvcliente.Text);
				};

				loca = "a15";
				// Opens the value dialog without finalizing, so confirming there only stores the
				// value.
				llvalor.Click += delegate
				{
					InformarValor(false);
				};
				loca = "a152";

				tvvalorapagar.Click += delegate
				{
					InformarValor(false);
				};

				loca = "a16";
				llsurpresinha.Click += delegate
				{
					llsurpresinhas.Visibility = ViewStates.Visible;
					// The surprise count follows the number of chosen milhares, with a minimum of
					// 1 when none are chosen.
					Aposta.SetSurpresinhas(Aposta.Milhares.Count == 0 ? 1 : Aposta.Milhares.Count);
				};

				if (Contexto.Ctx.isGrupoRifaAgencia)
				{
					ImageView ivdownload = Utils.CreateImageView(this, Resource.Drawable.recuperar, 40, 40, 8, 10, 0);
					// The download icon is inserted two positions before the end of xabllroot, not
					// appended.
					xabllroot.AddView(ivdownload, xabllroot.ChildCount - 2);
					ivdownload.Click += delegate
					{
						Contexto.Ctx.AvaliarDownloadRifaJBNumeros(null, null, true);
					};
				}

				loca = "a17";

				// Runs after the adapters are attached, so the new bet is created before the grids
				// are first refreshed.
				EmitirAposta();
				loca = "a19";
				loca = "a99";
			}
			catch (FieldAccessException ex)
			{
				GToast.Show(ex.Message, false, ToastLength.Long);
			}
			catch (Exception ex)
			{
				GToast.Show("Erro Create na:" + ex.Message + " Loc:" + loca, true);
				GDialog.ShowErrorx(this, ex, loca);
			}
		}

		#endregion

		#region Eventos

		protected override void OnResume()
		{
			base.OnResume();
		}

		public override void OnBackPressed()
		{
			try
			{
				// Drops the bet before the base back handling, so the extractions adapter's null
				// checks skip it afterwards.
				Aposta = null;
			}
			catch (Exception ex)
			{
				ex.Nada();
			}
			base.OnBackPressed();
		}

		protected override void OnPause()
		{
			base.OnPause();
		}

		#endregion

		#region Ações

		/// <summary>
		/// Starts a new bet: hides the surprise panel, replaces Aposta with a fresh
		/// EmitirRifaMilhar bound to this activity, and redraws the milhares grid.
		/// </summary>
		public void EmitirAposta()
		{
			llsurpresinhas.Visibility = ViewStates.Gone;
			Aposta = new EmitirRifaMilhar(this);
			gvmilhares.RequestFocus();
			MilharesAdp.NotifyDataSetChanged();
		}

		void ExcluirAposta()
		{
			GToast.Show("Excluir Aposta", true);
			EmitirAposta();
		}

		/// <summary>
		/// Guards against opening a second value dialog; set only after every check passes and
		/// cleared when the dialog is dismissed.
		/// </summary>
		bool InformarValorOcupado = false;
		public void InformarValor(bool finalizando)
		{
			if (com.obvovio.droid.agent.Aposta.Ocupado)
			{
				return;
			}
			if (InformarValorOcupado)
			{
				return;
			}

			// Returns before the busy flag is set, so a failed number check does not lock out
			// later attempts.
			if (!Contexto.Ctx.ValidarNumerosDisponiveisEmTodasAsExtracoes(TipoAposta.ENTipo.RM, Aposta.Extracoes, Aposta.Milhares))
			{
				return;
			}
			InformarValorOcupado = true;

			string loca = "a";
			try
			{
				GDialog gd = new GDialog(this);
				loca = "a1";

				View content = LayoutInflater.Inflate(Resource.Layout.emitirrifamilharpremio, null);

				TextView tvresumo2 = content.FindViewById<TextView>(Resource.Id.tvruasposicoes2);
				ImageView ivfinalizar2 = content.FindViewById<ImageView>(Resource.Id.ivfinalizar);
				EditText etvaloraposta2 = content.FindViewById<EditText>(Resource.Id.tvvaloraposta);

				ImageView ivclose = content.FindViewById<ImageView>(Resource.Id.ivclosedialog);

				loca = "a2";
				GButton bma00100 = content.FindViewById<GButton>(Resource.Id.bvaloraumais);
				GButton bme00100 = content.FindViewById<GButton>(Resource.Id.bvalorummenos);
				GButton bma00200 = content.FindViewById<GButton>(Resource.Id.bvaloradoismais);
				GButton bme00200 = content.FindViewById<GButton>(Resource.Id.bvalordoismenos);
				GButton bma00500 = content.FindViewById<GButton>(Resource.Id.bvalorcincomais);
				GButton bme00500 = content.FindViewById<GButton>(Resource.Id.bvalorcincomenos);
				GButton bma01000 = content.FindViewById<GButton>(Resource.Id.bvalordezmais);
				GButton bme01000 = content.FindViewById<GButton>(Resource.Id.bvalordezmenos);
				GButton bma02000 = content.FindViewById<GButton>(Resource.Id.bvalorvintemais);
				GButton bme02000 = content.FindViewById<GButton>(Resource.Id.bvalorvintemenos);
				GButton bma05000 = content.FindViewById<GButton>(Resource.Id.bvalorcinquentamais);
				GButton bme05000 = content.FindViewById<GButton>(Resource.Id.bvalorcinquentamenos);

				loca = "a3";
				// The summary line appears only when finalizing; otherwise it is removed from the
				// layout.
				tvresumo2.Visibility = Utils.ViewStateTrueVisibleFalseGone(finalizando);

				loca = "a3a";
				// The close icon sets the stake to zero through the same path as the step buttons.
				ivclose.Click += delegate
				{
					ClickValor(etvaloraposta2, decimal.Zero);
				};
				loca = "a4";
				// Each plus or minus pair moves the bet's gross value by a fixed step of 1, 2, 5,
				// 10, 20 or 50; at 12.00 the minus-5 button sets 7.00.
				bma00100.Click += delegate
				{
					ClickValor(etvaloraposta2, decimal.One);
				};
				bme00100.Click += delegate
				{
					ClickValor(etvaloraposta2, decimal.One * decimal.MinusOne);
				};
				bma00200.Click += delegate
				{
					ClickValor(etvaloraposta2, 2 * decimal.One);
				};
				bme00200.Click += delegate
				{
					ClickValor(etvaloraposta2, 2 * decimal.One * decimal.MinusOne);
				};
				bma00500.Click += delegate
				{
					ClickValor(etvaloraposta2, 5 * decimal.One);
				};
				bme00500.Click += delegate
				{
					ClickValor(etvaloraposta2, 5 * decimal.One * decimal.MinusOne);
				};
				bma01000.Click += delegate
				{
					ClickValor(etvaloraposta2, 10 * decimal.One);
				};
				bme01000.Click += delegate
				{
					ClickValor(etvaloraposta2, 10 * decimal.One * decimal.MinusOne);
				};
				bma02000.Click += delegate
				{
					ClickValor(etvaloraposta2, 20 * decimal.One);
				};
				bme02000.Click += delegate
				{
					ClickValor(etvaloraposta2, 20 * decimal.One * decimal.MinusOne);
				};
				bma05000.Click += delegate
				{
					ClickValor(etvaloraposta2, 50 * decimal.One);
				};
				bme05000.Click += delegate
				{
					ClickValor(etvaloraposta2, 50 * decimal.One * decimal.MinusOne);
				};

				// Validates the current gross value with errors thrown; on failure a toast is
				// shown and the dialog stays open, otherwise the keyboard is hidden, confirmation
				// is requested when finalizing, and the dialog closes.
				ivfinalizar2.Click += async delegate
				{
					try
					{
						Aposta.ValidarValor(Aposta.VlApostaBruta, true);
					}
					catch (Exception ex2)
					{
						GToast.Show(ex2.Message, true);
						return;
					}
					HideKeyBoard(etvaloraposta2);

					if (finalizando)
					{
						Aposta.SolicitarConfirmacaox(this);
					}
					gd.Dismiss();
				};

				loca = "a5";
				// Shows a step button only when the value it would produce passes ValidarValor; at
				// 3.00 the minus-5 button tests -2.00. Buttons that fail become Invisible rather
				// than Gone, so the grid keeps its shape.
				etvaloraposta2.TextChanged += delegate
				{
					decimal atual = Aposta.VlApostaBruta;
					bma00100.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Aposta.ValidarValor(atual + decimal.One));
					bma00200.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Aposta.ValidarValor(atual + 2m));
					bma00500.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Aposta.ValidarValor(atual + 5m));
					bma01000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Aposta.ValidarValor(atual + 10m));
					bma02000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Aposta.ValidarValor(atual + 20m));
					bma05000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Aposta.ValidarValor(atual + 50));

					bme00100.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Aposta.ValidarValor(atual - decimal.One));
					bme00200.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Aposta.ValidarValor(atual - 2m));
					bme00500.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Aposta.ValidarValor(atual - 5m));
					bme01000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Aposta.ValidarValor(atual - 10));
					bme02000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Aposta.ValidarValor(atual - 20));
					bme05000.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Aposta.ValidarValor(atual - 50));
				};
				loca = "a6";
				etvaloraposta2.SetFilters(new Android.Text.IInputFilter[] { new DecimalInputFilter(10, 2) });
				// The keyboard's Send action confirms only while the dialog's confirm button is
				// visible.
				etvaloraposta2.EditorAction += delegate(object sender, TextView.EditorActionEventArgs e2)
				{
					if (e2.ActionId == Android.Views.InputMethods.ImeAction.Send && ivfinalizar2.Visibility == ViewStates.Visible)
					{
						ivfinalizar2.PerformClick();
					}
				};
				// Sends typed text to the bet only when it differs from the bet's value, which
				// stops the loop with CalculoChanged rewriting the field.
				etvaloraposta2.TextChanged += delegate
				{
					if (etvaloraposta2.Text.ToDecimal() != Aposta.VlApostaBruta)
					{
						Aposta.SetValorEspecie(etvaloraposta2.Text.ToDecimal());
					}
				};

				// After each recalculation, refreshes the summary and rewrites the field only when
				// it differs: 0 shows as empty, and 1234.5 as 1,234.50 under "#,##0.00" with the
				// current culture's separators. When finalizing, confirm shows only for a positive
				// value while the main finalize button is visible.
				Aposta.CalculoChanged += delegate
				{
					tvresumo2.Text = Aposta.GetResumo();
					if (etvaloraposta2.Text.ToDecimal() != Aposta.VlApostaBruta)
					{
						etvaloraposta2.Text = Aposta.VlApostaBruta == 0 ? "" : Aposta.VlApostaBruta.ToString("#,##0.00");
					}
					if (finalizando)
					{
						ivfinalizar2.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Aposta.VlApostaBruta > 0 && ivfinalizar.Visibility == ViewStates.Visible);
					}
					else
					{
						ivfinalizar2.Visibility = ViewStates.Visible;
					}
				};

				loca = "a7";

				// Sets zero, then passes the saved value through ClickValor, which adds it to the
				// gross value left by the first call, so the value goes through the normal change
				// path before the dialog shows.
				decimal savevalor = Aposta.VlApostaBruta;
				ClickValor(etvaloraposta2, decimal.Zero);
				ClickValor(etvaloraposta2, savevalor);

				// Clearing the busy flag here lets the dialog be opened again once it closes in
				// any way.
				gd.DismissEvent += delegate
				{
					InformarValorOcupado = false;
				};
				gd.SetContentView(content);
				gd.SetCanceledOnTouchOutside(true);
				// Shows the dialog near the top, horizontally centered, 20 units down, then lets
				// its window wrap its content.
				gd.Show(GravityFlags.Top | GravityFlags.CenterHorizontal, -1, 20, -1, -1);
				gd.Window.SetLayout(ViewGroup.LayoutParams.WrapContent, ViewGroup.LayoutParams.WrapContent);
				gd.DismissEvent += delegate
				{
				};

				// Moves focus to the close icon and hides the keyboard, so the edit text does not
				// open it on show.
				ivclose.RequestFocus();
				HideKeyBoard(etvaloraposta2);
				loca = "99";
			}
			catch (Exception ex)
			{
				GDialog.ShowErrorx(this, ex, "Erro:" + loca);
			}
		}

		/// <summary>
		/// Zero resets the stake; any other v is added to the bet's current gross value, and a
		/// negative v lowers it.
		/// </summary>
		void ClickValor(TextView tvvalor, decimal v)
		{
			if (v == 0m)
			{
				Aposta.SetValorEspecie(0m);
			}
			else
			{
				Aposta.SetValorEspecie(Aposta.VlApostaBruta + v);
			}
		}

		/// <summary>
		/// Adds reprint and results entries, then appends the menu items every screen shares.
		/// </summary>
		private List<GDispatcher> GetRightMenu()
		{
			List<GDispatcher> menus = new List<GDispatcher>();
			menus.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Reimpressão", Resource.Drawable.t1_impressora, "REIMPRESSAO_WF", delegate
			{
				SolicitarReimpressao(this);
			}, null, true, ""));
			menus.Add(new GDispatcher(GDispatcher.ENCategoriaMenu.Funcionalidade, "Consultar Resultados", Resource.Drawable.tmlancamento, "CONSULTARESULTADOS_WF", delegate
			{
				Resultado.ConsultarResultadosGeral(this, TipoAposta.ENTipo.RM);
			}, null, false, ""));

			Contexto.Ctx.AddComumRightMenu(this, menus);
			return menus;
		}

		/// <summary>
		/// Reprints the last document: if it was not an RM bet, it goes to the generic reprint;
		/// otherwise it loads the saved response, rejects it once more minutes have passed than
		/// ReimpresaoLimiteMinutos (limit 10, 12 minutes elapsed throws), and lets a picker send
		/// the chosen code to DirecionarSlip.
		/// </summary>
		public static void SolicitarReimpressao(GActivity act)
		{
			EmitirRifaMilharResp ultreq;
			try
			{
				if (Contexto.Ctx.LoadTpUltDoc() != "rm")
				{
					Contexto.Ctx.ReimpressaoUltimoDocumento(act);
					return;
				}

				string s = Contexto.Ctx.ConfigApp.Load("ultimarmresp", "");
				// No saved response means there is nothing to reprint, which is reported through
				// the error dialog below.
				if (s == "") { throw new Exception("última Aposta Não Localizada"); }
				TimeSpan ts = DateTime.Now.Subtract(Contexto.Ctx.LoadHrUltDoc());
				if (ts.TotalMinutes > Contexto.Ctx.AuthResp.ConfigsComum.ReimpresaoLimiteMinutos) { throw new Exception("Tempo para reimpressão excedido."); }
				ultreq = s.DeserializeFromString<EmitirRifaMilharResp>();

				ReimpressaoPicker picker = new ReimpressaoPicker(act, async (cod) =>
				{
					await EmitirRifaMilhar.DirecionarSlip(act, ultreq, true, cod);
				}, (cod) => { });
				picker.Show();
			}
			catch (Exception ex)
			{
				GDialog.ShowErrorx(act, ex, "Erro Reimpressão de Aposta");
			}
		}
		#endregion
	}
}
