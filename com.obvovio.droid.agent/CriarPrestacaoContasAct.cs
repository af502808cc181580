/*
 * Screen for building and reviewing an agency's accounts statement (prestação de contas), held in
 * a CriarPrestacaoContas instance (Cpc) that this activity drives. OnCreate resolves the agency
 * and agent standard, wires the buttons, then either restores Cpc from the saved state or loads a
 * fresh one through CriarPcz. Commission lines are marked paid or unpaid by UpdateComissao, which
 * then recalculates Cpc and refreshes visibility through RefreshUi. Validation opens a dialog,
 * finalizing sends the request, and static helpers reprint the last statement from a slip fetched
 * over REST.
 */
using Android.App;
using Android.Content.PM;
using Android.OS;
using Android.Widget;
using Android.Views;
using System.Linq;
using System.Collections.Generic;
using System;
using System.Threading.Tasks;
using BelroVan.Pcl.Dto;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// Several controls, such as delete, finalize, validate and observations, are shown only when
	/// CriandoPrestacaoContas() holds and Cpc reports itself loaded.
	/// </summary>
	[Activity(Label = "Prestação de Contas", ScreenOrientation = ScreenOrientation.Portrait, ConfigurationChanges = ConfigChanges.KeyboardHidden)]
	public class CriarPrestacaoContasAct : GActivity
	{
		public ImageView ivsaldos;
		public ImageView ivvalidar;
		public ImageView ivexcluir;
		public ImageView ivfinalizar;

		LinearLayout lldetsup;
		LinearLayout llnome;
		public TextView tvnome;
		public TextView tvobs1x;
		public TextView tvobs2;
		public TextView tvsldcom;
		public TextView tvsldcomobs;
		public TextView tvsldini;
		public TextView tvsldiniobs;
		LinearLayout llresumo;
		public ListView lvresumo;
		LinearLayout lldetalhe;
		public TextView tvdetalhe;
		public ListView lvdetalhe;
		public AgenciaBaseWorkForceII Agencia;
		public PadraoAgenteWorkForce PadraoAgente;
		LinearLayout lldetinf;
		public Button btapanhasnx;
		public Button btcomissaosn;
		public Button btcomissaovl;
		/// <summary>
		/// Decides whether commission lines are marked paid at all; OnCreate resets it from the
		/// agent standard, and both commission buttons set it to true.
		/// </summary>
		public bool xPagandoComissao = true;
		public Button btobs;
		/// <summary>
		/// Points at the most recently created instance, assigned early in OnCreate.
		/// </summary>
		public static CriarPrestacaoContasAct Current;

		public TextView tvsldfin;
		public TextView tvsldfinobs;
		public TextView tvsldfinval;
		public TextView tvsldfinvalobs;
		public CriarPrestacaoContas Cpc;
		public CriarPrestacaoContasResumoAdp pcradp;
		public CriarPrestacaoContasDetalheAdp pcdadp;
		/// <summary>
		/// Zero means no cap on paid commissions; see UpdateComissao for how the cap is applied.
		/// </summary>
		public Decimal xLimiteComissao;
		/// <summary>
		/// Event id whose detail lines the detail list should show; ShowDetalhes sets it, and 0 is
		/// used when returning to the summary.
		/// </summary>
		public int evtfiltrado = 0;

		protected override async void OnCreate(Android.OS.Bundle? bundle)
		{
			// Breadcrumb updated as setup progresses so the error toast and dialog show how far
			// OnCreate got.
			var loc = "a00";
			try
			{
				base.OnCreate(bundle);
				SetContentView(Resource.Layout.criarprestacaocontas);
				Current = this;
				loc = "a02";
				xabivback.Visibility = ViewStates.Visible;
				var view = (LinearLayout)LayoutInflater.Inflate(Resource.Layout.criarprestacaocontasinc, null);
				view.LayoutParameters = new ViewGroup.LayoutParams(-1, -1);
				xabllmain.AddView(view);
				loc = "a03";
				llnome = FindViewById<LinearLayout>(Resource.Id.llnome);
				lldetsup = FindViewById<LinearLayout>(Resource.Id.lldetsup);
				SetTitulo("P.Contas");
				ivsaldos = view.FindViewById<ImageView>(Resource.Id.ivsaldos);
				ivvalidar = view.FindViewById<ImageView>(Resource.Id.ivvalidar);
				ivexcluir = view.FindViewById<ImageView>(Resource.Id.ivexcluir);
				ivfinalizar = view.FindViewById<ImageView>(Resource.Id.ivfinalizar);

				tvnome = FindViewById<TextView>(Resource.Id.tvnome);
				tvobs1x = FindViewById<TextView>(Resource.Id.tvobs1x);
				tvobs2 = FindViewById<TextView>(Resource.Id.tvobs2);
				tvsldcom = FindViewById<TextView>(Resource.Id.tvsldcom);
				tvsldcomobs = FindViewById<TextView>(Resource.Id.tvsldcomobs);
				tvsldini = FindViewById<TextView>(Resource.Id.tvsldini);
				tvsldiniobs = FindViewById<TextView>(Resource.Id.tvsldiniobs);

				llresumo = FindViewById<LinearLayout>(Resource.Id.llresumo);
				lvresumo = FindViewById<ListView>(Resource.Id.lvresumo);
				lldetalhe = FindViewById<LinearLayout>(Resource.Id.lldetalhe);
				tvdetalhe = FindViewById<TextView>(Resource.Id.tvdetalhe);
				lvdetalhe = FindViewById<ListView>(Resource.Id.lvdetalhe);

				lldetinf = FindViewById<LinearLayout>(Resource.Id.lldetinf);
				btapanhasnx = FindViewById<Button>(Resource.Id.btapanhasnx);
				btcomissaosn = FindViewById<Button>(Resource.Id.btcomissaosn);
				btcomissaovl = FindViewById<Button>(Resource.Id.btcomissaovl);
				btobs = FindViewById<Button>(Resource.Id.btobs);

				tvsldfin = FindViewById<TextView>(Resource.Id.tvsldfin);
				tvsldfinobs = FindViewById<TextView>(Resource.Id.tvsldfinobs);
				tvsldfinval = FindViewById<TextView>(Resource.Id.tvsldfinval);
				tvsldfinvalobs = FindViewById<TextView>(Resource.Id.tvsldfinvalobs);

				loc = "a04";
				// The agency arrives as an intent extra under "AgenciaDetalhe"; without it the
				// screen cannot continue and falls into the catch.
				Agencia = Extensions.GetObjeto<AgenciaBaseWorkForceII>(this, "AgenciaDetalhe", null);
				if (Agencia == null) throw new Exception("Agência Não Informado");
				// A supervisor looks up the agency's agent standard by id in the auth response,
				// while an agent uses the standard of the logged-in agent.
				if (Contexto.Ctx.HasSupervisor)
				{
					loc = "a043";
					PadraoAgente = Contexto.Ctx.AuthResp.PadroesAgente.Where(x => x.PadraoAgenteId == Agencia.PadraoAgenteId).FirstOrDefault();
					if (PadraoAgente == null) throw new Exception("Padrão de Agente Nulo");
				}
				else
				{
					if (!Contexto.Ctx.HasAgente) throw new Exception("Agente Nulo");
					loc = "a044";
					PadraoAgente = Contexto.Ctx.PadraoAgenteLogado;
				}
				loc = "a045";
				if (PadraoAgente == null) throw new Exception("Padrão Agente Não Localizado: " + Agencia.PadraoAgenteId.ToString());
				loc = "a045b";
				// The title gets the "Rasc " prefix when the user may not create statements.
				SetTitulo((CriandoPrestacaoContas() ? "" : "Rasc ") + "PC ");
				tvnome.Text = Agencia.Nome;

				// With accumulated commission payment the screen starts with no commission paid,
				// and the supervisor must opt in with btcomissaosn or btcomissaovl.
				xPagandoComissao = (PadraoAgente.PagamentoComissao != BelroVan.Pcl.Dto.PadraoAgente.ENPagamentoComissao.Acumulada);
				loc = "a05";
				ivvalidar.Click += (s, e) =>
				{
					try
					{
						// Cpc.Validar throws on invalid data, so the review dialog opens only when
						// that check passes.
						Cpc.Validar();
						Validar();
					}
					catch (Exception x)
					{
						GDialog.ShowErrorx(this, x, "Validando PC");
					}
				};
				loc = "a052";
				ivexcluir.Click += (s, e) =>
				{
					GDialog.ShowOptions(this, "Excluir P.Contas", "Prestação de Contas", "Sim", async () =>
					{
						await ExcluirPc();
					}, "Não", () =>
					{

					});
				};
				loc = "a053";
				ivsaldos.Click += (s, e) =>
				{
					if (lldetsup.Visibility == ViewStates.Visible)
					{
						llnome.Visibility = ViewStates.Gone;
						lldetsup.Visibility = ViewStates.Gone;
						lldetinf.Visibility = ViewStates.Gone;
					}
					else
					{
						llnome.Visibility = ViewStates.Visible;
						lldetsup.Visibility = ViewStates.Visible;
						lldetinf.Visibility = ViewStates.Visible;
					}
				};
				loc = "a54";
				ivfinalizar.Click += (s, e) =>
				{
					try
					{
						Cpc.Validar();
						// Validation runs before the confirmation, so an invalid statement never
						// reaches the send step.
						GDialog.ShowOptions(this, "Finalizar P.Contas", "Prestação de Contas", "Sim", async () =>
						{
							if (!Utils.isOnline()) throw new Exception("Internet Disponível?");
							await Cpc.EnviarRequisicao();
						}, "Não", () =>
						{

						});

					}
					catch (Exception x)
					{
						GDialog.ShowErrorx(this, x, "Finalizando PC");
					}
				};
				loc = "a551";
				btapanhasnx.Click += (s, e) =>
				{
					// Toggles between Coletada and Dispensada; any other status becomes Coletada
					// on the first tap.
					Cpc.Pc.StatusApanha = Cpc.Pc.StatusApanha == BelroVan.Pcl.Dto.PrestacaoContas.ENStatusApanha.Coletada ? BelroVan.Pcl.Dto.PrestacaoContas.ENStatusApanha.Dispensada : BelroVan.Pcl.Dto.PrestacaoContas.ENStatusApanha.Coletada;
					btapanhasnx.Text = Cpc.Pc.StatusApanha == BelroVan.Pcl.Dto.PrestacaoContas.ENStatusApanha.Coletada ? "Coleta Tk:Sim" : "Coleta Tk:Não";
					pcdadp.NotifyDataSetChanged();
				};
				btapanhasnx.Visibility = Utils.ViewStateTrueVisibleFalseGone(Contexto.Ctx.PermissaoLiberada("APANHAOPCIONAL_WF"));
				loc = "a55";
				btcomissaosn.Click += (s, e) =>
				{
					xPagandoComissao = true;
					UpdateComissao();
				};
				loc = "a56";
				btcomissaovl.Click += (s, e) =>
				{
					Utils.InformarValor(x =>
					{
						xPagandoComissao = true;
						xLimiteComissao = x;
						btcomissaovl.Text = "Lim Com R$ " + xLimiteComissao.ToString("#,##0.00");
						UpdateComissao();
					}, this, "Vl Comissão a Pagar", xLimiteComissao);
				};
				loc = "a57";
				btobs.Click += (s, e) =>
				{
					Utils.InformarObservacao(x =>
					{
						btobs.Text = x;
					}, this, btobs.Text);
				};

				loc = "a06";
				// Restores Cpc from the JSON written by OnSaveInstanceState and re-links it to
				// this activity.
				if (bundle != null)
					if (bundle.ContainsKey("pc"))
					{
						loc = "a11";
						Cpc = (CriarPrestacaoContas)Utils.DeserializeFromString(bundle.GetString("pc"), typeof(CriarPrestacaoContas));
						Cpc.SetAct(this);
						loc = "a12";
					}
				loc = "a07";
				// Only when nothing was restored is a new statement loaded.
				if (Cpc == null)
					await CriarPcz();
				loc = "a08";
				lvresumo.ItemClick += (s, e) =>
				{
					try
					{
						var i = pcradp[e.Position];
						tvdetalhe.Text = "Detalhes (" + i.Historico + ")";
						ShowDetalhes(true, i.EventoTesourariaId);

					}
					catch (Exception x)
					{
						GToast.Show(x.Message, true);
					}
				};
				loc = "a09";
				lvdetalhe.ItemClick += (s, e) =>
				{
					try
					{
						var d = pcdadp[e.Position];
						CriarPrestacaoContasDetalheAdp.ClicouDetalhe(this, d);

					}
					catch (Exception x)
					{
						GToast.Show(x.Message, true);
					}
				};
				loc = "a19";
				// RefreshUi has to create the adapters before ShowDetalhes and UpdateComissao
				// notify them.
				RefreshUi();
				loc = "a20";
				ShowDetalhes(false, 0);
				loc = "a21";
				Cpc.Calcular();
				UpdateComissao();
				loc = "a99";
				// GPS is requested only for users who can create statements.
				if (CriandoPrestacaoContas())
					Contexto.MainActivity.ResolveGps(60000, 5);
			}
			catch (Exception x)
			{
				GToast.Show("Erro Create na:" + x.Message + " Loc:" + loc, false);
				GDialog.ShowErrorx(this, x, "Erro Create PC Loc:" + loc);
			}
		}
		/// <summary>
		/// While details are showing, Back returns to the summary instead of leaving the screen.
		/// </summary>
		public override void OnBackPressed()
		{
			if (lldetalhe.Visibility == ViewStates.Visible)
			{
				ShowDetalhes(false, 0);
				return;
			}
			base.OnBackPressed();
		}
		/// <summary>
		/// Keeps the statement under the "pc" key so OnCreate can rebuild it after recreation.
		/// </summary>
		protected override void OnSaveInstanceState(Bundle? outState)
		{
			if (Cpc != null)
				outState.PutString("pc", Utils.SerializeToString(Cpc, Newtonsoft.Json.Formatting.None));
			base.OnSaveInstanceState(outState);
		}
		/// <summary>
		/// True only for a supervisor who also holds the CRIARPRESTACAOCONTAS_WF permission.
		/// </summary>
		public bool CriandoPrestacaoContas()
		{
			return Contexto.Ctx.PermissaoLiberada("CRIARPRESTACAOCONTAS_WF") && Contexto.Ctx.HasSupervisor;
		}
		/// <summary>
		/// Returns the detail lines whose event id is in the commission event set, or an empty list
		/// when Cpc, its statement or its details are null.
		/// </summary>
		public List<PrestacaoContasDetalhe> GetComissoes()
		{
			if (Cpc == null || Cpc.Pc == null || Cpc.Pc.Detalhes == null) return new List<PrestacaoContasDetalhe>();
			return Cpc.Pc.Detalhes.Where(x => EventoTesouraria.GetEventosTesourariaDeComissoes().Contains(x.EventoTesourariaId)).ToList();
		}
		/// <summary>
		/// Adapters are created once, when Cpc first reports loaded, and are dropped together with
		/// the lists when it does not.
		/// </summary>
		public void RefreshUi()
		{
			ivexcluir.Visibility = Utils.ViewStateTrueVisibleFalseGone(CriandoPrestacaoContas() && Cpc.Carregado());
			ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseGone(CriandoPrestacaoContas() && Cpc.Carregado());
			ivvalidar.Visibility = ivfinalizar.Visibility;
			btobs.Visibility = Utils.ViewStateTrueVisibleFalseGone(CriandoPrestacaoContas() && Cpc.Carregado());
			if (Cpc.Carregado())
			{
				if (pcradp == null)
				{
					pcradp = new CriarPrestacaoContasResumoAdp(this);
					lvresumo.Adapter = pcradp;
				}
				if (pcdadp == null)
				{
					pcdadp = new CriarPrestacaoContasDetalheAdp(this);
					lvdetalhe.Adapter = pcdadp;
				}
				llresumo.Visibility = ViewStates.Visible;
			}
			else
			{
				pcradp = null;
				lvresumo.Adapter = null;
				pcdadp = null;
				lvdetalhe.Adapter = null;
				llresumo.Visibility = ViewStates.Gone;
				lldetalhe.Visibility = ViewStates.Gone;
			}
		}
		/// <summary>
		/// The accumulated-payment buttons appear only to supervisors; the yes button also hides
		/// once commissions are being paid.
		/// </summary>
		public void UpdateComissao()
		{
			btcomissaosn.Visibility = Utils.ViewStateTrueVisibleFalseGone(PadraoAgente != null && Cpc.Carregado() && Contexto.Ctx.HasSupervisor && !xPagandoComissao && PadraoAgente.PagamentoComissao == BelroVan.Pcl.Dto.PadraoAgente.ENPagamentoComissao.Acumulada);
			btcomissaovl.Visibility = Utils.ViewStateTrueVisibleFalseGone(PadraoAgente != null && Cpc.Carregado() && Contexto.Ctx.HasSupervisor && PadraoAgente.PagamentoComissao == BelroVan.Pcl.Dto.PadraoAgente.ENPagamentoComissao.Acumulada);
			var ttl = 0.00M;
			foreach (var d in GetComissoes())
			{
				// Lines are paid in order while the running paid total, which is negative, stays
				// under the cap in absolute value. With a cap of 100 and values -60, -50, -30:
				// 0<100 pays, 60<100 pays, then 110<100 fails, so the third line is marked "NÃO
				// PAGA". The check comes before adding, so the total can exceed the cap by the
				// last paid line.
				d.Executado = xPagandoComissao && (xLimiteComissao == 0 || ttl * -1 < xLimiteComissao);
				d.Historico = d.Executado ? "" : "NÃO PAGA";
				ttl += (d.Executado ? d.Valor : 0.00M);
			}
			pcradp.NotifyDataSetChanged();
			pcdadp.NotifyDataSetChanged();
			// Recalculation follows the flag changes so the totals reflect only the lines marked
			// paid.
			Cpc.Calcular();
			RefreshUi();
		}
		/// <summary>
		/// Switches between the summary and detail panels and stores the event filter the detail
		/// list uses.
		/// </summary>
		private void ShowDetalhes(bool show, int evid)
		{
			evtfiltrado = evid;
			llresumo.Visibility = Utils.ViewStateTrueVisibleFalseGone(!show);
			lldetalhe.Visibility = Utils.ViewStateTrueVisibleFalseGone(show);
			pcdadp.NotifyDataSetChanged();
		}
		/// <summary>
		/// Replaces Cpc with a new instance, refreshes the UI while it is still unloaded, then
		/// awaits the load.
		/// </summary>
		public async Task CriarPcz()
		{
			GToast.Show("Criar P.Contas", true);
			Cpc = new CriarPrestacaoContas();
			Cpc.SetAct(this);
			RefreshUi();
			await Cpc.Carregarz();
			// After loading, any event-5 detail whose absolute value reaches the agent standard's
			// ValidarPagamentoPremioAcimaDe and whose history lacks the "#D:C#" marker opens the
			// validation dialog at once.
			if (Cpc.Pc.Detalhes.Where(x => x.EventoTesourariaId == 5 && x.Valor.Abs() >= PadraoAgente.ValidarPagamentoPremioAcimaDe && x.Historico.IndexOf("#D:C#") == -1).ToList().Count > 0) Validar();
			// Supervisors are warned when the app version on the tablet differs from the version
			// on the server.
			if (Contexto.Ctx.HasSupervisor)
				if (Cpc.Pc.AppVersaoTablet != Cpc.Pc.AppVersaoServidor)
					GDialog.ShowMessage("Atualize a Versão do Aplicativo.\nINSTALADA:" + Cpc.Pc.AppVersaoTablet + "\nDISPONÍVEL:" + Cpc.Pc.AppVersaoServidor);
		}
		/// <summary>
		/// Deleting is done by discarding the current statement and loading a new one through
		/// CriarPcz.
		/// </summary>
		private async Task ExcluirPc()
		{
			GToast.Show("Excluir P.Contas", true);
			await CriarPcz();
		}
		/// <summary>
		/// Builds a dialog at 90% of the screen width and height, passing the list and two total
		/// fields to the validation adapter; its title repeats the current collection button text.
		/// </summary>
		public void Validar()
		{
			GDialog dlg = new GDialog(this);
			View view = LayoutInflater.Inflate(Resource.Layout.criarprestacaocontasvalidar, null);
			ListView lvvalidar = (ListView)view.FindViewById(Resource.Id.lvdetalhe);
			TextView tvtpcausareimp = (TextView)view.FindViewById(Resource.Id.tvtpcausareimp);
			TextView tvtotalcomrecibo = (TextView)view.FindViewById(Resource.Id.tvtotalcomrecibo);
			TextView tvapanhasn = (TextView)view.FindViewById(Resource.Id.tvtexttitulo);
			tvapanhasn.Text = this.btapanhasnx.Text;
			Button btfechar = (Button)view.FindViewById(Resource.Id.btprimeiro);
			var adp = new CriarPrestacaoContasValidarDetalheAdp(this, lvvalidar, tvtpcausareimp, tvtotalcomrecibo);
			btfechar.Click += (s, e) =>
			{
				dlg.Dismiss();
			};
			dlg.SetContentView(view);
			dlg.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(90), Utils.PxHeightTela(90));
		}
		/// <summary>
		/// Offers a reprint only when the last printed document type is "prestacaocontas" and a
		/// stored statement id exists; otherwise the error dialog shows the reason.
		/// </summary>
		public static void SolicitarReimpressao()
		{
			try
			{
				string ult = "";
				if (Contexto.Ctx.LoadTpUltDoc() != "prestacaocontas")
					throw new Exception("Último documento impresso não foi uma p.contas.");
				ult = Contexto.Ctx.ConfigApp.Load("ultimaprestacaocontasresp", "", true);
				if (ult == "")
					throw new Exception("última PC Não Localizada");
				// Two steps: confirm the reprint, then choose full or summary detail, both sent
				// with reimp false.
				GDialog.ShowOptions("Reimpressão da Última P.Contas", "", "Reimprimir", () =>
				{
					GDialog.ShowOptions("Detalhamento", "", "Completa", async () =>
					{
						await ImprimirPrestacaoContas(Convert.ToInt64(ult), false, true);
					}, "Resumida", async () =>
					{
						await ImprimirPrestacaoContas(Convert.ToInt64(ult), false, false);
					});
				}, "Fechar", () =>
				{

				});
			}
			catch (Exception x)
			{
				GDialog.ShowErrorx(x, "Erro Reimpressão de P.Contas");
			}
		}
		/// <summary>
		/// Fetches the printable slip, logs the attempt against the statement id, then prints the
		/// slip script.
		/// </summary>
		public static async Task ImprimirPrestacaoContas(long pcid, bool reimp = false, bool completa = false)
		{
			try
			{
				Utils.ShowProgressDialog("");
				Slip slip;
				// Path is id, printer model as two digits, and detail flag: for id 123, model 7
				// and completa true it ends in "slip/123/07/1".
				Slip resp = await Contexto.Ctx.RestClient.Get<Slip>("api/v1/root/PrestacaoContas/slip/" + pcid.ToString() + "/" + Convert.ToInt16(GPrinter.LoadModelo("")).ToString("00") + "/" + (completa ? "1" : "0"), true);
				slip = resp;
				Utils.HideProgressDialog();
				PrestacaoContas.EnviarLog(pcid, "Imprimindo P Contas");
				await GPrinter.Criar("").Imprimir(slip.Script, true, reimp);
			}
			catch (Exception x)
			{
				// The progress dialog is hidden on failure too, and the error is logged against
				// the statement before being shown.
				Utils.HideProgressDialog();
				PrestacaoContas.EnviarLog(pcid, "Erro Imprimindo P Contas: " + x.Message);
				GDialog.ShowErrorx(x);
			}
		}
	}
}
