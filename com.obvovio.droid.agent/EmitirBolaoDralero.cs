/*
 * Keeps one Bolão ticket for EmitirBolaoDraleroAct: a list of number sets, a list of favourites
 * and the chosen draws. The selection methods edit the last set, then call NotificarAdapters and
 * Calcular, and Calcular redraws the activity through AtualizarUi. A send runs
 * SolicitarConfirmacaox, then EnviarRequisicao, which builds, validates and checks the request for
 * a repeat, then EnviarRequisicaoCore, which posts it, stores the response and offers a retry,
 * then DirecionarSlip. The shared Aposta.Ocupado flag is reset to false on the success, repeat and
 * failure exits of the send methods.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using BelroVan.Pcl.Dto;
using static BelroVan.Pcl.Dto.Aposta;
using static BelroVan.Pcl.Dto.Impressora;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// The Bolão ticket of EmitirBolaoDraleroAct: sets of QtDezenas numbers from 00 to 99 (a number
	/// may repeat), a fixed stake per set from the agent's table, sent for the selected draws.
	/// </summary>
	public class EmitirBolaoDralero
	{
		/// <summary>
		/// Owning activity; its text views, grids and adapters are written directly by this class.
		/// </summary>
		EmitirBolaoDraleroAct Act;
		/// <summary>
		/// Reference of a recovered bet; a "..." reference equal to it skips the existence check
		/// when sending.
		/// </summary>
		string referenciarecuperada = "";
		/// <summary>
		/// Messages gathered after a failed post; they are sent only when a later attempt gets a
		/// response or the user gives up.
		/// </summary>
		List<string> logsenvio = new List<string>();

		/// <summary>
		/// One list per bet set; the last one is the set being edited, and the constructor and
		/// Recuperar leave at least one.
		/// </summary>
		public List<List<int>> Dezenasx = new List<List<int>>();
		/// <summary>
		/// Favourites are copied to the start of each surprise set built by GerarAleatorio.
		/// </summary>
		public List<int> Preferidas = new List<int>();
		public List<ExtracaoWorkForceAux> Extracoes = new List<ExtracaoWorkForceAux>();

		/// <summary>
		/// Filled by Calcular only while an agent is logged in; VlRepasse is set from the service
		/// cost during the send.
		/// </summary>
		public int QtJogo;
		public decimal VlApostaBruta;
		public decimal VlComissaoColocacao;
		public decimal VlRepasse;
		public decimal VlApostaLiquida;
		public decimal VlAPagar;

		public EmitirBolaoDralero(EmitirBolaoDraleroAct act)
		{
			Act = act;
			// The adapters read the ticket through the activity, so it is this one from the start.
			Act.Aposta = this;
			Act.tvcliente.Text = "";
			// The ticket starts with one empty set, so Last() is valid from the start.
			Dezenasx.Add(new List<int>());
			// The draw grid offers no selection, so the ticket goes to the next open draw.
			Extracoes.Add(Contexto.Ctx.ExtracoesBolaoDralero[0]);
			Act.ExtracoesAdp.NotifyDataSetChanged();
			Act.SurpresinhasAdp.NotifyDataSetChanged();
			Act.ApostasAdp.NotifyDataSetChanged();
			Calcular();
		}

		/// <summary>
		/// Read from the agent's table on each access, not cached.
		/// </summary>
		int QtDezenas
		{
			get { return Contexto.Ctx.PadraoAgenteLogado.TabelaBolaoDralero.QtDezenas; }
		}

		public void Recuperar(RecuperarApostaReq r, RecuperarApostaRespDetalhe d)
		{
			// A blank reference keeps whatever text the client field already has.
			if (r.Referencia != "")
			{
				Act.tvcliente.Text = r.Referencia;
				referenciarecuperada = r.Referencia;
			}
			Preferidas.Clear();
			Dezenasx.Clear();
			foreach (var sel in d.BolaoDralero.Selecoes)
			{
				// Longer recovered selections are cut to QtDezenas; shorter ones are kept as they
				// are.
				Dezenasx.Add(sel.Take(QtDezenas).ToList());
			}
			// Keeps one set in the list, since the selection methods call Last().
			if (Dezenasx.Count == 0)
				Dezenasx.Add(new List<int>());
			NotificarAdapters();
			Calcular();
		}

		/// <summary>
		/// Counts copies in the current set; this can be 2, because the double selections add a
		/// number twice.
		/// </summary>
		public int QuantidadeDezena(int d)
		{
			return Dezenasx.Last().Count(x => x == d);
		}

		public bool UltimaDezena(int d)
		{
			// True only when the set is full and d was the last number added.
			return Dezenasx.Last().Count == QtDezenas && Dezenasx.Last().Last() == d;
		}

		public void SelecionarPreferida(int d)
		{
			// Toggles a favourite; a new one is accepted only if it is absent from the current set
			// and that set still has room. No redraw happens here.
			if (Preferidas.Contains(d))
				Preferidas.Remove(d);
			else if (QuantidadeDezena(d) == 0 && Dezenasx.Last().Count < QtDezenas)
				Preferidas.Add(d);
		}

		public void SelecionarDezena(int d)
		{
			// List.Remove drops one copy, so tapping a doubled number once leaves one: [07, 07,
			// 12] becomes [07, 12].
			if (QuantidadeDezena(d) > 0)
				Dezenasx.Last().Remove(d);
			else if (Dezenasx.Last().Count < QtDezenas)
				Dezenasx.Last().Add(d);
			NotificarAdapters();
			Calcular();
		}

		/// <summary>
		/// The long press takes the number twice, as far as the set has room; the favourites follow
		/// the same count, so a surprise set keeps the doubled number.
		/// </summary>
		public void SelecionarPreferidaDouble(int d)
		{
			// The count follows the current set's free room, not the favourites list: with
			// QtDezenas 10 and 9 numbers chosen, Min(2, 1) adds one copy, and a full set adds
			// none.
			Preferidas.AddRange(Enumerable.Repeat(d, Math.Min(2, QtDezenas - Dezenasx.Last().Count)));
		}

		public void SelecionarDezenaDouble(int d)
		{
			// Adds up to two copies without redrawing first; the free room in the set limits the
			// count, as with the favourites.
			Dezenasx.Last().AddRange(Enumerable.Repeat(d, Math.Min(2, QtDezenas - Dezenasx.Last().Count)));
			NotificarAdapters();
			Calcular();
		}

		void GerarAleatorio()
		{
			Dezenasx.Last().Clear();
			// Favourites come first, repeats included. Random numbers are added only if not yet in
			// the set, so each of them appears once.
			Dezenasx.Last().AddRange(Preferidas.Take(QtDezenas));
			while (Dezenasx.Last().Count < QtDezenas)
			{
				// Next(0, 100) yields 0 to 99, matching the two-digit numbers.
				var num = Contexto.Ctx.Rnd.Next(0, 100);
				if (QuantidadeDezena(num) == 0)
					Dezenasx.Last().Add(num);
			}
		}

		public void SetSurpresinhas(int qtd)
		{
			Dezenasx.Clear();
			// Each new set is appended before GerarAleatorio, which fills the list's last set.
			for (int i = 1; i <= qtd; i++)
			{
				Dezenasx.Add(new List<int>());
				GerarAleatorio();
			}
			NotificarAdapters();
			Calcular();
		}

		public bool ContemExtracao(ExtracaoWorkForceAux e)
		{
			// Draws are matched by EI, not by reference.
			return Extracoes.FirstOrDefault(x => x.EI == e.EI) != null;
		}

		void NotificarAdapters()
		{
			Act.DezenasAdp.NotifyDataSetChanged();
			Act.ApostasAdp.NotifyDataSetChanged();
			Act.SurpresinhasAdp.NotifyDataSetChanged();
		}

		/// <summary>
		/// The table has one stake, with its own amount for Saturday draws.
		/// </summary>
		static decimal VlApostaExtracao(ExtracaoWorkForceAux e)
		{
			var tab = Contexto.Ctx.PadraoAgenteLogado.TabelaBolaoDralero;
			// The draw's DL date chooses the Saturday amount.
			return e.DL.DayOfWeek == DayOfWeek.Saturday ? tab.VlApostaSabado : tab.VlAposta;
		}

		public void Calcular()
		{
			try
			{
				if (Contexto.Ctx.HasAgente)
				{
					var p = Contexto.Ctx.PadraoAgenteLogado;
					// One game per set; the number of draws only enters VlAPagar.
					QtJogo = Dezenasx.Count;
					// The stake comes from the first draw. Example: stake 10.00, fixed fee 0.50,
					// rate 5 gives commission 0.50 + 0.50 = 1.00 and, with no transfer, a net of
					// 9.00. With draws of 10.00 and 12.00 and 3 sets, VlAPagar is 22.00 × 3 =
					// 66.00.
					VlApostaBruta = VlApostaExtracao(Extracoes[0]);
					VlComissaoColocacao = p.VlComissaoColocacao + Math.Round(VlApostaBruta * p.TxComissaoColocacao / 100, 2);
					VlApostaLiquida = VlApostaBruta - VlComissaoColocacao - VlRepasse;
					VlAPagar = Extracoes.Sum(x => VlApostaExtracao(x)) * Dezenasx.Count;
				}
				AtualizarUi();
			}
			catch (Exception ex)
			{
				// Errors such as an empty draw list end up as a toast, and the screen is not
				// redrawn.
				GToast.Show(ex.Message, true);
			}
		}

		void AtualizarUi()
		{
			var completa = Dezenasx.Last().Count == QtDezenas;
			Act.tvfaixa.Text = Dezenasx.Last().Count.ToString("00") + "/" + QtDezenas.ToString("00");
			Act.tvvaloraposta.Text = "R$ " + VlApostaBruta.ToString("#,##0.00");
			Act.tvvalorapagar.Text = "R$ " + VlAPagar.ToString("#,##0.00");
			// Delete shows while the set has numbers or several sets exist, and never while a send
			// is busy.
			Act.ivexcluir.Visibility = Utils.ViewStateTrueVisibleFalseInvisible((Dezenasx.Last().Count > 0 || Dezenasx.Count > 1) && !Aposta.Ocupado);
			Act.ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(!Aposta.Ocupado && completa && Contexto.Ctx.HasAgente);
			// A single set uses the number grid; several sets switch to the list of bets.
			Act.gvdezenas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Dezenasx.Count == 1);
			Act.gvapostas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Dezenasx.Count > 1);
		}

		string GetResumo()
		{
			// With several sets the stake is labelled per bet; the bet count is sets times draws,
			// e.g. 3 × 2 = 6.
			var txt = "Valor " + (Dezenasx.Count > 1 ? "p/" : " da") + " Aposta: " + VlApostaBruta.ToString("n2");
			txt += Environment.NewLine + "Qtd Dezenas: " + QtDezenas.ToString("00");
			txt += Environment.NewLine + "Extração: " + string.Join(", ", Extracoes.Select(x => x.DL.ToString("dd/MM HH:mm")));
			if (Dezenasx.Count > 1 || Extracoes.Count > 1)
				txt += Environment.NewLine + "Qtd.Apostas: " + (Dezenasx.Count * Extracoes.Count);
			txt += Environment.NewLine + "VALOR A PAGAR: " + VlAPagar.ToString("#,##0.00") + Environment.NewLine;
			foreach (var dz in Dezenasx)
				txt += Environment.NewLine + "Aposta: " + string.Join(" ", dz.OrderBy(x => x).Select(x => x.ToString("00"))) + Environment.NewLine;
			return txt;
		}

		void Validar(EmitirBolaoDraleroReq r)
		{
			// Checks the built request, not the ticket: a positive stake, at least one draw, and
			// every set with exactly QtDezenas numbers.
			if (r.VlApostaBruta <= 0)
				throw new Exception("Vl Aposta Inválido: " + r.VlApostaBruta.ToString("n2"));
			if (r.Extracoes.Count == 0)
				throw new Exception("Informe ao menos 1 extração.");
			foreach (var dz in r.Selecoes)
			{
				if (dz.Count != QtDezenas)
					throw new Exception($"Qtd Dezenas Inválida !!! Fx:{QtDezenas}+ Dez:{dz.Count}");
			}
		}

		public void SolicitarConfirmacaox(GActivity act)
		{
			// The callback sends with apostaigualautorizada false, so a repeated ticket still asks
			// for confirmation.
			Aposta.SolicitarConfirmacaox(TipoAposta.ENTipo.BN, act, GetResumo(), VlApostaBruta, 0, async (c) =>
			{
				await EnviarRequisicao(act, c, false);
			}, "Enviando a Aposta");
		}

		async Task EnviarRequisicao(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada)
		{
			try
			{
				// Also recalculates when the cost returns to zero after an earlier non-zero
				// transfer.
				if (cfgconf.GetCustoServicos() > 0 || VlRepasse != 0)
				{
					VlRepasse = cfgconf.GetCustoServicos();
					Calcular();
				}
				var Req = new EmitirBolaoDraleroReq();
				if (cfgconf.DestinoSlip == ENDestinoSlip.Impressao)
				{
					GToast.Show("Testando Impressora...", true);
					// The printer is tested first, so no bet is registered whose slip cannot print.
					await GPrinter.Criar("").TesteConexaoz();
					Req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
				}
				else
				{
					Req.ModeloImpressora = ENModelo.IDesconhecida;
				}
				if (!Utils.isOnline())
					throw new Exception("Internet Disponível?");

				Req.Localizacao = Utils.CriarLocalizacao();
				Req.ClienteId = 0;
				Req.AgenciaId = Contexto.Ctx.AuthResp.ConfigsAgente.Agencia.AgenciaId;
				Req.AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
				Req.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
				Req.Observacao = "";
				Req.ModoOperacao = Contexto.Ctx.ModoOperacao;
				Req.TipoApostaId = TipoAposta.ENTipo.BN;
				Req.DestinoSlip = cfgconf.DestinoSlip;
				Req.Referencia = Act.tvcliente.Text;
				Req.VlRecebido = VlApostaBruta;
				Req.FinalizadoraId = Finalizadora.FinalizadoraIdEspecie;
				Req.QtJogo = QtJogo;
				Req.VlApostaBruta = VlApostaBruta;
				Req.VlComissaoColocacao = VlComissaoColocacao;
				Req.VlRepasse = VlRepasse;
				Req.VlApostaLiquida = VlApostaLiquida;
				// Sends sorted copies; the sets in the ticket keep their tap order.
				Req.Selecoes = Dezenasx.Select(d => d.OrderBy(x => x).ToList()).ToList();
				Req.Extracoes = Extracoes.Select(x => x.EI).ToList();
				Req.Telefone = cfgconf.NumeroTelefone;
				Req.Processamento = cfgconf.GetProcessamento();
				Req.VersaoJogo = "1";

				// A "..." reference is checked on the server for an existing client profile unless
				// it is the one just recovered.
				if (Req.Referencia.Contains("...") && referenciarecuperada != Req.Referencia)
				{
					if (await Aposta.ReferenciaExiste(Req.Referencia, TipoAposta.ENTipo.BN))
						throw new Exception("Cliente...Perfil Já Existe!!!");
				}
				Validar(Req);
				// A bet equal to the last one sent needs the agent's confirmation.
				var hashaposta = Req.GetMD5DuplicidadeHash();
				// The stored hash is written only after a successful post, so it describes the
				// last bet that reached the server.
				if (Contexto.Ctx.ConfigApp.Load("hashultimabn", "") == hashaposta)
				{
					if (apostaigualautorizada)
					{
						// Marks the request as a repeat the agent has approved.
						Req.Processamento += "#igualaut#";
					}
					else
					{
						// The busy state is released and this method returns; approving calls it
						// again with the flag true.
						Aposta.Ocupado = false;
						act.HideProgressDialog();
						Aposta.SolicitarConfirmacaoApostaIgual(act, async (c) =>
						{
							await EnviarRequisicao(act, cfgconf, true);
						}, async (c) =>
						{
						});
						return;
					}
				}
				if (Contexto.Ctx.ModoOperacao == ENModoOperacao.Treinamento)
					GToast.Show("Aposta Em MODO TREINAMENTO", false);

				// Cleared before posting and set to "bn" only after a response, so a failed send
				// leaves no pool ticket to reprint.
				Contexto.Ctx.SaveTpUltDoc("");
				// Set once per send; retries reuse this Req and keep the same Nsu2.
				Req.Nsu2 = Contexto.Ctx.GetNsuNow();
				// Logs are cleared for each new send, but not between retries of it.
				logsenvio.Clear();
				await EnviarRequisicaoCore(act, apostaigualautorizada, hashaposta, Req, false);
			}
			catch (Exception ex)
			{
				GDialog.ShowErrorx(act, ex, "Falha Enviando a Aposta");
				act.HideProgressDialog();
				Aposta.Ocupado = false;
				AtualizarUi();
			}
		}

		void EnviarLogsEnvio(EmitirBolaoDraleroReq Req, EmitirBolaoDraleroResp resp)
		{
			// Sends the messages in reverse order; with no response, 0 takes the place of the
			// response.
			for (int i = logsenvio.Count - 1; i >= 0; i--)
			{
				if (resp == null)
					Aposta.EnviarLog(0, logsenvio[i], Req.Nsu2);
				else
					Aposta.EnviarLog(resp, logsenvio[i], Req.Nsu2);
			}
		}

		async Task EnviarRequisicaoCore(GActivity act, bool apostaigualautorizada, string hashaposta, EmitirBolaoDraleroReq Req, bool retry)
		{
			// After the post returns, a later error cannot lead to a retry, so the bet is never
			// posted twice.
			bool enviada = false;
			try
			{
				// The progress dialog closed by the failure path is shown again for the retry.
				if (retry)
					act.ShowProgressDialog("Enviando a Aposta", true);
				// Logs exist only after a failed attempt, so a first-time success sends none.
				if (logsenvio.Count > 0)
					logsenvio.Add("Nova tentativa de envio da aposta para o servidor");
				var Resp = await Contexto.Ctx.RestClient.Post<EmitirBolaoDraleroReq, EmitirBolaoDraleroResp>("api/v1/root/aposta/emitir/BolaoDralero", Req);
				enviada = true;
				Aposta.Ocupado = false;
				if (logsenvio.Count > 0)
				{
					logsenvio.Add("Resposta do servidor agora chegou no tablet ok");
					EnviarLogsEnvio(Req, Resp);
				}
				if (apostaigualautorizada)
				{
					try
					{
						Aposta.EnviarLog(Resp, "Aposta igual a anterior confirmada p/agente [igualant:sim]", "");
						var anterior = Utils.DeserializeFromString<EmitirBolaoDraleroResp>(Contexto.Ctx.ConfigApp.Load("ultimabnresp", ""));
						Aposta.EnviarLog(anterior, "Aposta igual a posterior confirmada p/agente [igualpost:sim]", "");
					}
					catch (Exception exg)
					{
						GToast.Show(exg, "Logando Igual Autorizada");
					}
				}
				// Kept for the reprint of EmitirBolaoDraleroAct.SolicitarReimpressao.
				Contexto.Ctx.ConfigApp.Save("ultimabnresp", Utils.SerializeToString(Resp));
				Contexto.Ctx.SaveTpUltDoc("bn");
				Contexto.Ctx.ConfigApp.Save("hashultimabn", hashaposta);
				var locs = "Localizadores:" + Environment.NewLine;
				foreach (var ar in Resp.Detalhes)
					locs += Utils.GetMascaraLocalizador(ar.Localizador) + Environment.NewLine;
				GToast.Show("Aposta: " + locs + Environment.NewLine + "Sld Disp:" + Resp.SaldoLimite.ToString("n2"), true);
				Act.EmitirAposta();
				await DirecionarSlip(act, Resp, false, "");
				act.HideProgressDialog();
				// Only the first detail's processing result is handled.
				Aposta.TratarRetornoProcessamento(Resp.Detalhes[0]);
			}
			catch (Exception ex)
			{
				// The server already registered the bet, so the error is shown without the retry
				// dialog.
				if (enviada)
				{
					act.HideProgressDialog();
					Aposta.Ocupado = false;
					GToast.Show(ex, "Aposta registrada no servidor", true);
					return;
				}

				logsenvio.Add("Houve um erro enviando a aposta para os nosso servidores." + ex.Message + " " + ex.StackTrace);
				act.HideProgressDialog();
				Aposta.Ocupado = false;
				// Repeating posts the same Req with retry true; giving up sends the logs without a
				// response.
				GDialog.ShowOptions(act, "Houve um erro enviando a aposta para os nosso servidores." + Environment.NewLine + Environment.NewLine + ex.Message, "Atenção!!!",
					"Repetir", async () =>
					{
						await EnviarRequisicaoCore(act, apostaigualautorizada, hashaposta, Req, true);
					}, "Desistir\nExcluir Jogo", () =>
					{
						if (logsenvio.Count > 0)
						{
							logsenvio.Add("Usuario desistiu de enviar aposta ao servidor[cancnsu:ok]");
							EnviarLogsEnvio(Req, null);
						}
						Act.EmitirAposta();
					});
			}
		}

		/// <summary>
		/// Prints each draw's slip, shares their images or their links, as the bet's destination
		/// says; a failure offers to repeat, which goes out as a reprint.
		/// </summary>
		public static async Task DirecionarSlip(GActivity act, EmitirBolaoDraleroResp rs, bool reimprimindo, string motivo)
		{
			// The first detail's destination applies to every draw's slip.
			var destino = rs.Detalhes[0].DestinoSlip;
			if (destino == ENDestinoSlip.CompartilhamentoLink)
			{
				// Link sharing is outside the try, so its errors reach the caller without the
				// retry dialog.
				await Aposta.CompartilharLinkx(act, rs.Detalhes.Select(e => e.ApostaId).ToList(), "Bolão\n" + string.Join("", rs.Detalhes.Select(e => "Extração em " + e.ExtracaoData.ToString("dd/MM HH:mm") + "\n " + e.UrlConsulta + "\n\n")), reimprimindo, motivo);
				return;
			}
			var imprimir = destino == ENDestinoSlip.Impressao;
			// Example: a reprint to the printer with motive "x" gives "Reimpressão [mot:x]".
			var logkey = (imprimir ? (reimprimindo ? "Reimpressão" : "Impressão") : (reimprimindo ? "Recompartilhamento" : "Compartilhamento")) + (motivo == "" ? "" : " [mot:" + motivo + "]");
			try
			{
				if (imprimir)
				{
					GToast.Show("Imprimindo...", true);
					Aposta.EnviarLog(rs, logkey + " [selecionou imprimir]", "");
					foreach (var r in rs.Detalhes)
					{
						// Only the first slip cuts before and only the last one cuts after.
						int corteinicio = r == rs.Detalhes.First() ? -1 : 1;
						int cortefinal = r == rs.Detalhes.Last() ? -1 : 0;
						await GPrinter.Criar("").Imprimir(r.Slip.Script, false, reimprimindo, corteinicio, cortefinal);
					}
				}
				else
				{
					GToast.Show("Baixando imagens...", true);
					Aposta.EnviarLog(rs, logkey + " [selecionou compartilhar imagem]", "");
					// Each image is keyed by its ApostaId and fetched from the bet's png resource
					// path.
					await Utils.ShareImagesx(act, rs.Detalhes.ToDictionary(r => r.ApostaId.ToString(), r => $"api/v1/resources/apostas/{r.ApostaId}/png"), "Apostas");
				}
				Aposta.EnviarLog(rs, logkey + " [fin:ok]", "");
				act.HideProgressDialog();
			}
			catch (Exception ex)
			{
				Aposta.EnviarLog(rs, logkey + (imprimir ? " [err:erro imp]" : " [err:erro compartilhando]"), "");
				act.HideProgressDialog();
				Utils.Nada(ex);
				// Repeating runs as a reprint with the same motive and logs under the reprint key.
				GDialog.ShowOptions(act, imprimir ? "Erro Imprimindo Aposta" : "Erro Compartilhando Aposta", "PLAY bet", "Repetir", async () =>
				{
					act.ShowProgressDialog(imprimir ? "Imprimindo a Aposta" : "Compartilhando a Aposta", true);
					await DirecionarSlip(act, rs, true, motivo);
				}, "Desistir", () =>
				{
					Aposta.EnviarLog(rs, logkey + " [fin:desistiu]", "");
				});
			}
		}
	}
}
