using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Android.App;
using Android.Content;
using BelroVan.Pcl.Dto;
using Newtonsoft.Json.Linq;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// What every product's ticket does the same way: the busy flag while a bet is sent, the
	/// confirmation before sending, the bet logs, sharing links, recovering and consulting bets.
	/// It extends the library's Aposta, so its enums stay reachable by the same name.
	/// </summary>
	public class Aposta : BelroVan.Pcl.Dto.Aposta
	{
		/// <summary>
		/// Set while a bet is being sent; the screens hide finish and delete and ignore new sends.
		/// </summary>
		public static bool Ocupado = false;

		/// <summary>
		/// Sends one line to the bet's log on the server (kept locally when it cannot be sent).
		/// </summary>
		public static void EnviarLog(long apostaid, string log, string nsu = "")
		{
			Contexto.Ctx.LoggerAposta.Enviar(apostaid, log, nsu);
		}

		/// <summary>
		/// Logs the line for every bet id in a response (its details' ApostaId, or its own); a
		/// response without ids, or null, logs under 0.
		/// </summary>
		public static void EnviarLog(object resp, string log, string nsu = "")
		{
			var ids = new List<long>();
			if (resp != null)
			{
				ids = JToken.FromObject(resp).SelectTokens("$..ApostaId").Select(x => (long)x).Distinct().ToList();
			}
			if (ids.Count == 0) ids.Add(0);
			foreach (var id in ids)
			{
				EnviarLog(id, log, nsu);
			}
		}

		/// <summary>
		/// From the given amount on (or always, when it is 0) the agent sees the summary and
		/// chooses where the ticket goes; below it the bet is sent at once to the usual place. The
		/// busy flag is set and the progress shown before enviar runs.
		/// </summary>
		public static void SolicitarConfirmacaox(TipoAposta.ENTipo tipo, GActivity act, string resumo, decimal vlaposta, decimal vlaconfirmar, Func<ConfigConfirmacaoAposta, Task> enviar, string msgenviando = "Enviando a Aposta")
		{
			if (Ocupado) return;
			var p = Contexto.Ctx.PadraoAgenteLogado;
			Func<ENDestinoSlip, Task> enviarpara = async destino =>
			{
				if (Ocupado) return;
				var cfg = new ConfigConfirmacaoAposta();
				cfg.DestinoSlip = destino;
				Ocupado = true;
				act.ShowProgressDialog(msgenviando, true);
				await enviar(cfg);
			};
			var padrao = (p.SlipImpressora || !p.SlipCompartilhar) ? ENDestinoSlip.Impressao : ENDestinoSlip.CompartilhamentoImagem;
			if (vlaconfirmar > 0 && vlaposta < vlaconfirmar)
			{
				enviarpara(padrao);
				return;
			}
			string btimp = (p.SlipImpressora || !p.SlipCompartilhar) ? "IMPRIMIR" : "";
			string btcomp = p.SlipCompartilhar ? "COMPARTILHAR" : "";
			GDialog.ShowOptions(act, resumo, "Confirmar " + TipoAposta.GetNome(tipo), btimp, async () => { await enviarpara(ENDestinoSlip.Impressao); },
				btcomp, async () => { await enviarpara(ENDestinoSlip.CompartilhamentoImagem); }, "CANCELAR", null);
		}

		/// <summary>
		/// The same bet as the last one was about to be sent: the agent says whether it goes again.
		/// </summary>
		public static void SolicitarConfirmacaoApostaIgual(GActivity act, Func<int, Task> sim, Func<int, Task> nao)
		{
			GDialog.ShowOptions(act, "Esta aposta é igual à última enviada." + Environment.NewLine + "Deseja enviar novamente?", "Aposta Igual", "SIM", async () => { await sim(1); }, "NÃO", async () => { await nao(0); });
		}

		/// <summary>
		/// Shows what the server reported while processing the bet, one line per item.
		/// </summary>
		public static void TratarRetornoProcessamento(object resp)
		{
			var rp = resp?.GetType().GetProperty("RetornoProcessamento")?.GetValue(resp) as RetornoProcessamento;
			if (rp == null || rp.Count == 0) return;
			GDialog.ShowMessage(string.Join(Environment.NewLine, rp.Select(x => x.Info + (string.IsNullOrEmpty(x.Valor) ? "" : ": " + x.Valor))), "Processamento da Aposta", "OK");
		}

		private static RecuperarApostaReq CriarRecuperarReq(TipoAposta.ENTipo tipo, long localizador, string referencia)
		{
			var r = new RecuperarApostaReq();
			r.TipoApostaId = (int)tipo;
			r.Localizador = localizador;
			r.Referencia = referencia ?? "";
			r.AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
			return r;
		}

		/// <summary>
		/// True when the agent already has bets of this product under the reference.
		/// </summary>
		public static async Task<bool> ReferenciaExiste(string referencia, TipoAposta.ENTipo tipo)
		{
			var resp = await Contexto.Ctx.RestClient.Post<RecuperarApostaReq, RecuperarApostaResp>("api/v1/root/aposta/recuperar", CriarRecuperarReq(tipo, 0, referencia), true);
			return resp != null && resp.Detalhes != null && resp.Detalhes.Count > 0;
		}

		/// <summary>
		/// Asks for the locator of an earlier bet (or takes the client reference typed on the
		/// screen) and loads it through the Recuperar of its product: the Bolão de Dezena sheet's,
		/// the Bolão screen's, or the screen's ticket's.
		/// </summary>
		public static void RecuperarAposta(GActivity act, TipoAposta.ENTipo tipo, string referencia = "")
		{
			Utils.InformarNumero(async loc =>
			{
				try
				{
					var req = CriarRecuperarReq(tipo, loc == -1 ? 0 : loc, loc == -1 ? referencia : "");
					if (req.Localizador == 0 && req.Referencia == "") throw new Exception("Informe o localizador ou o cliente.");
					act.ShowProgressDialog("Recuperando a Aposta", true);
					var resp = await Contexto.Ctx.RestClient.Post<RecuperarApostaReq, RecuperarApostaResp>("api/v1/root/aposta/recuperar", req, true);
					act.HideProgressDialog();
					if (resp == null || resp.Detalhes == null || resp.Detalhes.Count == 0) throw new Exception("Aposta Não Localizada");
					var d = resp.Detalhes[0];
					switch (tipo)
					{
						case TipoAposta.ENTipo.BD: BolaoDezena.Recuperar(req, d); break;
						case TipoAposta.ENTipo.BO: ((EmitirBolaoAct)act).Recuperar(req, d); break;
						case TipoAposta.ENTipo.BN: ((EmitirBolaoDraleroAct)act).Aposta.Recuperar(req, d); break;
						case TipoAposta.ENTipo.JB: ((EmitirZooAct)act).Aposta.Recuperar(req, d); break;
						case TipoAposta.ENTipo.AE: ((EmitirRalroZaAct)act).Aposta.Recuperar(req, d); break;
						case TipoAposta.ENTipo.S5: ((EmitirSuper5Act)act).Aposta.Recuperar(req, d); break;
						case TipoAposta.ENTipo.SR: ((EmitirSuperRifaAct)act).Aposta.Recuperar(req, d); break;
						case TipoAposta.ENTipo.RC: ((EmitirRifaCentenaAct)act).Aposta.Recuperar(req, d); break;
						case TipoAposta.ENTipo.RD: ((EmitirRifaDezenaAct)act).Aposta.Recuperar(req, d); break;
						case TipoAposta.ENTipo.RG: ((EmitirRifaGrupoAct)act).Aposta.Recuperar(req, d); break;
						case TipoAposta.ENTipo.RM: ((EmitirRifaMilharAct)act).Aposta.Recuperar(req, d); break;
						case TipoAposta.ENTipo.KE: ((EmitirKenoAct)act).Aposta.Recuperar(req, d); break;
						case TipoAposta.ENTipo.LT: ((EmitirLotinhaAct)act).Aposta.Recuperar(req, d); break;
						case TipoAposta.ENTipo.LD: ((EmitirLotinhaZenvivikAct)act).Aposta.Recuperar(req, d); break;
						case TipoAposta.ENTipo.QS: ((EmitirQuinaSorteAct)act).Aposta.Recuperar(req, d); break;
						case TipoAposta.ENTipo.SS: ((EmitirSenaSorteAct)act).Aposta.Recuperar(req, d); break;
						case TipoAposta.ENTipo.S6: ((EmitirSuper6Act)act).Aposta.Recuperar(req, d); break;
						case TipoAposta.ENTipo.SM: ((EmitirSuperManiaAct)act).Aposta.Recuperar(req, d); break;
						default: throw new Exception("Recuperação não disponível nesta tela.");
					}
				}
				catch (Exception ex)
				{
					act.HideProgressDialog();
					GDialog.ShowErrorx(act, ex, "", "Recuperar Aposta", false);
				}
			}, act, "Localizador da Aposta (vazio: cliente " + (referencia ?? "") + ")", 0, -1, -1);
		}

		/// <summary>
		/// Shows a bet found by its locator, as the bet lists show it.
		/// </summary>
		public static void ConsultarAposta(GActivity act)
		{
			Utils.InformarNumero(async loc =>
			{
				if (loc == -1) return;
				try
				{
					act.ShowProgressDialog("Consultando a Aposta", true);
					var a = await Contexto.Ctx.RestClient.Get<ApostaInfo>("api/v1/root/Aposta/info/l/" + loc.ToString() + "/" + Utils.GetNested("#odds#zoo#competicoes#bolao#"), true);
					act.HideProgressDialog();
					Utils.ShowPopup(act, "Consulta de Aposta", GetListDetalhesx(a, new ConfigShowApostaq(true, true, false, true, true, false, true, true)));
				}
				catch (Exception ex)
				{
					act.HideProgressDialog();
					GDialog.ShowErrorx(act, ex, "", "Consultar Aposta", false);
				}
			}, act, "Localizador da Aposta", 0, -1, -1);
		}

		/// <summary>
		/// The bet as lines of text, with the parts the configuration asks for.
		/// </summary>
		public static List<string> GetListDetalhesx(ApostaInfo a, ConfigShowApostaq c)
		{
			var l = new List<string>();
			if (c.ShowId) l.Add("Aposta.......: " + a.ApostaId.ToString());
			if (c.ShowLocalizador) l.Add("Localizador..: " + a.Localizador.GetMascaraLocalizador());
			l.Add("Produto......: " + a.TipoApostaNome);
			l.Add("Emissão......: " + a.Emissao.ToString("dd/MM/yy HH:mm"));
			l.Add("Status.......: " + GetStatusNome(a.Status));
			if (!string.IsNullOrEmpty(a.Referencia)) l.Add("Cliente......: " + a.Referencia);
			l.Add("Agência......: " + a.AgenciaNome);
			l.Add("Agente.......: " + a.AgenteNome);
			l.Add("Vl Aposta....: " + a.VlApostaBruta.ToString("#,##0.00").Left(12, " "));
			if (c.ShowComissao) l.Add("Comissão.....: " + a.VlComissaoColocacao.ToString("#,##0.00").Left(12, " "));
			l.Add("Prêmio Máximo: " + a.VlPremioMaximo.ToString("#,##0.00").Left(12, " "));
			l.Add("Vl Prêmio....: " + a.VlPremio.ToString("#,##0.00").Left(12, " "));
			l.Add("Vl Devolução.: " + a.VlDevolucao.ToString("#,##0.00").Left(12, " "));
			l.Add("Vl Pago......: " + a.VlPago.ToString("#,##0.00").Left(12, " "));
			l.Add("Vl Pendente..: " + a.VlPendente.ToString("#,##0.00").Left(12, " "));
			if (c.ShowOdds && a.Odds != null)
			{
				foreach (var o in a.Odds)
				{
					l.Add("  ");
					if (c.ShowCompeticoes && !string.IsNullOrEmpty(o.TorneioNome)) l.Add(o.TorneioNome);
					l.Add(o.EventoInicioEvento.ToString("dd/MM HH:mm") + " " + o.EventoNome);
					l.Add(o.MercadoNome + ": " + o.EventoOddNome + " @ " + o.Cotacao.ToString("#,##0.00") + " " + o.Resultado.ToString());
				}
			}
			if (c.ShowZooz && a.Zoo != null)
			{
				foreach (var z in a.Zoo)
				{
					l.Add("  ");
					l.Add(z.ModalidadeNome + " " + z.CorridasLabel + " " + z.ComplementoLabel);
					l.Add(z.SelecaoLabel + " " + z.ValorTotal.ToString("#,##0.00") + " " + z.Resultado.ToString());
				}
			}
			if (c.ShowEventosBolao && a.EventosBolao != null)
			{
				foreach (var b in a.EventosBolao)
				{
					l.Add(b.EventoNome + " " + b.PlacarCasa.ToString() + "x" + b.PlacarFora.ToString() + " " + b.Resultado.ToString());
				}
			}
			if (c.ShowLancamentosTesouraria && a.LancamentosTesouraria != null)
			{
				l.Add("  ");
				foreach (var t in a.LancamentosTesouraria)
				{
					l.Add(t.Data.ToString("dd/MM HH:mm") + " " + t.EventoTesourariaNome + " " + t.Valor.ToString("#,##0.00"));
				}
			}
			return l;
		}

		/// <summary>
		/// Offers the bets' consult links as text to the apps that share it, and logs the share
		/// under each bet.
		/// </summary>
		public static Task CompartilharLinkx(GActivity act, List<long> apostas, string texto, bool reimprimindo = false, string motivo = "")
		{
			var logintro = (reimprimindo ? "Recompartilhamento Link" : "Compartilhamento Link") + (motivo == "" ? "" : " [mot:" + motivo + "]");
			var i = new Intent(Intent.ActionSend);
			i.SetType("text/plain");
			i.PutExtra(Intent.ExtraText, texto);
			act.StartActivity(Intent.CreateChooser(i, "Apostas"));
			foreach (var id in apostas)
			{
				EnviarLog(id, logintro + " [fin:ok]", "");
			}
			act.HideProgressDialog();
			return Task.CompletedTask;
		}
	}
}
