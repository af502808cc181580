/*
 * Builds the "Super Show" betting screen. The activity inflates its layout into the base frame,
 * wires the buttons, and keeps the bet being built in Aposta, which EmitirAposta replaces with a
 * new one. Three grid adapters (draws, numbers, quick-pick counts) read the activity and its bet
 * through the static Currentx field and send every tap back into that Aposta, so Currentx must be
 * set before any grid is drawn. The numbers grid shows a "+" cell first, then the chosen numbers,
 * then the rest of 0–99999. Two more adapters serve EmitirTimeCertoAct the same way through its
 * own Currentx. Reprinting loads the last saved response and, within a time limit, sends it back
 * to the slip printer.
 */
using Android.App;
using Android.Content.PM;
using Android.Graphics;
using Android.Graphics.Drawables;
using Android.OS;
using Android.Views;
using Android.Widget;
using static com.obvovio.droid.agent.GDispatcher;
using BelroVan.Pcl.Dto;
using System;
using System.Collections.Generic;
using System.Linq;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// SingleTask reuses a running instance instead of stacking a new one, the screen is locked to
	/// portrait, and keyboard-hidden changes do not recreate the activity.
	/// </summary>
	[Activity(Label = "Super Show", LaunchMode = Android.Content.PM.LaunchMode.SingleTask, ConfigurationChanges = Android.Content.PM.ConfigChanges.KeyboardHidden, Theme = "@style/SuperRifaTheme", ScreenOrientation = ScreenOrientation.Portrait)]
	public class EmitirSuperRifaAct : GActivity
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
		public TextView tvvaloraposta;
		public TextView tvvalorapagar;
		public TextView tvvalorpremio;
		public LinearLayout llsurpresinhas;
		public GridView gvsurpresinhas;
		public EmitirSuperRifaSurpresinhasAdp SurpresinhasAdp;
		public GridView gvmilhares;
		public EmitirSuperRifaMilharesAdp MilharesAdp;
		public GridView gvextracoes;
		public EmitirSuperRifaExtracoesAdp ExtracoesAdp;
		/// <summary>
		/// Shared with the adapters: the header colour and the text colours for selected and
		/// unselected cells.
		/// </summary>
		public static Color CorHeader = Color.ParseColor("#3b71ab");
		public static Color CorForeSelecionada = Color.ParseColor("#ffffff");
		public static Color CorForeNaoSelecionada = Color.ParseColor("#1f1f1f");
		/// <summary>
		/// Holds the most recently created instance; every adapter below reads it in GetView and in
		/// its click handlers.
		/// </summary>
		public static EmitirSuperRifaAct Currentx;

		/// <summary>
		/// The bet being edited; set to null on back press, and the adapters check for null before
		/// reading it.
		/// </summary>
		public EmitirSuperRifa Aposta;

		protected override void OnCreate(Bundle bundle)
		{
			// Location marker advanced step by step through OnCreate and shown in the error toast
			// and dialog, so a failure can be traced to the stage that threw.
			string lc = "";
			try
			{
				base.OnCreate(bundle);
				this.SetContentView(Resource.Layout.maingdefault);
				// Assigned before the adapters are created, because their GetView and click
				// handlers read Currentx.
				EmitirSuperRifaAct.Currentx = this;
				AttachFloatLeftMenu(Contexto.Ctx.GetMainMenu(this));
				AttachFloatRightMenu(this.GetRightMenu());
				// Inflated with no parent, so the next line gives it match-parent layout params
				// before it is added to the base container.
				var view = (LinearLayout)this.LayoutInflater.Inflate(Resource.Layout.emitirsuperrifa, null);
				view.LayoutParameters = new ViewGroup.LayoutParams(ViewGroup.LayoutParams.MatchParent, ViewGroup.LayoutParams.MatchParent);
				xabllmain.AddView(view);

				SetTitulo("Super Show");
				lc = "a03";
				ActionBar.SetBackgroundDrawable(new ColorDrawable(EmitirSuperRifaAct.CorHeader));
				// Finish does not stop execution; the throw skips the rest of setup and is caught
				// below as the expected "no draws" case.
				if (Contexto.Ctx.ExtracoesSuperRifa.Count == 0)
				{
					Finish();
					throw new FieldAccessException("Nenhuma Extração Liberada");
				}

				//Topo
				lc = "a05";
				this.llpremio = this.FindViewById<LinearLayout>(Resource.Id.llpremiogd);
				this.tvpremio = this.FindViewById<TextView>(Resource.Id.tvpremiogd);
				this.ivexcluir = FindViewById<ImageView>(Resource.Id.ivexcluirgd);
				this.ivfinalizar = FindViewById<ImageView>(Resource.Id.ivfinalizargd);
				this.ivrecuperar = FindViewById<ImageView>(Resource.Id.ivrecuperargd);

				//Inferior
				lc = "a06";
				this.llcliente = this.FindViewById<LinearLayout>(Resource.Id.llclientegd);
				this.tvcliente = this.FindViewById<TextView>(Resource.Id.tvclientegd);
				this.tvfaixa = this.FindViewById<TextView>(Resource.Id.tvfaixagd);
				this.llsurpresinha = this.FindViewById<LinearLayout>(Resource.Id.llsurpresinha);
				this.llvalor = this.FindViewById<LinearLayout>(Resource.Id.llvalorgd);
				this.tvvaloraposta = this.FindViewById<TextView>(Resource.Id.tvvalorapostagd);
				this.tvvalorapagar = this.FindViewById<TextView>(Resource.Id.tvvalorapagargd);
				this.tvvalorpremio = this.FindViewById<TextView>(Resource.Id.tvvalorpremiogd);

				//Selecao
				lc = "a07";
				this.llsurpresinhas = this.FindViewById<LinearLayout>(Resource.Id.llsurpresinhas);
				this.gvsurpresinhas = this.FindViewById<GridView>(Resource.Id.gvsurpresinhas);
				this.gvmilhares = this.FindViewById<GridView>(Resource.Id.gvmilhares);
				this.gvextracoes = this.FindViewById<GridView>(Resource.Id.gvextracoes);

				lc = "a08";
				this.SurpresinhasAdp = new EmitirSuperRifaSurpresinhasAdp();
				this.gvsurpresinhas.Adapter = this.SurpresinhasAdp;
				lc = "a09";
				this.MilharesAdp = new EmitirSuperRifaMilharesAdp();
				this.gvmilhares.Adapter = this.MilharesAdp;
				lc = "a10";
				this.ExtracoesAdp = new EmitirSuperRifaExtracoesAdp();
				this.gvextracoes.Adapter = this.ExtracoesAdp;


				lc = "a11";
				// A tap on the content background acts as the finish button, but only while that
				// button is visible.
				view.Click += (s, e) =>
				{
					if (this.ivfinalizar.Visibility == ViewStates.Visible)
					{
						this.ivfinalizar.PerformClick();
					}
				};

				this.ivexcluir.Click += (s, e) =>
				{
					// "Sim" discards the current bet through ExcluirAposta, which starts a new
					// one; "Não" does nothing.
					var opt = GDialog.ShowOptions(this, "Excluir Jogo", "", "Sim", () => { this.ExcluirAposta(); }, "Não", () => { });
				};

				lc = "a12";

				this.llpremio.Click += (s, e) =>
				{
					this.Aposta.SolicitarConfirmacaox(this);
				};
				// The value is validated before confirmation is requested; a validation exception
				// shows as a toast and stops there. The prize panel above goes straight to
				// confirmation.
				this.ivfinalizar.Click += (s, e) =>
				{
					try
					{
						this.Aposta.ValidarValor(this.Aposta.VlApostaBruta, true);
						this.Aposta.SolicitarConfirmacaox(this);
					}
					catch (Exception ex)
					{
						GToast.Show(ex.Message, true);
					}
				};


				lc = "a13";
				this.ivrecuperar.Click += (s, e) =>
				{
					// Retrieves a saved bet of the SR type and passes the current client text
					// along.
					com.obvovio.droid.agent.Aposta.RecuperarAposta(this, TipoAposta.ENTipo.SR, this.tvcliente.Text);
				};


				lc = "a14";
				this.llcliente.Click += (s, e) =>
				{
					// The current client text is offered as the starting value, and the callback
					// writes the chosen client back into tvcliente.
					Utils.InformarCliente((x) => { this.tvcliente.Text = x; }, this, this.tvcliente.Text);
				};

				lc = "a15";
				// The bet value is fixed, so taps on the value areas only show a notice.
				this.llvalor.Click += (s, e) =>
				{
					GToast.Show("Valor fixo", true);
				};

				lc = "a152";
				this.tvvalorapagar.Click += (s, e) =>
				{
					GToast.Show("Valor fixo", true);
				};


				lc = "a16";
				// Opens the quick-pick panel and preselects a count equal to the numbers already
				// chosen, or 1 when none are chosen; with 3 numbers chosen this calls
				// SetSurpresinhas(3).
				this.llsurpresinha.Click += (s, e) =>
				{
					this.llsurpresinhas.Visibility = ViewStates.Visible;
					this.Aposta.SetSurpresinhas(this.Aposta.Milhares.Count == 0 ? 1 : this.Aposta.Milhares.Count);
				};

				lc = "a17";
				// Runs last because EmitirAposta uses llsurpresinhas, gvmilhares and MilharesAdp,
				// which are assigned above.
				this.EmitirAposta();
				lc = "a19";


				lc = "a99";
			}
			catch (FieldAccessException ex01)
			{
				// The "no draws released" case: the message is shown as a long toast, without the
				// error dialog.
				GToast.Show(ex01.Message, false, ToastLength.Long);
			}
			catch (Exception ex)
			{
				// Any other failure shows its message with the lc marker and opens the error
				// dialog.
				GToast.Show("Erro Create na:" + ex.Message + " Loc:" + lc, true);
				GDialog.ShowErrorx(this, ex, lc);
			}
		}

		protected override void OnResume()
		{
			base.OnResume();
		}


		public override void OnBackPressed()
		{
			try
			{
				// Clearing Aposta makes the adapters treat the screen as having no bet: the
				// numbers grid reports 0 items and no cell is highlighted.
				this.Aposta = null;
			}
			catch (Exception ex)
			{
				// Exceptions here are handed to Utils.Nada so the back navigation still runs.
				Utils.Nada(ex);
			}
			base.OnBackPressed();
		}

		protected override void OnPause()
		{
			base.OnPause();
		}

		/// <summary>
		/// Starts a fresh bet: hides the quick-pick panel, creates a new EmitirSuperRifa bound to
		/// this activity, focuses the numbers grid and redraws it. Redrawing does not rebuild
		/// MilharesAdp.Itens, which changes only through RefreshNumeros.
		/// </summary>
		public void EmitirAposta()
		{
			this.llsurpresinhas.Visibility = ViewStates.Gone;
			this.Aposta = new EmitirSuperRifa(this);
			this.gvmilhares.RequestFocus();
			this.MilharesAdp.NotifyDataSetChanged();
		}

		/// <summary>
		/// Shows a toast and then replaces the bet with a new empty one.
		/// </summary>
		private void ExcluirAposta()
		{
			GToast.Show("Excluir Aposta", true);
			this.EmitirAposta();

		}

		/// <summary>
		/// Builds the right-hand menu from two screen-specific entries, then lets Contexto append
		/// the common ones to the same list.
		/// </summary>
		private List<GDispatcher> GetRightMenu()
		{
			var lstmenu = new List<GDispatcher>();

			// Reprint entry; it passes this activity to SolicitarReimpressao.
			lstmenu.Add(new GDispatcher(ENCategoriaMenu.Funcionalidade, "Reimpressão", Resource.Drawable.ic_reimpressao_white_24dp, "REIMPRESSAO_WF", () =>
			{
				SolicitarReimpressao(this);
				return;
			}, null, true, ""));
			lstmenu.Add(new GDispatcher(ENCategoriaMenu.Funcionalidade, "Consultar Resultados", Resource.Drawable.ic_chart_arc_24_white, "CONSULTARESULTADOS_WF", () =>
			{
				Resultado.ConsultarResultadosGeral(this, TipoAposta.ENTipo.SR);
				return;
			}, null, false, ""));

			Contexto.Ctx.AddComumRightMenu(this, lstmenu);

			return lstmenu;
		}



		/// <summary>
		/// Static so it can be called with any GActivity.
		/// </summary>
		public static void SolicitarReimpressao(GActivity act)
		{
			EmitirSuperRifaResp ultreq;
			try
			{
				// When the last document is not of type "sr", the generic reprint handles it and
				// this method returns.
				if (Contexto.Ctx.LoadTpUltDoc() != "sr")
				{
					Contexto.Ctx.ReimpressaoUltimoDocumento(act);
					return;
				}
				// The last response is stored serialized under this key; an empty value means
				// there is nothing to reprint.
				var ultdoc = Contexto.Ctx.ConfigApp.Load("ultimasrresp", "", true);
				if (ultdoc == "")
					throw new Exception("última Aposta Não Localizada");

				// Elapsed minutes are compared with the configured limit, and reprinting is
				// allowed up to and including the limit. Example: with a limit of 10, a document
				// from 12 minutes ago gives 12 > 10 and throws.
				if (DateTime.Now.Subtract(Contexto.Ctx.LoadHrUltDoc()).TotalMinutes > Contexto.Ctx.AuthResp.ConfigsComum.ReimpresaoLimiteMinutos)
					throw new Exception("Tempo para reimpressão excedido.");

				ultreq = Utils.DeserializeFromString<EmitirSuperRifaResp>(ultdoc);


				// The option picked in the dialog goes to DirecionarSlip with the reprint flag set
				// to true. The second callback does nothing.
				var pck = new ReimpressaoPicker(act, async (x) =>
				{
					await EmitirSuperRifa.DirecionarSlip(act, ultreq, true, x);
				}, (x) => { });
				pck.Show();
			}
			catch (Exception ex)
			{
				// Errors from any step above, including deserialization, are shown in an error
				// dialog with this title.
				GDialog.ShowErrorx(act, ex, "Erro Reimpressão de Aposta");
			}
		}
	}

	/// <summary>
	/// Lists the shared Contexto.Ctx.ExtracoesSuperRifa directly, so the count and items follow
	/// that list, and each item's id is its position.
	/// </summary>
	public class EmitirSuperRifaExtracoesAdp : BaseAdapter<ExtracaoWorkForceAux>
	{
		public EmitirSuperRifaExtracoesAdp()
		{
		}

		public override long GetItemId(int position)
		{
			return position;
		}

		public override ExtracaoWorkForceAux this[int position]
		{
			get
			{
				return Contexto.Ctx.ExtracoesSuperRifa[position];
			}
		}

		public override int Count
		{
			get
			{
				return Contexto.Ctx.ExtracoesSuperRifa.Count;
			}
		}

		private ViewHolder GetViewHolder(View v)
		{
			return v.Tag as ViewHolder;
		}

		/// <summary>
		/// Views are recycled. disp is updated on every bind, while the click handler is attached
		/// only once when the view is inflated. The holder is stored in Tag at the end, so each
		/// click reads the item the row shows at that moment.
		/// </summary>
		public override View GetView(int position, View cview, ViewGroup parent)
		{
			var item = this[position];

			bool isnew = cview == null;
			var holder = isnew ? new ViewHolder() : GetViewHolder(cview);
			holder.disp = item;

			if (isnew)
			{
				cview = EmitirSuperRifaAct.Currentx.LayoutInflater.Inflate(Resource.Layout.emitirsuperrifaextracaoitem, null);
				holder.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
				holder.llroot.Click += (s, e) =>
				{
					// Reads the holder from the view's Tag at click time rather than using the
					// captured item, so a recycled row selects the draw it currently displays.
					EmitirSuperRifaAct.Currentx.Aposta.SelecionarExtracao(GetViewHolder(cview).disp);
				};
				holder.vborder = cview.FindViewById<View>(Resource.Id.vborder);
				holder.tvdata = cview.FindViewById<TextView>(Resource.Id.tvdata);
				holder.tvhora = cview.FindViewById<TextView>(Resource.Id.tvhora);
			}
			// DL is shown as day/month on one line and hours:minutes on the other.
			holder.tvdata.Text = item.DL.ToString("dd/MM");
			holder.tvhora.Text = item.DL.ToString("HH:mm");

			// A draw is highlighted only while a bet exists and contains it.
			if (EmitirSuperRifaAct.Currentx.Aposta != null && EmitirSuperRifaAct.Currentx.Aposta.ContemExtracao(item))
			{

				holder.vborder.SetBackgroundResource(Resource.Drawable.cor_gd_desktop);
				holder.tvdata.SetTextColor(EmitirSuperRifaAct.CorForeSelecionada);
				holder.tvhora.SetTextColor(EmitirSuperRifaAct.CorForeSelecionada);
			}
			else
			{
				holder.vborder.SetBackgroundResource(Resource.Drawable.cor_gd_back);
				holder.tvdata.SetTextColor(EmitirSuperRifaAct.CorForeNaoSelecionada);
				holder.tvhora.SetTextColor(EmitirSuperRifaAct.CorForeNaoSelecionada);
			}
			cview.Tag = holder;
			return cview;
		}

		class ViewHolder : Java.Lang.Object
		{
			public LinearLayout llroot;
			public View vborder;
			public ExtracaoWorkForceAux disp;
			public TextView tvdata;
			public TextView tvhora;
		}

	}
	public class EmitirSuperRifaMilharesAdp : BaseAdapter<int>
	{
		/// <summary>
		/// Static and built once: 100,000 entries from 0 to 99999, shared by every instance.
		/// </summary>
		static List<int> allItens;
		public List<int> Itens = new List<int>();

		/// <summary>
		/// Copies the full range and moves the distinct chosen numbers to the front in the order
		/// they were first picked. Example: Milhares [42, 7, 42] gives aux [42, 7], so the list
		/// starts 42, 7, 0, 1, … and skips 7 and 42 later. Passing false defers the redraw to the
		/// caller.
		/// </summary>
		public void RefreshNumeros(bool notify = true)
		{
			if (EmitirSuperRifaMilharesAdp.allItens == null)
			{
				EmitirSuperRifaMilharesAdp.allItens = new List<int>();
				for (int i = 0; i < 100000; i++)
					EmitirSuperRifaMilharesAdp.allItens.Add(i);
			}

			var itens_ = new List<int>();
			itens_.AddRange(EmitirSuperRifaMilharesAdp.allItens);

			if (EmitirSuperRifaAct.Currentx.Aposta != null && EmitirSuperRifaAct.Currentx.Aposta.Milhares.Count > 0)
			{
				var aux = EmitirSuperRifaAct.Currentx.Aposta.Milhares.Distinct().ToList();
				// Each value appears once in allItens, so removing it and inserting it at the
				// front keeps exactly 100,000 entries.
				aux.ForEach((n) => itens_.Remove(n));
				itens_.InsertRange(0, aux);
			}

			this.Itens = itens_;

			if (notify)
				this.NotifyDataSetChanged();
		}


		public EmitirSuperRifaMilharesAdp()
		{
		}

		public override long GetItemId(int position)
		{
			// Position 0 is the "+" cell and gets id -1; every other id is its position.
			return position == 0 ? -1 : position;
		}

		public override int this[int position]
		{
			get
			{
				// Shifts by one for the "+" cell: position 0 returns the -1 sentinel and position
				// n returns Itens[n-1].
				return position == 0 ? -1 : Itens[position - 1];
			}
		}

		public override int Count
		{
			get
			{
				// With no bet the grid is empty; otherwise it holds all numbers plus the "+" cell.
				return EmitirSuperRifaAct.Currentx.Aposta == null ? 0 : this.Itens.Count + 1;
			}
		}

		private ViewHolder GetViewHolder(View v)
		{
			return v.Tag as ViewHolder;
		}

		public override View GetView(int position, View cview, ViewGroup parent)
		{
			var item = this[position];
			bool isnew = cview == null;
			var holder = isnew ? new ViewHolder() : GetViewHolder(cview);
			holder.disp = item;

			if (isnew)
			{
				cview = EmitirSuperRifaAct.Currentx.LayoutInflater.Inflate(Resource.Layout.emitirsuperrifamilhar, null);
				holder.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
				holder.llroot.Click += (s, e) =>
				{
					// The "+" cell asks for a number from 0 to 99999, and -1 from the dialog means
					// nothing was entered. A number already in the bet goes to
					// SelecionarMilharDouble, a new one to SelecionarMilhar. Number cells call
					// SelecionarMilhar with their own value.
					if (GetViewHolder(cview).disp == -1)
					{
						Utils.InformarNumero((num) =>
						{
							if (num == -1)
								return;

							if (EmitirSuperRifaAct.Currentx.Aposta.ContemMilhar((int)num))
								EmitirSuperRifaAct.Currentx.Aposta.SelecionarMilharDouble((int)num);
							else
								EmitirSuperRifaAct.Currentx.Aposta.SelecionarMilhar((int)num);
						}, EmitirSuperRifaAct.Currentx, "Informe o Número Desejado", 0, 0, 99999, (num) => { return true; });
					}
					else
						EmitirSuperRifaAct.Currentx.Aposta.SelecionarMilhar(GetViewHolder(cview).disp);
				};
				holder.vborder = cview.FindViewById<View>(Resource.Id.vborder);
				holder.tvfator = cview.FindViewById<GTextView>(Resource.Id.tvfator);
				holder.tvmilhar = cview.FindViewById<GTextView>(Resource.Id.tvmilhar);
				// A long press on a number cell calls SelecionarMilharDouble; the "+" cell ignores
				// it.
				holder.llroot.LongClick += (s, e) =>
				{
					{
						var i = GetViewHolder(cview).disp;
						if (i != -1)
							EmitirSuperRifaAct.Currentx.Aposta.SelecionarMilharDouble(i);
					}
				};

			}
			// The sentinel cell shows a larger "+" with no factor and is never highlighted.
			if (item == -1)
			{
				holder.tvmilhar.Text = "+";
				holder.tvmilhar.TextSize = 22;
				holder.tvfator.Visibility = ViewStates.Gone;
				holder.vborder.SetBackgroundResource(Resource.Drawable.cor_gd_back);
				holder.tvmilhar.SetTextColor(EmitirSuperRifaAct.CorForeNaoSelecionada);
			}
			else
			{
				// Numbers are zero-padded to five digits, so 42 shows as "00042". The factor
				// appears only when the number was picked more than once, as in "2x", and any
				// count above 0 highlights the cell.
				holder.tvmilhar.Text = item.ToString("00000");
				var qtd = EmitirSuperRifaAct.Currentx.Aposta == null ? 0 : EmitirSuperRifaAct.Currentx.Aposta.QuantidadeMilhar(item);
				holder.tvfator.Visibility = Utils.ViewStateTrueVisibleFalseGone(qtd > 1);
				holder.tvmilhar.TextSize = 14;

				if (EmitirSuperRifaAct.Currentx.Aposta != null && qtd > 0)
				{
					holder.vborder.SetBackgroundResource(Resource.Drawable.cor_gd_desktop);
					holder.tvmilhar.SetTextColor(EmitirSuperRifaAct.CorForeSelecionada);
					holder.tvfator.Text = qtd.ToString() + "x";
				}
				else
				{
					holder.vborder.SetBackgroundResource(Resource.Drawable.cor_gd_back);
					holder.tvmilhar.SetTextColor(EmitirSuperRifaAct.CorForeNaoSelecionada);
				}
			}
			cview.Tag = holder;
			return cview;
		}

		class ViewHolder : Java.Lang.Object
		{
			public LinearLayout llroot;
			public View vborder;
			public int disp;
			public GTextView tvmilhar;
			public GTextView tvfator;
		}
	}

	/// <summary>
	/// Offers quick-pick counts from 1 to 19 (the loop stops before 20). Tapping a count calls
	/// SetSurpresinhas with it.
	/// </summary>
	public class EmitirSuperRifaSurpresinhasAdp : BaseAdapter<int>
	{
		public List<int> Itens = new List<int>();

		public EmitirSuperRifaSurpresinhasAdp()
		{
			this.Itens.Clear();

			for (int i = 1; i < 20; i++)
			{
				this.Itens.Add(i);
			}
		}

		public override long GetItemId(int position)
		{
			return position;
		}

		public override int this[int position]
		{
			get
			{
				return this.Itens[position];
			}
		}

		public override int Count
		{
			get
			{
				return this.Itens.Count;
			}
		}

		private ViewHolder GetViewHolder(View v)
		{
			return v.Tag as ViewHolder;
		}

		public override View GetView(int position, View cview, ViewGroup parent)
		{
			var item = this[position];
			bool isnew = cview == null;
			var holder = isnew ? new ViewHolder() : GetViewHolder(cview);
			holder.disp = item;

			if (isnew)
			{
				cview = EmitirSuperRifaAct.Currentx.LayoutInflater.Inflate(Resource.Layout.emitirsuperrifasurpresinha, null);
				holder.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
				holder.llroot.Click += (s, e) =>
				{
					EmitirSuperRifaAct.Currentx.Aposta.SetSurpresinhas(GetViewHolder(cview).disp);
				};
				holder.vborder = cview.FindViewById<View>(Resource.Id.vborder);
				holder.tvquantidade = cview.FindViewById<TextView>(Resource.Id.tvquantidade);
				holder.tvlabel = cview.FindViewById<TextView>(Resource.Id.tvlabel);
			}
			holder.tvquantidade.Text = item.ToString("00");

			// The label is singular only for 1.
			holder.tvlabel.Text = item == 1 ? "Aposta" : "Apostas";

			// Highlighted when the bet already holds exactly that many numbers.
			if (EmitirSuperRifaAct.Currentx.Aposta != null && EmitirSuperRifaAct.Currentx.Aposta.Milhares.Count == item)
			{
				holder.vborder.SetBackgroundResource(Resource.Drawable.cor_gd_desktop);
				holder.tvquantidade.SetTextColor(EmitirSuperRifaAct.CorForeSelecionada);
				holder.tvlabel.SetTextColor(EmitirSuperRifaAct.CorForeSelecionada);
			}
			else
			{
				holder.vborder.SetBackgroundResource(Resource.Drawable.cor_gd_back);
				holder.tvquantidade.SetTextColor(EmitirSuperRifaAct.CorForeNaoSelecionada);
				holder.tvlabel.SetTextColor(EmitirSuperRifaAct.CorForeNaoSelecionada);
			}
			cview.Tag = holder;
			return cview;
		}

		class ViewHolder : Java.Lang.Object
		{
			public LinearLayout llroot;
			public View vborder;
			public int disp;
			public TextView tvquantidade;
			public TextView tvlabel;
		}
	}

	/// <summary>
	/// Lists the bet of EmitirTimeCertoAct: each item is one entry of Dezenasx, shown by its first
	/// club's name and icon. With no bet, Count is 0, so the null from the indexer is never drawn.
	/// </summary>
	public class EmitirTimeCertoApostasAdp : BaseAdapter<List<ClubeTimeCerto>>
	{
		public EmitirTimeCertoApostasAdp()
		{

		}

		public override long GetItemId(int position)
		{
			return position;
		}

		public override List<ClubeTimeCerto> this[int position]
		{
			get
			{
				return EmitirTimeCertoAct.Currentx.Aposta == null ? null : EmitirTimeCertoAct.Currentx.Aposta.Dezenasx[position];
			}
		}

		public override int Count
		{
			get
			{
				return EmitirTimeCertoAct.Currentx.Aposta == null ? 0 : EmitirTimeCertoAct.Currentx.Aposta.Dezenasx.Count;
			}
		}

		private ViewHolder GetViewHolder(View v)
		{
			return v.Tag as ViewHolder;
		}

		public override View GetView(int position, View cview, ViewGroup parent)
		{
			var item = this[position];
			bool isnew = cview == null;
			var holder = isnew ? new ViewHolder() : GetViewHolder(cview);
			holder.disp = item;

			if (isnew)
			{
				cview = EmitirTimeCertoAct.Currentx.LayoutInflater.Inflate(Resource.Layout.emitirtimecerto_apostaitem, null);
				holder.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
				holder.vborder = cview.FindViewById<View>(Resource.Id.vborder);
				holder.ivicon = cview.FindViewById<ImageView>(Resource.Id.ivicon);
				holder.tvaposta = cview.FindViewById<TextView>(Resource.Id.tvaposta);
			}

			// A row is filled only when its list has at least one entry.
			if (item.Count > 0)
			{
				holder.tvaposta.Text = item.First().Nome;
				// The icon is fetched only when the first entry's Icone is not an empty string.
				if(item.First().Icone != "")
					this.SetIcone(item.First().Icone ?? "", holder.ivicon as ImageView);
				holder.tvaposta.SetTextColor(EmitirTimeCertoAct.CorForeNaoSelecionada);
				holder.llroot.SetBackgroundResource(Resource.Drawable.cor_gd_back);
			}
			cview.Tag = holder;
			return cview;
		}

		/// <summary>
		/// Builds the resource URL from the API base, a fixed path, the icon file name, the app
		/// token and a width of 60, and downloads it into the view under a cache key. Failures show
		/// as a toast.
		/// </summary>
		private void SetIcone(string ico, ImageView iv)
		{
			try
			{
				var filename = ico + ".png";
				var url = Contexto.Ctx.AuthResp.ApiResourceUrl + "/api/v1/resources/timecerto/" + filename + "?apptoken=" + Contexto.AppToken + "&width=60";
				var ns = "cache_6221x6221" + filename;

				// Tag records the cache key of the image requested for this view.
				iv.Tag = ns;
				Utils.DownloadImagex(url, ns, iv as ImageView, true);
			}
			catch (Exception ex)
			{
				GToast.Show(ex.Message, true);
			}
		}

		class ViewHolder : Java.Lang.Object
		{
			public LinearLayout llroot;
			public View vborder;
			public ImageView ivicon;
			public List<ClubeTimeCerto> disp;
			public TextView tvaposta;
		}
	}

	/// <summary>
	/// Same pattern as the Super Show quick-pick adapter, but with counts from 1 to 10, highlighted
	/// when Dezenasx holds that many entries.
	/// </summary>
	public class EmitirTimeCertoSurpresinhasAdp : BaseAdapter<int>
	{
		public List<int> Itens = new List<int>();

		public EmitirTimeCertoSurpresinhasAdp()
		{
			this.Itens.Clear();

			for (int i = 1; i < 11; i++)
			{
				this.Itens.Add(i);
			}
		}

		public override long GetItemId(int position)
		{
			return position;
		}

		public override int this[int position]
		{
			get
			{
				return this.Itens[position];
			}
		}

		public override int Count
		{
			get
			{
				return this.Itens.Count;
			}
		}

		private ViewHolder GetViewHolder(View v)
		{
			return v.Tag as ViewHolder;
		}

		public override View GetView(int position, View cview, ViewGroup parent)
		{
			var item = this[position];
			bool isnew = cview == null;
			var holder = isnew ? new ViewHolder() : GetViewHolder(cview);
			holder.disp = item;

			if (isnew)
			{
				cview = EmitirTimeCertoAct.Currentx.LayoutInflater.Inflate(Resource.Layout.emitirtimecerto_surpresinha, null);
				holder.llroot = cview.FindViewById<LinearLayout>(Resource.Id.llroot);
				holder.llroot.Click += (s, e) =>
				{
					EmitirTimeCertoAct.Currentx.Aposta.SetSurpresinhas(GetViewHolder(cview).disp);
				};
				holder.vborder = cview.FindViewById<View>(Resource.Id.vborder);
				holder.tvquantidade = cview.FindViewById<TextView>(Resource.Id.tvquantidade);
				holder.tvlabel = cview.FindViewById<TextView>(Resource.Id.tvlabel);
			}
			holder.tvquantidade.Text = item.ToString("00");

			holder.tvlabel.Text = item == 1 ? "Aposta" : "Apostas";

			if(EmitirTimeCertoAct.Currentx.Aposta != null && EmitirTimeCertoAct.Currentx.Aposta.Dezenasx.Count == item)
			{
				holder.vborder.SetBackgroundResource(Resource.Drawable.cor_gd_desktop);
				holder.tvquantidade.SetTextColor(EmitirTimeCertoAct.CorForeSelecionada);
				holder.tvlabel.SetTextColor(EmitirTimeCertoAct.CorForeSelecionada);
			}
			else
			{
				holder.vborder.SetBackgroundResource(Resource.Drawable.cor_gd_back);
				holder.tvquantidade.SetTextColor(EmitirTimeCertoAct.CorForeNaoSelecionada);
				holder.tvlabel.SetTextColor(EmitirTimeCertoAct.CorForeNaoSelecionada);
			}
			cview.Tag = holder;
			return cview;
		}

		class ViewHolder : Java.Lang.Object
		{
			public LinearLayout llroot;
			public View vborder;
			public int disp;
			public TextView tvquantidade;
			public TextView tvlabel;
		}
	}
}
