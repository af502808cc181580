/*
 * Runs the Bolão de Dezena (ticket numbers) betting dialog: it shows the dialog, collects the
 * chosen numbers, confirms them, sends the bet and routes the receipt. Show must run first,
 * because it fills the static view fields, the adapter and the Bolao and Act references that every
 * other method reads. Tapping finalize leads to SolicitarConfirmacaox, then EnviarRequisicao,
 * which builds the request and runs the duplicate checks, then EnviarRequisicaoCore, which posts
 * it and, on success, hands off to DirecionarSlip. Only one dialog exists at a time. Failure notes
 * gathered in logsenvio across send retries are flushed to the server once an attempt ends.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Android.App;
using Android.OS;
using Android.Widget;
using BelroVan.Pcl.Dto;
using Android.Util;
using System.Threading.Tasks;
using Android.Content;
using Android.Views;
using Android.Graphics;
using Newtonsoft.Json;
using Android.Content.PM;

namespace com.obvovio.droid.agent
{       
    public class BolaoDezena
    {
		/// <summary>
		/// The most recent dialog. Show dismisses it before building a new one, and ResetAposta
		/// closes it after a successful send or when the user gives up.
		/// </summary>
		private static GDialog lastgdbilhetes = null;
		private static ImageView ivfinalizar = null;
		private static ImageView ivexcluir = null;
		private static ImageView ivrecuperar = null;
		private static LinearLayout llcliente = null;
		public static TextView tvcliente = null;
		private static TextView tvvalorapagar = null;
		private static LinearLayout llsurpresinha = null;
		private static TextView tvvalorpremio = null;
		private static TextView tvselecao = null;
		private static GridView gvdezenas = null;

		public static BolaoDezenaWorkForceAux Bolao;
		private static EmitirBolaoDezenaDezenasAdp dzadp = null;

		public static EmitirBolaoDezenaAct Act;
		/// <summary>
		/// Failure notes for the current send. EnviarRequisicao clears them for each new bet, but
		/// retries through EnviarRequisicaoCore keep them, so notes pile up until a later attempt
		/// succeeds or the user gives up.
		/// </summary>
		private static List<string> logsenvio = new List<string>();
		/// <summary>
		/// Reference loaded by Recuperar. A request whose reference equals it skips the server
		/// check for an existing reference.
		/// </summary>
		private static string referenciarecuperada = "";
		public BolaoDezena()
        {        
        }

		/// <summary>
		/// Replaces the static state with a fresh screen. Handlers capture the static adapter
		/// field, so they act on whichever adapter is current.
		/// </summary>
		public static void Show(EmitirBolaoDezenaAct act, BolaoDezenaWorkForceAux bolao)
        {
			var parte = "a";
			try
			{
				Act = act;
				Bolao = bolao;

				// Dismiss errors are swallowed, so a stale or already closed dialog cannot stop
				// the new one from opening.
				if (lastgdbilhetes != null)
				{
					try
					{
						lastgdbilhetes.Dismiss();
					}
					catch (Exception) { }
				}

				parte = "b";
				GDialog gdbilhetes = new GDialog(act);
				lastgdbilhetes = gdbilhetes;

				var view = act.LayoutInflater.Inflate(Resource.Layout.bolao_dezena, null);

				llcliente = view.FindViewById<LinearLayout>(Resource.Id.llcliente);
				tvcliente = view.FindViewById<TextView>(Resource.Id.tvcliente);
				tvcliente.Text = "";

				tvvalorapagar = view.FindViewById<TextView>(Resource.Id.tvvalorapagar);
				llsurpresinha = view.FindViewById<LinearLayout>(Resource.Id.llsurpresinha);
				tvvalorpremio = view.FindViewById<TextView>(Resource.Id.tvvalorpremio);
				ivfinalizar = view.FindViewById<ImageView>(Resource.Id.ivfinalizar);
				ivexcluir = view.FindViewById<ImageView>(Resource.Id.ivexcluir);
				ivrecuperar = view.FindViewById<ImageView>(Resource.Id.ivrecuperar);

				tvselecao = view.FindViewById<TextView>(Resource.Id.tvselecao);

				gvdezenas = view.FindViewById<GridView>(Resource.Id.gvdezenas);

				parte = "c";
				// A tap on the dialog body finalizes only while the finalize icon is visible,
				// which Calcular allows only once the full count of numbers is chosen.
				view.Click += (s, e) =>
				{
					if (ivfinalizar.Visibility == ViewStates.Visible)
					{
						ivfinalizar.PerformClick();
					}
				};

				tvvalorapagar.Click += async (s, e) =>
				{
					await ShowDetalhes(bolao.Bi, act);
				};

				tvvalorpremio.Click += async (s, e) =>
				{
					await ShowDetalhes(bolao.Bi, act);
				};

				llcliente.Click += (s, e) =>
				{
					Utils.InformarCliente((x) =>
					{
						tvcliente.Text = x;
					}, act, tvcliente.Text);
				};

				ivexcluir.Click += (s, e) =>
				{
					dzadp.Clear();
				};

				llsurpresinha.Click += (s, e) =>
				{
					dzadp.GerarAleatorio();
				};
				ivfinalizar.Click += (s, e) =>
                {
					try
					{
						SolicitarConfirmacaox();
					}
					catch (Exception ex)
					{
						GDialog.ShowErrorx(ex, "Falha Enviando Bolao de Dezena");
					}
				};

				ivrecuperar.Click += (s, e) =>
				{
					Aposta.RecuperarAposta(act, TipoAposta.ENTipo.BD, tvcliente.Text);
				};

				parte = "d";
				// The adapter must exist before Calcular, which reads its selection count.
				dzadp = new EmitirBolaoDezenaDezenasAdp();
				gvdezenas.Adapter = dzadp;

				parte = "e";
				Calcular();

				parte = "f";
				gdbilhetes.SetContentView(view);
				gdbilhetes.SetCanceledOnTouchOutside(true); 
				gdbilhetes.Show(GravityFlags.Center, -1, -1, Utils.PxWidthTelax(96), Utils.PxHeightTela(94M));
			}
			catch (Exception t)
			{
				GDialog.ShowErrorx(t, "Erro");
			}
		}

		/// <summary>
		/// Refreshes the amounts, the icons and the status text from the current selection. For
		/// example, with a required count of 10 and 7 chosen, delete shows, finalize hides and the
		/// text ends in "07". Group and decimal separators follow the current culture.
		/// </summary>
		public static void Calcular()
		{
			tvvalorapagar.Text = Bolao.VlB.ToString("#,##0.00");
			tvvalorpremio.Text = Bolao.VlP.ToString("#,##0.00");

			ivexcluir.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(dzadp.Selecionados.Count > 0);
			ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(dzadp.Selecionados.Count == Bolao.QtD);

			if (dzadp.Selecionados.Count == 0)
			{
				tvselecao.Text = "Nenhuma dezena selecionada";
				return;
			}

			if (dzadp.Selecionados.Count == Bolao.QtD)
			{
				tvselecao.Text = "Dezenas Selecionadas: " + (dzadp.Selecionados.Count).ToString("00");
				return;
			}

			tvselecao.Text = "Dezenas Selecionadas: " + (dzadp.Selecionados.Count).ToString("00");
		}

		/// <summary>
		/// Shows a progress dialog while fetching the detail lines for bet id rid, and hides it on
		/// both the success path and the error path before showing the popup or the error.
		/// </summary>
		private static async Task ShowDetalhes(long rid, GActivity act)
		{
			try
			{
				if (Contexto.TopActivity != null)
				{
					Contexto.TopActivity.ShowProgressDialog("Carregando Detalhes do Bolão de Dezena");
				}

				var detalhes = await Contexto.Ctx.RestClient.Get<List<string>>($"api/v1/root/BolaoDezena/detalhes/{rid}");

				if (Contexto.TopActivity != null)
				{
					Contexto.TopActivity.HideProgressDialog();
				}

				Utils.ShowPopup(act, "Detalhes do Bolão de Dezena", detalhes);
			}
			catch (Exception ex)
			{
				if (Contexto.TopActivity != null)
				{
					Contexto.TopActivity.HideProgressDialog();
				}

				GDialog.ShowErrorx(ex, "Erro Buscando Detalhes do Bolao de Dezena");
			}
		}

		/// <summary>
		/// Builds the confirmation text. The numbers are sorted by string comparison and joined
		/// with "-", so the selection {"15","03","42"} becomes "03-15-42". A confirmed choice
		/// continues in EnviarRequisicao.
		/// </summary>
		public static void SolicitarConfirmacaox()
		{
			string msg = "Valor do Bilhete: " + Bolao.VlB.ToString("#,##0.00");

			msg += Environment.NewLine + "Qtd de Números: " + dzadp.Selecionados.Count.ToString("##0");
			msg += Environment.NewLine + "Dezenas: ";

			var selecao = "";
			foreach (var d in dzadp.Selecionados.OrderBy(x => x))
			{
				if (selecao == "")
				{
					selecao += d;
				}
				else
                {
					selecao += "-" + d;
				}
			}
			msg += selecao;

			Aposta.SolicitarConfirmacaox(TipoAposta.ENTipo.BD, Act, msg, 0, 0, async (c) =>
			{
				await EnviarRequisicao(c);
			}, "");
		}

		/// <summary>
		/// Validates the printer and the connection, then fills the request from the session, the
		/// screen and the selection. A failure before posting hides the progress dialog, clears the
		/// busy flag and shows the error.
		/// </summary>
		public static async Task EnviarRequisicao(ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada = false)
        {
			try
			{
				var jackpot = 0M;
				if (cfgconf.GetCustoServicos() > 0)
                {
					jackpot = cfgconf.GetCustoServicos();
					Calcular();
				}

				var Req = new EmitirBolaoDezenaReq();
				Req.Origem = BelroVan.Pcl.Dto.Aposta.ENOrigem.EMISSOR;

				// The printer is tested only when the receipt will be printed; other destinations
				// send no printer model.
				if (cfgconf.DestinoSlip == BelroVan.Pcl.Dto.Aposta.ENDestinoSlip.Impressao)
				{
					GToast.Show("Testando Impressora...");
					await GPrinter.Criar().TesteConexaoz();
                    Req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
                }
				else
				{
					Req.ModeloImpressora = Impressora.ENModelo.Nenhuma;
				}

				GToast.Show("Testando Internet...");
				if (!Utils.isOnline())
				{
					throw new Exception("Internet Disponível?");
				}
			

				Req.Localizacao = Utils.CriarLocalizacao();
				Req.ClienteId = 0;
				Req.AgenciaId = Contexto.Ctx.AuthResp.ConfigsAgente.Agencia.AgenciaId;
				Req.AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
				Req.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
				Req.Observacao = "";
				Req.ModoOperacao = Contexto.Ctx.ModoOperacao;
				Req.TipoApostaId = TipoAposta.ENTipo.BD;

				Req.DestinoSlip = cfgconf.DestinoSlip;
				Req.Referencia = tvcliente.Text;
				Req.VlRecebido = Bolao.VlB;
				Req.FinalizadoraId = Finalizadora.FinalizadoraIdEspecie;
				Req.QtJogo = dzadp.Selecionados.Count();
				Req.VlApostaBruta = Req.VlRecebido;
				Req.VlComissaoColocacao = 0M;
				Req.VlRepasse = 0M;
				// The pass-through amount is zero, so the net value equals the gross value, which
				// is the ticket price.
				Req.VlApostaLiquida = Req.VlApostaBruta - Req.VlRepasse;
				Req.VlPremioMaximo = 0M;
				Req.TxPremioCotado = 0M;
				Req.VlPremioCotado = 0M;


				Req.BolaoDezenaId = Bolao.Bi;
				Req.Selecao = new List<string>();

                foreach (var d in dzadp.Selecionados.OrderBy(x => x).ToList())
                {
					Req.Selecao.Add(d);
                }

				Req.Telefone = cfgconf.NumeroTelefone;
				Req.Processamento = cfgconf.GetProcessamento();
				Req.VersaoJogo = "1";

				// A reference containing "..." is checked on the server unless it came from
				// Recuperar, and an existing one stops the send.
				if (Req.Referencia.Contains("...") && referenciarecuperada != Req.Referencia)
				{
					var existe = await Aposta.ReferenciaExiste(Req.Referencia, TipoAposta.ENTipo.BD);
					if (existe)
					{
						throw new Exception("Cliente...Perfil Já Existe!!!");
					}
				}

				// The hash is computed before Nsu2 is set and before the duplicate marker is
				// appended. It is compared with the hash saved after the last successful send.
				var hashaposta = Req.GetMD5DuplicidadeHash();
				if (Contexto.Ctx.ConfigApp.Load("hashultimabd", "", true) == hashaposta)
				{
					if (apostaigualautorizada)
					{
						Req.Processamento += "#igualaut#";
					}
					else
                    {
						// An identical bet is not sent yet. Confirming re-enters this method with
						// apostaigualautorizada true, which tags Processamento and continues,
						// while declining does nothing.
						Aposta.SolicitarConfirmacaoApostaIgual(Contexto.TopActivity, async (int s) =>
						{
							await EnviarRequisicao(cfgconf, true);
						}, async (int s) =>
						{
							// ok desistiu somente
						});
						return;

					}
				}

				if (Contexto.Ctx.ModoOperacao == ENModoOperacao.Treinamento)
				{
					GToast.Show("Aposta Em MODO TREINAMENTO", false);
				}

				// The last-document type is blanked before sending and set to "bd" only after the
				// server responds.
				Contexto.Ctx.SaveTpUltDoc("");
				Req.Nsu2 = Contexto.Ctx.GetNsuNow();
				logsenvio.Clear();
				await EnviarRequisicaoCore(cfgconf, apostaigualautorizada, hashaposta, Req);
			}
			catch (Exception ex)
			{

				Act.HideProgressDialog();
				Aposta.Ocupado = false;
				GDialog.ShowErrorx(Act, ex, "Falha Enviando a Aposta");
			}
		}

		private static void EnviarLogsEnvio(EmitirBolaoDezenaReq Req, EmitirBolaoDezenaResp resp)
        {
			for (int i = logsenvio.Count - 1; i >= 0; i--)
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
		/// Posts the request. The flag enviada marks that the server accepted it, so errors raised
		/// after that point are not offered a resend.
		/// </summary>
		public static async Task EnviarRequisicaoCore(ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada, string hashaposta, EmitirBolaoDezenaReq Req)
		{
			Act.ShowProgressDialog("Enviando o Bolão de Dezena");

			bool enviada = false;
			try
			{
				var Resp = await Contexto.Ctx.RestClient.Post<EmitirBolaoDezenaReq, EmitirBolaoDezenaResp>(
						  "api/v1/root/aposta/emitir/BolaoDezena", Req, true,
						  null, RestClient.ENCompress.Default);
				enviada = true;
				Aposta.Ocupado = false;

				// The list is non-empty only if an earlier attempt failed, so the logs go out only
				// after a retry succeeds.
				if (logsenvio.Count > 0)
				{
					logsenvio.Add("Resposta do servidor agora chegou no tablet ok");
					EnviarLogsEnvio(Req, Resp);
				}

				// For an authorized duplicate, both the new bet and the one stored in
				// "ultimabdresp" get a log entry. Failures here are only shown as a toast.
				if (apostaigualautorizada)
				{
					try
					{
						Aposta.EnviarLog(Resp.ApostaId, $"Aposta igual a anterior confirmada p/agente [igualant:sim]", "");
						var atras = Utils.DeserializeFromString<EmitirBolaoDezenaResp>(Contexto.Ctx.ConfigApp.Load("ultimabdresp"));
						Aposta.EnviarLog(atras.ApostaId, $"Aposta igual a posterior confirmada p/agente [igualpost:sim]", "");
					}
					catch (Exception ex3)
					{
						GToast.Show(ex3, "Logando Igual Autorizada", true, true);
					}

				}

				// The response and hash are saved so that the next identical bet triggers the
				// duplicate prompt.
				Contexto.Ctx.ConfigApp.Save("ultimabdresp", Utils.SerializeToString(Resp));
				Contexto.Ctx.SaveTpUltDoc("bd");
				Contexto.Ctx.ConfigApp.Save("hashultimabd", hashaposta);

				var localizador = "Localizador:" + Resp.Localizador.GetMascaraLocalizador();
				GToast.Show($"Aposta: {localizador}" + Environment.NewLine + $"Sld Disp:{Resp.SaldoLimite.ToString("n2")}", true);
				ResetAposta();

				await DirecionarSlip(Act, Resp, false, "");

				Act.HideProgressDialog();
				Aposta.TratarRetornoProcessamento(Resp);
			}
			catch (Exception ex)
			{
				// The bet already exists on the server, so only a notice is shown and no resend is
				// offered.
				if (enviada)
				{
					Act.HideProgressDialog();
					Aposta.Ocupado = false;
					GToast.Show(ex, "Aposta registrada no servidor", true);
					return;
				}

				logsenvio.Add("Houve um erro enviando a aposta para os nosso servidores." + ex.Message + " " + ex.StackTrace);
				Act.HideProgressDialog();
				Aposta.Ocupado = false;
				// Repetir resends the same request object, with the same Nsu2 and hash. Desistir
				// flushes the notes with bet id 0 and closes the dialog.
				GDialog.ShowOptions(Act, $"Houve um erro enviando a aposta para os nosso servidores.{Environment.NewLine}{Environment.NewLine}" + ex.Message, "Atenção!!!", "Repetir", async () =>
				{
					await EnviarRequisicaoCore(cfgconf, apostaigualautorizada, hashaposta, Req);
				}, "Desistir\nExcluir Jogo", () =>
				{
					if (logsenvio.Count > 0)
					{
						logsenvio.Add("Usuario desistiu de enviar aposta ao servidor[cancnsu:ok]");
						EnviarLogsEnvio(Req, null);
					}

					ResetAposta();

				}, "", null);
			}
		}

		/// <summary>
		/// Only closes the dialog; the static view and adapter fields keep pointing at it until
		/// Show runs again.
		/// </summary>
		private static void ResetAposta()
        {
			if (lastgdbilhetes != null)
			{
				lastgdbilhetes.Dismiss();
			}
		}

		/// <summary>
		/// Sends the receipt to the printer, an image share or a link share, according to the
		/// destination in the response. Any other destination does nothing.
		/// </summary>
		public static async Task DirecionarSlip(GActivity act, EmitirBolaoDezenaResp rs, bool reimprimindo, string motivo)
		{
			if (rs.DestinoSlip == BelroVan.Pcl.Dto.Aposta.ENDestinoSlip.Impressao)
			{
				await Imprimir(act, rs.ApostaId, rs.Slip, reimprimindo, "");
			}
			else if (rs.DestinoSlip == BelroVan.Pcl.Dto.Aposta.ENDestinoSlip.CompartilhamentoImagem)
			{
				await CompartilharImagem(act, rs, reimprimindo, "");
			}
			else if (rs.DestinoSlip == BelroVan.Pcl.Dto.Aposta.ENDestinoSlip.CompartilhamentoLink)
			{
				var apostas = new List<long>
				{
					rs.ApostaId
				};
				await Aposta.CompartilharLinkx(act, apostas, "Bolão de Dezena\n" + rs.UrlConsulta + "\n\n", reimprimindo, "");
			}
		}

		private static async Task CompartilharImagem(GActivity act, EmitirBolaoDezenaResp rs, bool reimprimindo, string motivo)
		{
			// For example, a first share with an empty motivo logs "Compartilhamento", and with
			// motivo "x" it logs "Compartilhamento [mot:x]".
			var log = (!reimprimindo ? "Compartilhamento" : "Recompartilhamento") + (motivo == "" ? "" : " [mot:" + motivo + "]");

			try
			{
				
				GToast.Show("Baixando imagens...");

				Aposta.EnviarLog(rs.ApostaId, log + " [selecionou compartilhar imagem]");

				Dictionary<string, string> ops = new Dictionary<string, string>();
				// The single entry maps the bet id to the server path of that bet's image.
				ops.Add(rs.ApostaId.ToString(), $"api/v1/resources/apostas/{rs.ApostaId}/png");
				await Utils.ShareImagesx(act, ops, "Apostas");

				Aposta.EnviarLog(rs.ApostaId, log + " [fin:ok]");
				act.HideProgressDialog();
			}
			catch (Exception e)
			{
				Aposta.EnviarLog(rs.ApostaId, log + " [err:erro compartilhando]");
				act.HideProgressDialog();
				e.Nada();
				GDialog.ShowOptions(act, "Erro Compartilhando Aposta", "Sorte Nova", "Repetir", async () =>
				{
					act.ShowProgressDialog("Compartilhando a Aposta");
					// A retry re-enters with reimprimindo true, so its logs start with
					// "Recompartilhamento".
					await CompartilharImagem(act, rs, true, motivo);
				}, "Desistir", () =>
				{
					Aposta.EnviarLog(rs.ApostaId, log + " [fin:desistiu]");
				}, "", null);

			}
		}

		/// <summary>
		/// Prints the slip script and logs the result. Failures offer a retry, which re-enters with
		/// reimprimindo true and so logs "Reimpressão", or a give-up, which is logged as well.
		/// </summary>
		private static async Task Imprimir(GActivity act, long id, Slip s, bool reimprimindo, string motivo)
		{
			var log = (reimprimindo ? "Reimpressão" : "Impressão") + (motivo == "" ? "" : " [mot:" + motivo + "]");
			try
			{
				GToast.Show("Imprimindo...");
				Aposta.EnviarLog(id, "Imprimindo Bolão de Dezena");
				await GPrinter.Criar().Imprimir(s.Script, false, reimprimindo);
				Aposta.EnviarLog(id, log + " [fin:ok]");
				act.HideProgressDialog();
			}
			catch (Exception ex)
			{
				Aposta.EnviarLog(id, log + " [err:erro imp]");
				act.HideProgressDialog();
				ex.Nada();
				GDialog.ShowOptions(act, "Erro Imprimindo", "Sorte Nova", "Repetir", async () =>
				{
					act.ShowProgressDialog("Imprimindo o Bolao de Dezena");
					await Imprimir(act, id, s, true, motivo);
				}, "Desistir", () =>
				{
					Aposta.EnviarLog(id, log + " [fin:desistiu]");
				}, "", null);
			}
		}

		/// <summary>
		/// Loads a recovered bet into the open screen, so Show must have run. A non-empty reference
		/// is both shown and remembered, which lets EnviarRequisicao skip the existence check for
		/// it. The selection is cleared and then rebuilt number by number.
		/// </summary>
		public static void Recuperar(RecuperarApostaReq r, RecuperarApostaRespDetalhe d)
        {
			if (r.Referencia != "")
			{
				tvcliente.Text = r.Referencia;
				referenciarecuperada = r.Referencia;
			}

			dzadp.Clear();
			foreach (var dz in d.BolaoDezena.Selecao)
			{
				dzadp.SelecionarDezena(dz);
			}
		}

	}

	/// <summary>
	/// Adds no members. It is the type held in Bolao and passed to Show.
	/// </summary>
	public class BolaoDezenaWorkForceAux : BolaoDezenaWorkForce
    {
		
	}

}
