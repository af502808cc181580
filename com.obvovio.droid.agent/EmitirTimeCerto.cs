/*
 * Keeps the state of a Time Certo bet being built on an Android screen: a list of bets that each
 * hold at most one club, a set of extractions, and the money values derived from them. Each change
 * of selection runs Calcular, which recomputes commission, net value, quoted prize and amount to
 * pay from the logged agent's defaults, refreshes the activity's views and raises CalculoChanged.
 * Sending goes SolicitarConfirmacaox, then EnviarRequisicao, which builds and validates an
 * EmitirTimeCertoReq and checks a stored hash for a repeated bet, then EnviarRequisicaoCore, which
 * posts it. After the server responds, the slip is printed, shared as images or shared as links.
 * Failures offer a retry dialog, and messages gathered in logsenvio are forwarded after a later
 * success or when the user gives up.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.App;
using Android.Content;
using Android.Graphics;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using static BelroVan.Pcl.Dto.Aposta;
using BelroVan.Pcl.Dto;
using Newtonsoft.Json;
using Android.Graphics.Drawables;
using System.Threading.Tasks;
using static BelroVan.Pcl.Dto.Impressora;
using Android.Util;
using Android.Content.Res;

namespace com.obvovio.droid.agent
{
	public class EmitirTimeCerto
	{
		/// <summary>
		/// Activity whose views are updated; most methods check it for null, but the constructor,
		/// GerarAleatorio and SetSurpresinhas dereference it directly.
		/// </summary>
		EmitirTimeCertoAct TimeCertoAct;
		public ENOrigem Origem;
		/// <summary>
		/// Each inner list is one bet, and its count is the number of bets. Selection methods edit
		/// only the last list, and SelecionarDezena keeps it at zero or one club.
		/// </summary>
		public List<List<ClubeTimeCerto>> Dezenasx = new List<List<ClubeTimeCerto>>();
		/// <summary>
		/// Extractions the bet is placed on; SelecionarExtracao refuses to remove the last one, so
		/// once one is added at least one stays.
		/// </summary>
		public List<ExtracaoWorkForceAux> Extracoes = new List<ExtracaoWorkForceAux>();
		public decimal VlRecebido;
		public int QtJogo;
		public decimal VlApostaBruta;
		public decimal VlComissaoColocacao;
		public decimal VlRepasse;
		public decimal VlApostaLiquida;
		public decimal TxPremioCotado;
		public decimal VlPremioCotado;
		public decimal VlPremioMaximo;
		/// <summary>
		/// Total charged: extractions times gross value times bets, so VlApostaBruta is the value
		/// of one bet in one extraction.
		/// </summary>
		public decimal VlAPagar;

		#region Events
		public delegate void CalculoChangedEventHandler(object sender, EventArgs v);

		public event CalculoChangedEventHandler CalculoChanged;
		#endregion // Events
		/// <summary>
		/// Messages about a failed send; entries are added after the first failure is recorded, and
		/// are sent to the server on success or on giving up.
		/// </summary>
		List<string> logsenvio = new List<string>();

		/// <summary>
		/// Starts with one empty bet so Last() is valid, and selects the first configured
		/// extraction, which leaves Extracoes with exactly one item.
		/// </summary>
		public EmitirTimeCerto(EmitirTimeCertoAct act)
		{
			TimeCertoAct = act;
			TimeCertoAct.tvcliente.Text = "";
			Dezenasx.Add(new List<ClubeTimeCerto>());
			SelecionarExtracao(Contexto.Ctx.ExtracoesTimeCerto[0]);
			Calcular();
		}
		/// <summary>
		/// The cash received becomes VlApostaBruta on the next Calcular.
		/// </summary>
		public void SetValorEspecie(decimal vl)
		{
			VlRecebido = vl;
			Calcular();
		}
		/// <summary>
		/// True only when the last bet holds exactly one club with d's number; any exception gives
		/// false.
		/// </summary>
		public bool UltimaDezena(ClubeTimeCerto d)
		{
			try
			{
				return Dezenasx.Count > 0 && Dezenasx.Last().Count == 1 &&
					Dezenasx.Last()[0].Dezena == d.Dezena;
			}
			catch (Exception)
			{
			}
			return false;
		}
		/// <summary>
		/// Toggles d in the last bet. With last bet [A], selecting B gives [B]; selecting B again
		/// gives [], which hides the finalize button.
		/// </summary>
		public void SelecionarDezena(ClubeTimeCerto d)
		{
			if (ContemDezena(d))
			{
				Dezenasx.Last().Remove(d);
			}
			else
			{
				Dezenasx.Last().Clear();
				Dezenasx.Last().Add(d);
			}
			if (TimeCertoAct != null)
			{
				EmitirTimeCertoAct.Currentx.NotificarAdapters();
			}
			Calcular();
		}
		/// <summary>
		/// Leaves no bet list at all and does not recalculate; a new list must be added before any
		/// method that calls Last(), which throws on an empty list.
		/// </summary>
		public void ClearDezenas()
		{
			Dezenasx.Clear();
			if (TimeCertoAct != null)
			{
				EmitirTimeCertoAct.Currentx.NotificarAdapters();
			}
		}
		/// <summary>
		/// Clears the last bet and draws a club index in 1..Count until the bet has one club;
		/// SelecionarDezena recalculates and notifies on that pick, and this method does so again
		/// afterwards.
		/// </summary>
		void GerarAleatorio()
		{
			Dezenasx.Last().Clear();
			while (true)
			{
				if (Dezenasx.Last().Count >= 1)
				{
					break;
				}
				var tent = Contexto.Ctx.Rnd.Next(1, TimeCertoAct.ClubesAdp.Itens.Count + 1);
				var d = EmitirTimeCertoAct.Currentx.ClubesAdp.Itens[tent - 1];
				if (!ContemDezena(d))
				{
					SelecionarDezena(d);
				}
			}
			if (TimeCertoAct != null)
			{
				EmitirTimeCertoAct.Currentx.NotificarAdapters();
			}
			Calcular();
		}


		/// <summary>
		/// Clears and rebuilds the whole bet list with qtd random single-club bets. With qtd 0 the
		/// list holds one empty bet.
		/// </summary>
		public void SetSurpresinhas(int qtd)
		{
			// Works on the activity's Aposta instance and rebuilds it: one new list plus one
			// random club per requested bet.
			TimeCertoAct.Aposta.Dezenasx.Clear();
			for (int i = 1; i <= qtd; i++)
			{
				TimeCertoAct.Aposta.Dezenasx.Add(new List<ClubeTimeCerto>());
				TimeCertoAct.Aposta.GerarAleatorio();
			}
			// Keeps one empty bet so Last() remains valid when qtd is zero or less.
			if (TimeCertoAct.Aposta.Dezenasx.Count == 0)
			{
				TimeCertoAct.Aposta.Dezenasx.Add(new List<ClubeTimeCerto>());
			}
			if (TimeCertoAct != null)
			{
				Calcular();
				EmitirTimeCertoAct.Currentx.NotificarAdapters();
				TimeCertoAct.SurpresinhasAdp.NotifyDataSetChanged();
				TimeCertoAct.ApostasAdp.NotifyDataSetChanged();
			}
		}
		/// <summary>
		/// Looks only at the last bet and uses ClubeTimeCerto equality, not the club number.
		/// </summary>
		public bool ContemDezena(ClubeTimeCerto d)
		{
			return Dezenasx.Last().Contains(d);
		}
		/// <summary>
		/// Toggles an extraction by its EI; removal is skipped when it is the only one selected.
		/// </summary>
		public void SelecionarExtracao(ExtracaoWorkForceAux e)
		{
			if (ContemExtracao(e))
			{
				if (Extracoes.Count == 1)
				{
					return;
				}
				// Removes the stored item with the same EI, so a different instance with that EI
				// still matches.
				Extracoes.Remove(Extracoes.FirstOrDefault(x => x.EI == e.EI));
			}
			else
			{
				Extracoes.Add(e);
			}
			if (TimeCertoAct != null)
			{
				TimeCertoAct.ExtracoesAdp.NotifyDataSetChanged();
			}
			Calcular();
		}
		public bool ContemExtracao(ExtracaoWorkForceAux e)
		{
			return Extracoes.FirstOrDefault(x => x.EI == e.EI) != null;
		}
		/// <summary>
		/// Worked case: received 10.00, fixed commission 0.50, rate 10%, repasse 0 gives commission
		/// 0.50 + 1.00 = 1.50, net 8.50; with FtPremio 20 the prize is 170.00 and the rate 20.00;
		/// with 2 extractions and 3 bets the amount to pay is 60.00. Without an agent the values
		/// are left unchanged and only the UI is refreshed. Errors are shown as a toast.
		/// </summary>
		public void Calcular()
		{
			var s = "a";
			try
			{
				if (TimeCertoAct != null)
				{
					// Finalize is visible only when the last bet holds one club, an agent is
					// logged in and the permission is granted.
					TimeCertoAct.ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(Dezenasx.Last().Count == 1 && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRTimeCerto_WF"));
				}
				if (!Contexto.Ctx.HasAgente)
				{
					AtualizarUi();
					return;
				}
				var p = Contexto.Ctx.PadraoAgenteLogado;
				QtJogo = Dezenasx.Count;
				VlApostaBruta = VlRecebido;
				// Fixed commission plus a percentage of the gross value, rounded to two decimals.
				VlComissaoColocacao = p.VlComissaoColocacao + Math.Round((VlApostaBruta * p.TxComissaoColocacao) / 100, 2);
				VlApostaLiquida = VlApostaBruta - VlComissaoColocacao - VlRepasse;
				VlPremioCotado = Math.Round(VlApostaLiquida * FtPremio(), 2);
				// Avoids dividing by zero when the commission and repasse use up the whole gross
				// value.
				TxPremioCotado = VlApostaLiquida == 0 ? 0 : Math.Round(VlPremioCotado / VlApostaLiquida, 2);
				VlPremioMaximo = VlPremioCotado;
				VlAPagar = Extracoes.Count * VlApostaBruta * Dezenasx.Count;
				AtualizarUi();
				if (CalculoChanged != null)
				{
					CalculoChanged(this, new EventArgs());
				}
			}
			catch (Exception e)
			{
				GToast.Show(e.Message + " " + s, true);	
			}
		}
		/// <summary>
		/// Zero without an agent, so any negative gross value fails the minimum check in Validar.
		/// </summary>
		public decimal VlApostaMinima()
		{
			if (!Contexto.Ctx.HasAgente)
			{
				return 0;
			}
			return Contexto.Ctx.PadraoAgenteLogado.TabelaTimeCerto.VlApostaMinima;

		}
		/// <summary>
		/// Zero without an agent, so Validar rejects any positive gross value.
		/// </summary>
		public decimal VlApostaMaxima()
		{
			if (!Contexto.Ctx.HasAgente)
			{
				return 0;
			}
			return Contexto.Ctx.PadraoAgenteLogado.TabelaTimeCerto.VlApostaMaxima;

		}
		/// <summary>
		/// Divides the table factor by the number of numbers covered by the first club of the first
		/// bet only; for example, 20 / 2 gives 10. It returns 0 without an agent or when there is
		/// no such club.
		/// </summary>
		public decimal FtPremio()
		{
			if (!Contexto.Ctx.HasAgente)
			{
				return 0;
			}
			if (Dezenasx == null || Dezenasx.Count == 0 || Dezenasx[0].Count == 0)
			{
				return 0;
			}
			var ft = Contexto.Ctx.PadraoAgenteLogado.TabelaTimeCerto.FtPremio / Convert.ToDecimal(Dezenasx[0][0].GetQtDezenasCobertas());
			return ft;

		}
		/// <summary>
		/// The league and club grids show only with a single bet, and the bet list shows only with
		/// more than one; the buttons also hide while Aposta.Ocupado is set.
		/// </summary>
		void AtualizarUi()
		{
			if (TimeCertoAct != null)
			{
				TimeCertoAct.tvvaloraposta.Text = "R$ " + VlApostaBruta.ToString("#,##0.00");
				TimeCertoAct.tvpremio.Text = "R$ " + VlPremioMaximo.ToString("#,##0.00");
				TimeCertoAct.tvvalorapagar.Text = "R$ " + VlAPagar.ToString("#,##0.00");
				TimeCertoAct.ivexcluir.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(QtJogo > 0 && !Aposta.Ocupado);
				TimeCertoAct.ivfinalizar.Visibility = Utils.ViewStateTrueVisibleFalseInvisible(!Aposta.Ocupado && Dezenasx.Last().Count == 1 && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRTimeCerto_WF"));
				TimeCertoAct.flligas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Dezenasx.Count == 1);
				TimeCertoAct.gvligas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Dezenasx.Count == 1);
				TimeCertoAct.gvclubes.Visibility = Utils.ViewStateTrueVisibleFalseGone(Dezenasx.Count == 1);
				TimeCertoAct.gvapostas.Visibility = Utils.ViewStateTrueVisibleFalseGone(Dezenasx.Count >1);
			}
		}
		/// <summary>
		/// Builds the confirmation text, using "p/" wording when there are several bets and listing
		/// each bet's club names ordered by Dezena.
		/// </summary>
		public string GetResumo()
		{
			var s = "Valor " + (Dezenasx.Count > 1 ? "p/" : " da") + " Aposta: " + VlApostaBruta.ToString("n2");
			s += Environment.NewLine + "Prêmio Máximo " + (Dezenasx.Count > 1 ? "p/" : " da") + " Aposta: " + VlPremioMaximo.ToString("#,##0.00");

			if (Extracoes.Count > 1)
			{
				s += Environment.NewLine + "Qtd.Extrações: " + Extracoes.Count;
			}
			if (Dezenasx.Count > 1 || Extracoes.Count > 1)
			{
				// Total bets are bets times extractions; 3 bets on 2 extractions give 6.
				s += Environment.NewLine + "Qtd.Apostas: " + (Dezenasx.Count * Extracoes.Count);
			}
			s += Environment.NewLine + "VALOR A PAGAR: " + VlAPagar.ToString("#,##0.00")+Environment.NewLine;
			foreach (var item in Dezenasx)
			{
				string sx = "";
				foreach (var item2 in item.OrderBy(x => x.Dezena))
				{
					if (sx == "")
					{
						sx += item2.Nome;
					}
					else
					{
						sx += " " + item2.Nome;
					}
				}
				s += Environment.NewLine + "Aposta: " + sx + Environment.NewLine;
			}
			return s;
		}
		/// <summary>
		/// Recalculates, then checks the request's values against the table limits; the exceptions
		/// reach EnviarRequisicao's catch, which shows the error dialog.
		/// </summary>
		public void Validar(EmitirTimeCertoReq r)
		{
			Calcular();
            if (r.VlApostaBruta < VlApostaMinima())
            {
                throw new Exception("Vl Aposta Mínima: " + VlApostaMinima().ToString(("n2")));
            }
            if (r.VlApostaBruta > VlApostaMaxima())
            {
                throw new Exception("Vl Aposta Máxima: " + VlApostaMaxima().ToString(("n2")));
            }
			if (r.VlPremioCotado > 999999999999999)
			{
				throw new Exception("Vl Prm Máx Excedido-Reduza A Qtd de " + ("Odds"));
			}
			if (r.TxPremioCotado > 999999999999999)
			{
				throw new Exception("Tx Prm Máx Excedida-Reduza A Qtd de " + ("Odds"));
			}
        }
		/// <summary>
		/// The callback sends with apostaigualautorizada false, so the repeated-bet check applies.
		/// </summary>
		public void SolicitarConfirmacaox(GActivity act)
		{
			Aposta.SolicitarConfirmacaox(TipoAposta.ENTipo.TC, act, GetResumo(), VlApostaBruta, Contexto.Ctx.PadraoAgenteLogado.TabelaTimeCerto.VlApostaAConfirmar, async c =>
			{
				await EnviarRequisicao(act, c, false);
			}, "Enviando a Aposta");
		}
		public async Task EnviarRequisicao(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada)
		{
			try
			{
				// Also recalculates when a previous nonzero repasse exists, so a service cost that
				// dropped to zero clears it.
				if (cfgconf.GetCustoServicos() > 0 || VlRepasse != 0)
				{
					VlRepasse = cfgconf.GetCustoServicos();
					Calcular();
				}
				var Req = new EmitirTimeCertoReq();
				Req.Origem = Origem;
				if (Contexto.Ctx.ModoOperacao == BelroVan.Pcl.Dto.ENModoOperacao.Treinamento)
				{
					GToast.Show("Aposta Em MODO TREINAMENTO", false);
				}

				// The printer test runs before sending; if it fails, the bet is not sent and the
				// error dialog is shown.
				if (cfgconf.DestinoSlip == BelroVan.Pcl.Dto.Aposta.ENDestinoSlip.Impressao)
				{
					GToast.Show("Testando Impressora...", true);
					await GPrinter.Criar("").TesteConexaoz();
					Req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
				}
				else
				{
					Req.ModeloImpressora = ENModelo.Nenhuma;
				}
				Req.Localizacao = Utils.CriarLocalizacao();
				Req.ClienteId = 0;
				Req.AgenciaId = Contexto.Ctx.AuthResp.ConfigsAgente.Agencia.AgenciaId;
				Req.AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
				Req.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
				Req.Observacao = "";
				Req.ModoOperacao = Contexto.Ctx.ModoOperacao;
				Req.TipoApostaId = TipoAposta.ENTipo.TC;
				Req.DestinoSlip = cfgconf.DestinoSlip;
				if (TimeCertoAct != null)
				{
					Req.Referencia = TimeCertoAct.tvcliente.Text;
				}
				Req.VlRecebido = VlRecebido;
				Req.FinalizadoraId = Finalizadora.FinalizadoraIdEspecie;
				Req.QtJogo = QtJogo;
				Req.VlApostaBruta = VlApostaBruta;
				Req.VlComissaoColocacao = VlComissaoColocacao;
				Req.VlRepasse = VlRepasse;
				Req.VlApostaLiquida = VlApostaLiquida;
				Req.TxPremioCotado = TxPremioCotado;
				Req.VlPremioCotado = VlPremioCotado;
				Req.VlPremioMaximo = VlPremioMaximo;
				Req.Selecoes = new List<ClubeTimeCerto>();
				// Each bet contributes its first club; an empty bet makes First() throw, which
				// ends in the error dialog.
				foreach (var item in Dezenasx)
				{
					Req.Selecoes.Add(item.First());
				}
				Req.Extracoes = new List<long>();
				Req.Extracoes.AddRange(Extracoes.Select(x => x.EI));
				Req.Telefone = cfgconf.NumeroTelefone;
				Req.Processamento = cfgconf.GetProcessamento();
				Req.VersaoJogo = "1";
				Validar(Req);
				// The hash is compared with the one saved after the last successful send; a match
				// without authorization asks the user, and on confirmation this method runs again
				// with authorization, which adds the marker to Processamento.
				var hashaposta = Req.GetMD5DuplicidadeHash();
				if (Contexto.Ctx.ConfigApp.Load("hashultimaTC") == hashaposta)
				{
					if (apostaigualautorizada)
					{
						Req.Processamento += "#igualaut#";
					}
					else
					{
						Aposta.Ocupado = false;
						act.HideProgressDialog();
						Aposta.SolicitarConfirmacaoApostaIgual(act
							, async (c) =>
							{
								await EnviarRequisicao(act, cfgconf, true);
							}
							, async (c) =>
							{
							});
						return;
					}
				}
				// The last document type is cleared before sending and set to "TC" only after a
				// success.
				Contexto.Ctx.SaveTpUltDoc("");
				Req.Nsu2 = Contexto.Ctx.GetNsuNow();
				// Each new send starts with an empty failure log.
				logsenvio.Clear();
				await EnviarRequisicaoCore(act, cfgconf, apostaigualautorizada, hashaposta, Req, false);
			}
			catch (Exception e)
			{
				GDialog.ShowErrorx(act, e, "Falha Enviando a Aposta");
				act.HideProgressDialog();
				Aposta.Ocupado = false;
				AtualizarUi();
			}
		}
		/// <summary>
		/// Sends the collected messages from newest to oldest, using the zero overload when there
		/// is no response.
		/// </summary>
		void EnviarLogsEnvio(EmitirTimeCertoReq Req, EmitirTimeCertoResp resp)
		{
			for (int i = logsenvio.Count - 1; i >= 0; i--)
			{
				if (resp == null)
				{
					Aposta.EnviarLog(0, logsenvio[i], Req.Nsu2);
				}
				else
				{
					Aposta.EnviarLog(resp, logsenvio[i], Req.Nsu2);
				}
			}
		}
		async Task EnviarRequisicaoCore(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada, string hashaposta, EmitirTimeCertoReq Req, bool retry)
		{
			// Separates a failure before the response arrives, which can be retried, from a
			// failure while handling the response.
			bool enviada = false;
			try
			{
				if (retry)
				{
					act.ShowProgressDialog("Enviando a Aposta", true);
				}
				// The list is non-empty only after an earlier attempt failed, so this records a
				// retry.
				if (logsenvio.Count > 0)
				{
					logsenvio.Add("Nova tentativa de envio da aposta para o servidor");
				}
				var Resp = await Contexto.Ctx.RestClient.Post<EmitirTimeCertoReq, EmitirTimeCertoResp>("api/v1/root/aposta/emitir/TimeCerto", Req, true);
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
						var anterior = Utils.DeserializeFromString<EmitirTimeCertoResp>(Contexto.Ctx.ConfigApp.Load("ultimaTCresp"));
						Aposta.EnviarLog(anterior, "Aposta igual a posterior confirmada p/agente [igualpost:sim]", "");
					}
					catch (Exception e)
					{
						GToast.Show(e, "Logando Igual Autorizada");
					}
				}
				// The response and hash are saved for the next repeated-bet check and for logging
				// an authorized repeat.
				Contexto.Ctx.ConfigApp.Save("ultimaTCresp", Utils.SerializeToString(Resp));
				Contexto.Ctx.SaveTpUltDoc("TC");
				Contexto.Ctx.ConfigApp.Save("hashultimaTC", hashaposta);
				String s = "Localizadores:" + Environment.NewLine;
				foreach (var item in Resp.Detalhes)
				{
					s += Utils.GetMascaraLocalizador(item.Localizador) + Environment.NewLine;
				}
				GToast.Show("Aposta: " + s + Environment.NewLine + "Sld Disp:" + Resp.SaldoLimite.ToString("n2"));
				// The screen is reset before the slip is sent out.
				ResetAposta(Req);
				await DirecionarSlip(act, Resp, false, "");
				act.HideProgressDialog();
				// Only the first detail's processing result is handled.
				Aposta.TratarRetornoProcessamento(Resp.Detalhes[0]);
			}
			catch (Exception ex)
			{
				// Once the response has arrived, the bet is already registered, so no retry is
				// offered and the error is only reported.
				if (enviada)
				{
					act.HideProgressDialog();
					Aposta.Ocupado = false;
					GToast.Show(ex, "Aposta registrada no servidor", true);
					return;
				}

				logsenvio.Add("Houve um erro enviando a aposta para os nosso servidores." + ex.Message + " " + ex.StackTrace.ToString());
				act.HideProgressDialog();
				Aposta.Ocupado = false;
				// "Repetir" posts the same request again with retry true, which shows progress;
				// the other option forwards the logs without a response and resets the screen.
				GDialog.ShowOptions(act, "Houve um erro enviando a aposta para os nosso servidores." + Environment.NewLine + Environment.NewLine + ex.Message, "Atenção!!!", "Repetir", async () =>
				{
					await EnviarRequisicaoCore(act, cfgconf, apostaigualautorizada, hashaposta, Req, true);
				}, "Desistir\nExcluir Jogo", () =>
				{
					if (logsenvio.Count > 0)
					{
						logsenvio.Add("Usuario desistiu de enviar aposta ao servidor[cancnsu:ok]");
						EnviarLogsEnvio(Req, null);
					}
					ResetAposta(Req);
				});
			}
		}
		/// <summary>
		/// The route is chosen by the first detail's DestinoSlip, and any other value does nothing;
		/// the callees receive an empty motivo.
		/// </summary>
		public static async Task DirecionarSlip(GActivity act, EmitirTimeCertoResp rs, bool reimprimindo, string motivo)
		{
			if (rs.Detalhes[0].DestinoSlip == ENDestinoSlip.Impressao)
			{
				await Imprimir(act, rs, reimprimindo, "");
			}
			else if (rs.Detalhes[0].DestinoSlip == ENDestinoSlip.CompartilhamentoImagem)
			{
				await CompartilharImagem(act, rs, reimprimindo, "");
			}
			else if (rs.Detalhes[0].DestinoSlip == ENDestinoSlip.CompartilhamentoLink)
			{
				await Aposta.CompartilharLinkx(act, rs.Detalhes.Select(e => e.ApostaId).ToList(), "Time Certo do Zenvivik\n" + string.Join("",rs.Detalhes.Select(e => "Extração em " + e.ExtracaoData.ToString("dd/MM HH:mm") + "\n " + e.UrlConsulta + "\n\n").ToList()), reimprimindo, "");
			}
		}
		/// <summary>
		/// One image is requested per ApostaId, keyed by its text; a repeated ApostaId would make
		/// Dictionary.Add throw into the retry dialog. Retrying marks the action as a reshare.
		/// </summary>
		static async Task CompartilharImagem(GActivity act, EmitirTimeCertoResp rs, bool reimprimindo, string motivo)
		{
			var log = (reimprimindo ? "Recompartilhamento" : "Compartilhamento") + (motivo == "" ? "" : " [mot:" + motivo + "]");
			try
			{
				GToast.Show("Baixando imagens...", true);
				Aposta.EnviarLog(rs, log + " [selecionou compartilhar imagem]", "");
				Dictionary<string, string> l = new Dictionary<string, string>();
				foreach (var item in rs.Detalhes)
				{
					l.Add(item.ApostaId.ToString(), $"api/v1/resources/apostas/{item.ApostaId}/png");
				}
				await Utils.ShareImagesx(act, l, "Apostas");
				Aposta.EnviarLog(rs, log + " [fin:ok]", "");
				act.HideProgressDialog();
			}
			catch (Exception ex)
			{
				Aposta.EnviarLog(rs, log + " [err:erro compartilhando]", "");
				act.HideProgressDialog();
				Utils.Nada(ex);
				GDialog.ShowOptions(act, "Erro Compartilhando Aposta", "PLAY bet", "Repetir", async () =>
				{
					act.ShowProgressDialog("Compartilhando a Aposta", true);
					await CompartilharImagem(act, rs, true, motivo);
				}, "Desistir", () =>
				{
					Aposta.EnviarLog(rs, log + " [fin:desistiu]", "");
				});
			}
		}
		/// <summary>
		/// Resetting is handled by the activity's EmitirAposta; nothing happens when there is no
		/// activity.
		/// </summary>
		void ResetAposta(EmitirTimeCertoReq Req)
		{
			if (TimeCertoAct != null)
			{
				TimeCertoAct.EmitirAposta();
			}
		}
		/// <summary>
		/// Prints one slip per detail. Start and end flags come from matching ExtracaoId with the
		/// first and last detail: for ids 5, 6 and 7 the pairs are (-1,0), (1,0) and (1,-1).
		/// </summary>
		static async Task Imprimir(GActivity act, EmitirTimeCertoResp rs, bool reimprimindo, string motivo)
		{
			var log = (reimprimindo ? "Reimpressão" : "Impressão") + (motivo == "" ? "" : " [mot:" + motivo + "]");
			try
			{
				GToast.Show("Imprimindo...", true);
				foreach (var item in rs.Detalhes)
				{
					int cortarinicio = item.ExtracaoId == rs.Detalhes.First().ExtracaoId ? -1 : 1;
					int cortardepois = item.ExtracaoId == rs.Detalhes.Last().ExtracaoId ? -1 : 0;
					await GPrinter.Criar("").Imprimir(item.Slip.Script, false, reimprimindo, cortarinicio, cortardepois);
				}
				Aposta.EnviarLog(rs, log + " [fin:ok]", "");
				act.HideProgressDialog();
			}
			catch (Exception ex)
			{
				Aposta.EnviarLog(rs, log + " [err:erro imp]", "");
				act.HideProgressDialog();
				Utils.Nada(ex);
				GDialog.ShowOptions(act, "Erro Imprimindo", "PLAY bet", "Repetir", async () =>
				{
					act.ShowProgressDialog("Imprimindo a Aposta", true);
					await Imprimir(act, rs, true, motivo);
				}, "Desistir", () =>
				{
					Aposta.EnviarLog(rs, log + " [fin:desistiu]", "");
				});
			}
		}
	}
}
