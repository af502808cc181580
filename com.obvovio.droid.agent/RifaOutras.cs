/*
 * Shows a raffle-number picker dialog and sends the chosen numbers as a raffle sale. Show builds
 * the dialog, which has two EmitirRifaNumerosAdpOutras adapters: numadp pages through the
 * available numbers and seladp holds the picks. The two adapters share one recalculation action
 * that keeps the total and buttons current. Finishing runs SolicitarConfirmacaox, then
 * EnviarRequisicao (request build and duplicate check), then EnviarRequisicaoCore (post with
 * retry), then DirecionarSlip (print or share). The static fields lastgdbilhetes,
 * xcurrentadpselecionados and logsenvio carry the open dialog, its selection adapter and the
 * failure log across these async steps.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.Aposta;
using static BelroVan.Pcl.Dto.Impressora;
using Newtonsoft.Json;

namespace com.obvovio.droid.agent
{
    /// <summary>
    /// Stateless holder of static UI and send logic; the instance constructor does nothing.
    /// </summary>
    public class RifaOutras
	{
		public RifaOutras()
		{
		}

		/// <summary>
		/// Most recently shown picker dialog. Show dismisses it before opening a new one, and a
		/// successful send dismisses it. It is never reset to null.
		/// </summary>
		static GDialog lastgdbilhetes = null;

		public static void Show(EmitirRifaAct act, RifaWorkForceAux rif)
		{
			var ocorreu = "a";
			try
			{
				// Dismiss errors are swallowed so that a stale or already closed dialog cannot
				// stop the new one from opening.
				if (lastgdbilhetes != null)
				{
					try
					{
						lastgdbilhetes.Dismiss();
					}
					catch (Exception e)
					{
					}
				}
				ocorreu = "b";

				var gd = new GDialog(act);
				lastgdbilhetes = gd;
				var view = act.LayoutInflater.Inflate(Resource.Layout.emitirrifalayout, null);

				var elclickcliente = view.FindViewById<LinearLayout>(Resource.Id.elclickcliente);
				var elnovorifa = view.FindViewById<LinearLayout>(Resource.Id.elnovorifa);
				var tvcliente = view.FindViewById<TextView>(Resource.Id.tvcliente);
				tvcliente.Text = "";

				var tvflex = view.FindViewById<TextView>(Resource.Id.tvflex);
				var ivrw = view.FindViewById<ImageView>(Resource.Id.ivrw);
				var ivff = view.FindViewById<ImageView>(Resource.Id.ivff);

				var tvvalorapagar = view.FindViewById<TextView>(Resource.Id.tvvalorapagar);
				var ivexcluir = view.FindViewById<ImageView>(Resource.Id.ivexcluir);
				var ivfinalizar = view.FindViewById<ImageView>(Resource.Id.ivfinalizar);

				var ivopenmenus = view.FindViewById<ImageView>(Resource.Id.ivopenmenus);
				var tvselecionados = view.FindViewById<TextView>(Resource.Id.tvselecionados);

				var gdnumeros = view.FindViewById<GridView>(Resource.Id.gdnumeros);

				var elMilhar = view.FindViewById<FrameLayout>(Resource.Id.elMilhar);
				var elCentena = view.FindViewById<FrameLayout>(Resource.Id.elCentena);
				var elDezena = view.FindViewById<FrameLayout>(Resource.Id.elDezena);
				var elDezenaUnidade = view.FindViewById<FrameLayout>(Resource.Id.elDezenaUnidade);
				var elUnidade = view.FindViewById<FrameLayout>(Resource.Id.elUnidade);


				var gdSelecionados = view.FindViewById<GridView>(Resource.Id.gdSelecionados);

				ocorreu = "c";
				// The raffle logo is inserted just before the last child of the client row.
				// Tapping it later forces a fresh download of the available numbers.
				var ivlogo = Utils.CreateImageView(act, Resource.Drawable.rifa, 40, 40, 8, 10);
				((ViewGroup)elclickcliente).AddView(ivlogo, ((ViewGroup)elclickcliente).ChildCount - 1);
				Utils.ResolveAtualizarImageInImageView(ivopenmenus, "rifa", rif.Ic + ".png", 200);

				elclickcliente.Click += (s, e) =>
				{
					// Tapping the client row acts as Finish, but only while Finish is visible,
					// which Calcular allows only when the total is above zero.
					if (ivfinalizar.Visibility == ViewStates.Visible)
					{
						ivfinalizar.PerformClick();
					}
				};

				ivopenmenus.Click += async (s, e) =>
				{
					await ShowDetalhes(rif.Ri, act);
				};

				// Receives the client name typed into Utils.InformarCliente. That text later
				// becomes the request's Referencia.
				Action<string> InformouCliente = (x) => { tvcliente.Text = x; };
				EmitirRifaNumerosAdpOutras seladp = new EmitirRifaNumerosAdpOutras();
				gdSelecionados.Adapter = seladp;
				// Published statically so GetSurpresinhas and EnviarRequisicaoCore can reach this
				// dialog's selection after the handlers have returned.
				xcurrentadpselecionados = seladp;
				elnovorifa.Click += (s, e) =>
				{
					Utils.InformarCliente(InformouCliente, act, tvcliente.Text);
				};


				ocorreu = "d";
				EmitirRifaNumerosAdpOutras numadp = new EmitirRifaNumerosAdpOutras();
				gdnumeros.Adapter = numadp;
				// Both adapters end up pointing at the same selection adapter, the same numbers
				// adapter and the same Calcular action. Any change made through either one
				// refreshes the total.
				numadp.SelecionadosAdp = seladp;
				numadp.NumerosAdp = numadp;
				Action fCalcular = () =>
				{
					Calcular(tvvalorapagar, seladp, rif.VlB, ivexcluir, ivfinalizar, tvselecionados);
				};
				numadp.AcaoCalculo = fCalcular;
				seladp.SelecionadosAdp = numadp.SelecionadosAdp;
				seladp.NumerosAdp = numadp.NumerosAdp;
				seladp.AcaoCalculo = numadp.AcaoCalculo;

				ivlogo.Click += async (s, e) =>
				{
					// Unlike the initial load, this download passes true. On completion it
					// replaces the full list, empties the current page items and pages via the
					// forward button so the grid is rebuilt.
					Contexto.Ctx.AvaliarDownloadRifaNumeros(rif, null, (List<string> det) =>
					{
						numadp.ItensCompleto = det;
						numadp.Itens.Clear();
						ivff.PerformClick();
					}, "rifaact", true);
				};

				ivexcluir.Click += (s, e) => { seladp.Clear(); };
				ivfinalizar.Click += (s, e) =>
				{
					try
					{
						SolicitarConfirmacaox(act, seladp, rif, seladp.Itens, tvcliente.Text);
					}
					catch (Exception ex)
					{
						GDialog.ShowErrorx(ex, "Falha Enviando Rifa");
					}
				};

				ocorreu = "e";

				Action<long> InformouNumero = (num) =>
				{
					// -1 is the value this dialog passes to Utils.InformarNumero as its last
					// argument, and it is treated as "nothing entered".
					if (num == -1)
					{
						return;
					}

					// The typed number is formatted with the raffle's mask so it compares as the
					// same string that appears in the adapters' lists. The entry then toggles: a
					// selected number is removed, an available number is added, and anything else
					// is refused.
					var mask = num.ToString(Utils.GetRifaMAscara(rif.Fx));
					if (seladp.Itens.Contains(mask))
					{
						seladp.Itens.Remove(mask);
						seladp.Refresh();
						GToast.Show("Número " + mask + " retirado da sua seleção");
						numadp.Goto(mask);
					}
					else
					if (numadp.ItensCompleto.Contains(mask))
					{
						seladp.Itens.Add(mask);
						seladp.Refresh();
						GToast.Show("Número " + mask + " adicionado a sua seleção");
						numadp.Goto(mask);
					}
					else
					{
						GDialog.ShowMessage("Número " + mask + " não disponível!!!\nEscolha um número disponível", "RIFA");
					}
					// Goto can change the visible page, so the paging arrows are re-synced after
					// each toggle.
					ivrw.Visibility = numadp.RwVisibility;
					ivff.Visibility = numadp.FfVisibility;
				};
				tvflex.Click += (s, e) =>
				{
					Utils.InformarNumero(InformouNumero, act, "Informe o Número Desejado", 0, -1, -1);
				};


				ivrw.Click += (s, e) =>
				{
					try
					{
						numadp.Rw();
						ivrw.Visibility = numadp.RwVisibility;
						ivff.Visibility = numadp.FfVisibility;
					}
					catch (Exception ex)
					{
						GDialog.ShowErrorx(ex, "Falha Paginando Rw Rifa");
					}
				};
				ivff.Click += (s, e) =>
				{
					try
					{
						numadp.Ff();
						ivrw.Visibility = numadp.RwVisibility;
						ivff.Visibility = numadp.FfVisibility;
					}
					catch (Exception ex)
					{
						GDialog.ShowErrorx(ex, "Falha Paginando Ff Rifa");
					}
				};

				// Each area requests a different count of random numbers from the server: 5, 10,
				// 20, 50 or 100.
				elMilhar.Click += async (s, e) => { await GetSurpresinhas(rif.Ri, 5); };
				elCentena.Click += async (s, e) => { await GetSurpresinhas(rif.Ri, 10); };
				elDezena.Click += async (s, e) => { await GetSurpresinhas(rif.Ri, 20); };
				elDezenaUnidade.Click += async (s, e) => { await GetSurpresinhas(rif.Ri, 50); };
				elUnidade.Click += async (s, e) => { await GetSurpresinhas(rif.Ri, 100); };


				ocorreu = "f";

				// Initial load of available numbers. When it arrives, the forward button is
				// clicked to fill the first page.
				Contexto.Ctx.AvaliarDownloadRifaNumeros(rif, null, (List<string> det) =>
				{
					numadp.ItensCompleto = det;
					ivff.PerformClick();
				}, "rifaact", false);

				// Runs once with an empty selection, so the dialog opens showing 0.00, the plain
				// "Números Selecionados:" label and hidden Delete/Finish buttons.
				seladp.AcaoCalculo();

				ocorreu = "g";
				gd.SetContentView(view);

				gd.SetCanceledOnTouchOutside(true);
				gd.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(95), Utils.PxHeightTela(90));
			}
			catch (Exception e)
			{
				GDialog.ShowErrorx(e, "Erro");
			}

		}

		/// <summary>
		/// Selection adapter of the last dialog built by Show; null until Show has run.
		/// </summary>
		private static EmitirRifaNumerosAdpOutras xcurrentadpselecionados = null;

		/// <summary>
		/// Fetches qtd random numbers for raffle rid and merges them into the current selection.
		/// Each number is added to a cloned list that is then re-sorted and assigned back.
		/// </summary>
		private static async Task GetSurpresinhas(long rid, int qtd)
		{
			GToast.Show("Gerando Surpresinhas... ");
			try
			{
				var ret = await Contexto.Ctx.RestClient.Get<List<string>>(string.Format("api/v1/root/aposta/rifas/{0}/surpresinhas/{1}", rid, qtd));
				ret.ForEach(e =>
				{
					// The cap is 300 numbers per bet. The return only leaves this element's
					// lambda, so every remaining fetched number is also skipped with the same
					// toast.
					if (xcurrentadpselecionados.Itens.Count == 300)
					{
						GToast.Show("Quantidade Máxima de Números Por Aposta=300.\nConclua esta aposta e crie uma aposta adicional.");
						return;
					}
					var cln = Utils.Clone<List<string>>(xcurrentadpselecionados.Itens);
					cln.Add(e);

					xcurrentadpselecionados.Itens = cln.OrderBy(wx => wx).ToList();
					xcurrentadpselecionados.AddExternal();
				});
			}
			catch (Exception e)
			{
				GDialog.ShowErrorx(e, "Falha Baixando Surpresinhas");
			}
		}

		/// <summary>
		/// Total = selection count × ticket price. For example, 3 numbers at 2.50 give 7.50, shown
		/// as "7.50" with culture-dependent separators.
		/// </summary>
		private static void Calcular(TextView tvtotal, EmitirRifaNumerosAdpOutras seladp, decimal vlbil, ImageView ivdel, ImageView ivfin, TextView tvsel)
		{
			decimal vt = seladp.Itens.Count * vlbil;
			tvtotal.Text = vt.ToString("#,##0.00");
			if (seladp.Itens.Count == 0)
			{
				tvsel.Text = "Números Selecionados:";
			}
			else
			if (seladp.Itens.Count == 1)
			{
				tvsel.Text = "1 Número Selecionado:";
			}
			else
			{
				tvsel.Text = seladp.Itens.Count.ToString() + " Números Selecionados:";
			}
			// Delete and Finish depend on the total, not on the count, so with a zero ticket price
			// they stay hidden even when numbers are selected.
			ivdel.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(vt > 0);
			ivfin.Visibility = ivdel.Visibility;
		}

		private static async Task ShowDetalhes(long rid, GActivity act)
		{
			try
			{
				// The progress dialog lives on whichever activity is on top, so it is hidden on
				// both the success path and the error path.
				if (Contexto.TopActivity != null)
				{
					Contexto.TopActivity.ShowProgressDialog("Carregando Detalhes da Rifa", true);
				}
				var ret = await Contexto.Ctx.RestClient.Get<List<string>>("api/v1/root/rifa/detalhes/" + rid.ToString());
				if (Contexto.TopActivity != null)
				{
					Contexto.TopActivity.HideProgressDialog();
				}
				Utils.ShowPopup(act, "Detalhes da Rifa", ret);
			}
			catch (Exception e)
			{
				if (Contexto.TopActivity != null)
				{
					Contexto.TopActivity.HideProgressDialog();
				}
				GDialog.ShowErrorx(e, "Erro Buscando Detalhes da Rifa");
			}

		}

		/// <summary>
		/// Builds the confirmation text: total, unit price, count and the numbers joined with "-"
		/// in their current list order (for example "0007-0012"). Only the callback of
		/// Aposta.SolicitarConfirmacaox carries the send forward, passing the chosen confirmation
		/// settings.
		/// </summary>
		public static void SolicitarConfirmacaox(EmitirRifaAct act, EmitirRifaNumerosAdpOutras seladp, RifaWorkForceAux rif, List<string> sels, string refer, BelroVan.Pcl.Dto.Aposta.ENOrigem orig = BelroVan.Pcl.Dto.Aposta.ENOrigem.Aplicativo)
		{
			var vt = rif.VlB * sels.Count;
			var msg = "Valor Total a Pagar: " + vt.ToString("#,##0.00");
			msg += System.Environment.NewLine + "Valor do Bilhete: " + rif.VlB.ToString("#,##0.00");
			msg += System.Environment.NewLine + "Qtd de Números: " + sels.Count.ToString("##0");
			msg += System.Environment.NewLine + "Números: ";
			var nums = "";
			foreach (var ss in sels)
			{
				if (nums == "")
				{
					nums += ss;
					continue;
				}
				nums = nums + "-" + ss;
			}
			msg += nums;

			Aposta.SolicitarConfirmacaox(BelroVan.Pcl.Dto.TipoAposta.ENTipo.RF, act, msg, 0, 0, async (c) =>
			{
				await EnviarRequisicao(act, seladp, c, orig, refer, rif, sels);
			});
		}
		/// <summary>
		/// Failure notes for one sale. EnviarRequisicao clears it, a failed post appends to it, and
		/// EnviarLogsEnvio flushes it after a later success or a give-up.
		/// </summary>
		private static List<string> logsenvio = new List<string>();
		/// <summary>
		/// Builds the raffle sale request and checks it against the last successful sale's hash
		/// before posting. apostaigualautorizada is true only when the user has already accepted a
		/// repeat.
		/// </summary>
		public static async Task EnviarRequisicao(GActivity act, EmitirRifaNumerosAdpOutras seladp, ConfigConfirmacaoAposta cfgconf, BelroVan.Pcl.Dto.Aposta.ENOrigem orig, string refe, RifaWorkForceAux rif, List<string> sels, bool apostaigualautorizada = false)
		{
			try
			{
				var Req = new BelroVan.Pcl.Dto.EmitirRifaReq();
				Req.Origem = orig;

				if (Contexto.Ctx.ModoOperacao == ENModoOperacao.Treinamento)
				{
					GToast.Show("Aposta Em MODO TREINAMENTO", false);
				}
				// With printing as the destination, the printer connection is tested before
				// anything is posted. A test failure lands in the catch below and no request is
				// sent.
				if (cfgconf.DestinoSlip == ENDestinoSlip.Impressao)
				{
					GToast.Show("Testando Impressora...");
					await GPrinter.Criar("").TesteConexaoz();
					Req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
				}
				else
				{
					//se nao for bilhete direto, somente imprime depois...
					Req.ModeloImpressora = ENModelo.Nenhuma;
				}
				Req.Localizacao = Utils.CriarLocalizacao();
				Req.ClienteId = 0;
				Req.AgenciaId = Contexto.Ctx.AuthResp.ConfigsAgente.Agencia.AgenciaId;
				Req.AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
				Req.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
				Req.Observacao = "";
				Req.ModoOperacao = Contexto.Ctx.ModoOperacao;
				Req.TipoApostaId = BelroVan.Pcl.Dto.TipoAposta.ENTipo.RF;
				Req.DestinoSlip = cfgconf.DestinoSlip;
				Req.Referencia = refe;
				// The received amount, the gross value and the net value all equal price × count.
				// Commission, transfer and prize fields are fixed at zero.
				Req.VlRecebido = rif.VlB * sels.Count;
				Req.FinalizadoraId = BelroVan.Pcl.Dto.Finalizadora.FinalizadoraIdEspecie;
				Req.QtJogo = sels.Count;
				Req.VlApostaBruta = Req.VlRecebido;
				Req.VlComissaoColocacao = 0;
				Req.VlRepasse = 0;
				Req.VlApostaLiquida = Req.VlApostaBruta;
				Req.VlPremioMaximo = 0;
				Req.TxPremioCotado = 0;
				Req.VlPremioCotado = 0;

				Req.RifaId = rif.Ri;
				Req.Selecao = new List<string>();

				// The selection is sent sorted, whatever order the adapter holds it in.
				foreach (var num in sels.OrderBy(x => x).ToList())
				{
					Req.Selecao.Add(num);
				}

				Req.Telefone = cfgconf.NumeroTelefone;
				Req.Processamento = cfgconf.GetProcessamento();
				Req.VersaoJogo = "2";
				// A client name containing "..." is rejected before the hash is computed or
				// anything is posted.
				if (Req.Referencia.Contains("..."))
				{
					throw new Exception("Tipo de Aposta Não Permite Gravação de Perfil.\nRetire as reticências do nome do cliente");
				}

				// The hash is taken before Nsu2 and the "#igualaut#" marker are set. It is
				// compared with the hash saved only after the last successful raffle post.
				var hashaposta = Req.GetMD5DuplicidadeHash();
				if (Contexto.Ctx.ConfigApp.Load("hashultimarf", "", true) == hashaposta)
				{
					if (apostaigualautorizada)
					{
						Req.Processamento += "#igualaut#";
					}
					else
					{
						Aposta.Ocupado = false;
						// On a repeat, the user is asked first. Accepting calls this method again
						// with the repeat authorised; declining does nothing.
						Aposta.SolicitarConfirmacaoApostaIgual(act, async (c) =>
						{
							Aposta.Ocupado = true;
							await EnviarRequisicao(act, seladp, cfgconf, orig, refe, rif, sels, true);
						}, async (c) =>
						{
						});
						return;
					}
				}
				if (Contexto.Ctx.ModoOperacao == ENModoOperacao.Treinamento)
				{
					GToast.Show("Aposta Em MODO TREINAMENTO", false);
				}
				// The last-document type is blanked before posting and is set to "rf" only after
				// the server accepts the sale.
				Contexto.Ctx.SaveTpUltDoc("");
				Req.Nsu2 = Contexto.Ctx.GetNsuNow();
				logsenvio.Clear();
				await EnviarRequisicaoCore(act, seladp, cfgconf, Req, hashaposta, apostaigualautorizada);
				Aposta.Ocupado = false;
			}
			catch (Exception ex)
			{
				Aposta.Ocupado = false;
				GDialog.ShowErrorx(act, ex, "Falha Enviando a Aposta");
				act.HideProgressDialog();
			}
		}
		private static void EnviarLogsEnvio(BelroVan.Pcl.Dto.EmitirRifaReq Req, BelroVan.Pcl.Dto.EmitirRifaResp resp)
		{
			// Entries are sent newest first. The bet id is 0 when no response exists, as on a
			// give-up.
			for (var i = logsenvio.Count - 1; i >= 0; i--)
			{
				if (resp == null)
				{
					Aposta.EnviarLog(0, logsenvio[i], Req.Nsu2);
				}
				else
				{
					Aposta.EnviarLog(resp.ApostaId, logsenvio[i], Req.Nsu2);
				}
			}
		}
		/// <summary>
		/// Posts the sale. A failed post offers a retry of the same request with the same Nsu2, or a
		/// give-up that clears the selection.
		/// </summary>
		private static async Task EnviarRequisicaoCore(GActivity act, EmitirRifaNumerosAdpOutras seladp, ConfigConfirmacaoAposta cfgconf, BelroVan.Pcl.Dto.EmitirRifaReq Req, string hashaposta, bool apostaigualautorizada = false)
		{
			// Unused step marker.
			var ocorreu = "1";
			// Becomes true once the server has accepted the sale. After that, an exception only
			// produces a toast, because the sale already exists on the server.
			bool enviada = false;
			try
			{
				act.ShowProgressDialog("Enviando a Rifa", true);
				var Resp = await Contexto.Ctx.RestClient.Post<BelroVan.Pcl.Dto.EmitirRifaReq, BelroVan.Pcl.Dto.EmitirRifaResp>("api/v1/root/aposta/emitir/rifa", Req);
				// A non-empty adjusted selection means the server did not take the sale as sent.
				// The listed numbers are removed from the current selection, the server message is
				// shown, and nothing is saved.
				if (Resp.SelecaoAjustada != null && Resp.SelecaoAjustada.Count > 0)
				{
					act.HideProgressDialog();
					xcurrentadpselecionados.RemoverNumerosGeral(Resp.SelecaoAjustada);
					GDialog.ShowOptions(Resp.MensagemServidor,
						"ALERTA", "OK", () =>
						 {
						 }, "", null, "", null, 0);
					return;
				}
				enviada = true;
				// The log is non-empty only if an earlier attempt for this sale failed, so a
				// first-try success sends no logs.
				if (logsenvio.Count > 0)
				{
					logsenvio.Add("Resposta do servidor agora chegou no tablet ok");
					EnviarLogsEnvio(Req, Resp);
				}

				// The saved response, document type and hash are what later reprints and the next
				// duplicate check rely on.
				Contexto.Ctx.ConfigApp.Save("ultimarfresp", Utils.SerializeToString(Resp, Formatting.None), true);
				Contexto.Ctx.SaveTpUltDoc("rf");
				Contexto.Ctx.ConfigApp.Save("hashultimarf", hashaposta, true);

				var localizador = "Localizador:" + Utils.GetMascaraLocalizador(Resp.Localizador);
				GToast.Show("Aposta: " + localizador + System.Environment.NewLine + "Sld Disp:" + Resp.SaldoLimite.ToString("n2"));

				// Always true once any dialog has been shown. The sent numbers are removed from
				// the current selection and the dialog is closed.
				if (lastgdbilhetes != null)
				{
					xcurrentadpselecionados.RemoverNumerosGeral(Req.Selecao);
					lastgdbilhetes.Dismiss();
				}

				ResetAposta(seladp);
				await DirecionarSlip(act, Resp);
				Aposta.TratarRetornoProcessamento(Resp);
			}
			catch (Exception ex)
			{
				if (enviada)
				{
					act.HideProgressDialog();
					GToast.Show(ex, "Aposta registrada no servidor", true);
					return;
				}

				// Appended before the retry prompt, so a retry that then succeeds sends this note
				// along with the confirmation entry.
				logsenvio.Add("Houve um erro enviando a aposta para os nosso servidores." + ex.Message + " " + ex.StackTrace.ToString());
				act.HideProgressDialog();
				// Repetir re-posts the same Req object, keeping the same Nsu2 and hash. Desistir
				// flushes the log with no bet id and clears the selection.
				GDialog.ShowOptions(Contexto.TopActivity, "Houve um erro enviando a aposta para os nosso servidores." + System.Environment.NewLine + System.Environment.NewLine + ex.Message, "Atenção!!!", "Repetir", async () =>
				 {
					 await EnviarRequisicaoCore(act, seladp, cfgconf, Req, hashaposta, apostaigualautorizada);

				 }, "Desistir\nExcluir Jogo", () =>
				  {
					  if (logsenvio.Count > 0)
					  {
						  logsenvio.Add("Usuario desistiu de enviar aposta ao servidor[cancnsu:ok]");
						  EnviarLogsEnvio(Req, null);
					  }
					  ResetAposta(seladp);
				  }, "", null, 0, 0);
			}

		}
		/// <summary>
		/// Routes the slip by destination: print, share an image or share a link. Any other
		/// destination does nothing. The called helpers are always given an empty reason.
		/// </summary>
		public static async Task DirecionarSlip(GActivity act, BelroVan.Pcl.Dto.EmitirRifaResp rs, bool reimprimindo = false, string motivo = "")
		{
			if (rs.DestinoSlip == ENDestinoSlip.Impressao)
			{
				await Imprimir(act, rs.ApostaId, rs.Slip, reimprimindo, "");
			}
			else
			if (rs.DestinoSlip == ENDestinoSlip.CompartilhamentoImagem)
			{
				await CompartilharImagem(act, rs, reimprimindo, "");
			}
			else
			if (rs.DestinoSlip == ENDestinoSlip.CompartilhamentoLink)
			{
				await Aposta.CompartilharLinkx(act, new List<long> { rs.ApostaId }, "Rifa\n" + rs.UrlConsulta + "\n\n", reimprimindo, "");
			}
		}
		private static async Task CompartilharImagem(GActivity act, BelroVan.Pcl.Dto.EmitirRifaResp rs, bool reimprimindo, string motivo)
		{
			// The log label is fixed at entry. A retry passes reimprimindo=true, so retries are
			// logged as "Recompartilhamento".
			var tt = (reimprimindo ? "Recompartilhamento" : "Compartilhamento") + (motivo == "" ? "" : " [mot:" + motivo + "]");
			try
			{
				GToast.Show("Baixando imagens...");
				Aposta.EnviarLog(rs, tt + " [selecionou compartilhar imagem]", "");
				var urls = new Dictionary<string, string>();
				// Maps the bet id to the server resource path of its PNG image, which
				// Utils.ShareImagesx downloads and shares.
				urls.Add(rs.ApostaId.ToString(), string.Format("api/v1/resources/apostas/{0}/png", rs.ApostaId));
				await Utils.ShareImagesx(act, urls, "Apostas");
				Aposta.EnviarLog(rs, tt + " [fin:ok]", "");
				act.HideProgressDialog();
			}
			catch (Exception ex)
			{
				Aposta.EnviarLog(rs, tt + " [err:erro compartilhando]", "");
				act.HideProgressDialog();
				Utils.Nada(ex);
				// Repetir shows progress and calls this method again recursively; Desistir only
				// logs the give-up.
				GDialog.ShowOptions(act, "Erro Compartilhando Aposta", "Lumo Jogos", "Repetir", async () =>
				{
					act.ShowProgressDialog("Compartilhando a Aposta", true);
					await CompartilharImagem(act, rs, true, motivo);
				}, "Desistir", () =>
				{
					Aposta.EnviarLog(rs, tt + " [fin:desistiu]", "");
				});
			}
		}
		private static void ResetAposta(EmitirRifaNumerosAdpOutras seladp)
		{
			// Only the selection is cleared; the available-numbers adapter is left as it is.
			seladp.Clear();
		}
		private static async Task Imprimir(GActivity act, long id, Slip s, bool reimprimindo, string motivo)
		{
			// As with sharing, a retry recurses with reimprimindo=true, so both the label and the
			// printer call mark it as a reprint.
			var tt = (reimprimindo ? "Reimpressão" : "Impressão") + (motivo == "" ? "" : " [mot:" + motivo + "]");
			try
			{
				GToast.Show("Imprimindo...");
				await GPrinter.Criar("").Imprimir(s.Script, false, reimprimindo);
				Aposta.EnviarLog(id, tt + " [fin:ok]", "");
				act.HideProgressDialog();
			}
			catch (Exception ex)
			{
				Aposta.EnviarLog(id, tt + " [err:erro imp]", "");
				act.HideProgressDialog();
				Utils.Nada(ex);
				GDialog.ShowOptions(act, "Erro Imprimindo", "Lumo Jogos", "Repetir", async () =>
				{
					act.ShowProgressDialog("Imprimindo a Rifa", true);
					await Imprimir(act, id, s, true, motivo);
				}, "Desistir", () =>
				{
					Aposta.EnviarLog(id, tt + " [fin:desistiu]", "");
				});
			}
		}
	}
}
