/*
 * Keeps the state of a SenaSorte bet being built on an Android screen and sends it to the server.
 * That state is one or more games of numbers (only the last list in Dezenasx is edited), the
 * chosen range, the chosen draws and the money values derived from them. Every selection change
 * calls Calcular, which recomputes the values from the logged agent's pattern and pushes them to
 * the activity through AtualizarUi and the CalculoChanged event. Sending runs
 * SolicitarConfirmacaox, then EnviarRequisicao (build, validate, duplicate check), then
 * EnviarRequisicaoCore (post, persist, reset). DirecionarSlip then prints or shares the slip, and
 * each failing step offers a retry dialog.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using Android.Content;
using Newtonsoft.Json;
using BelroVan.Pcl.Dto;
using System.Threading.Tasks;
using Android.Widget;
using static BelroVan.Pcl.Dto.Aposta;
using static BelroVan.Pcl.Dto.TipoAposta;
using Android.Views;

namespace com.obvovio.droid.agent
{
	public class EmitirSenaSorte
	{
		/// <summary>
		/// Screen whose views this class updates. The constructor dereferences it directly, while
		/// the other members check it for null before touching views.
		/// </summary>
		private EmitirSenaSorteAct SenaSorteAct;

		/// <summary>
		/// Reference loaded by Recuperar. EnviarRequisicao skips the server existence check when
		/// the outgoing reference still equals it.
		/// </summary>
		private string referenciarecuperada = "";

		public ENOrigem Origem;
		/// <summary>
		/// One inner list per game. Members that edit or test numbers use Last(), so the list must
		/// hold at least one game; Last() throws on an empty list.
		/// </summary>
		public List<List<int>> Dezenasx = new List<List<int>>();
		/// <summary>
		/// Preferred numbers that GerarAleatorio puts first into random games; SelecionarPreferida
		/// refuses a number already in the current game.
		/// </summary>
		public List<int> Preferidas = new List<int>();

		public decimal VlRecebido;
		public FaixaSenaSorte Faixa;
		public int QtJogo;
		public decimal VlApostaBruta;
		public decimal VlComissaoColocacao;
		public decimal VlRepasse;
		public decimal VlApostaLiquida;
		public decimal TxPremioCotado;
		public decimal VlPremioCotado;
		public decimal VlPremioMaximo;
		public decimal VlAPagar;
		public List<ExtracaoWorkForceAux> Extracoes = new List<ExtracaoWorkForceAux>();

		public delegate void CalculoChangedEventHandler(object sender, EventArgs v);
		/// <summary>
		/// Raised at the end of a Calcular run that had a logged agent and threw nothing.
		/// </summary>
		public event CalculoChangedEventHandler CalculoChanged;

		/// <summary>
		/// The first game is added before SelecionarFaixa because that call clears Dezenasx.Last();
		/// the first range and first draw of the context become the defaults.
		/// </summary>
		public EmitirSenaSorte(EmitirSenaSorteAct act)
		{
			SenaSorteAct = act;
			SenaSorteAct.tvcliente.Text = "";
			Dezenasx.Add(new List<int>());
			Preferidas.Clear();
			SelecionarFaixa(Contexto.Ctx.PadraoAgenteLogado.TabelaSenaSorte.Faixas[0]);
			SelecionarExtracao(Contexto.Ctx.ExtracoesSenaSorte[0]);
			Calcular();
		}

		/// <summary>
		/// Reloads a stored bet into this screen; nsu records how far the steps got, so the toast
		/// shown on an exception tells where it failed.
		/// </summary>
		public void Recuperar(RecuperarApostaReq r, RecuperarApostaRespDetalhe d)
		{
			var nsu = "a";
			try
			{
				if (r.Referencia != "")
				{
					SenaSorteAct.tvcliente.Text = r.Referencia;
					referenciarecuperada = r.Referencia;
				}

				nsu = "1";

				// The range is matched by its number count; when none matches, the current Faixa
				// stays selected.
				var fx = Contexto.Ctx.PadraoAgenteLogado.TabelaSenaSorte.Faixas.FirstOrDefault(x => x.QtDezenas == d.SenaSorte.FaixaSelecao);

				nsu = "2";

				if (fx != null)
				{
					SelecionarFaixa(fx);
				}

				nsu = "3";

				ClearDezenas();
				Dezenasx.Clear();
				// Each stored selection becomes a new game filled through SelecionarDezena, so a
				// repeated number toggles back off and numbers beyond Faixa.QtDezenas are dropped.
				foreach (var ap in d.SenaSorte.Selecoes)
				{
					Dezenasx.Add(new List<int>());
					foreach(var x in ap)
						SelecionarDezena(x);
				}

				SenaSorteAct.SurpresinhasAdp.NotifyDataSetChanged();
				// Setting the received value to the stored gross value makes Calcular reproduce
				// the stored bet amount.
				SetValorEspecie(d.SenaSorte.VlApostaBruta);
				Calcular();

			}
			catch (Exception exc) { GToast.Show(exc.Message + " " + nsu, true, ToastLength.Short); }
		}

		public void SetValorEspecie(decimal vl)
		{
			VlRecebido = vl;
			Calcular();
		}

		/// <summary>
		/// Calcular runs first so the values follow the new range before the numbers are cleared.
		/// antero keeps the game count so that, when the surprise panel is shown, the same number
		/// of random games is regenerated at the new size.
		/// </summary>
		public void SelecionarFaixa(FaixaSenaSorte fx)
		{
			Faixa = fx;
			Calcular();
			var antero = Dezenasx.Count;
			ClearDezenas();

			if (SenaSorteAct != null)
			{
				SenaSorteAct.FaixasAdp.NotifyDataSetChanged();
				if (SenaSorteAct.llsurpresinhas.Visibility == ViewStates.Visible)
					SetSurpresinhas(antero);
			}
			
			Calcular();
		}

		/// <summary>
		/// True only when the current game is full and d is the entry in its last position, which
		/// is insertion order, not sorted order. Any exception, such as a null Faixa, yields false.
		/// </summary>
		public bool UltimaDezena(int d)
		{
			try
			{
				if (Dezenasx.Last().Count == Faixa.QtDezenas && Dezenasx.Last()[Faixa.QtDezenas - 1] == d)
					return true;
			}
			catch (Exception) { }

			return false;
		}

		/// <summary>
		/// Toggles a preferred number and only adds it when it is not already in the current game.
		/// </summary>
		public void SelecionarPreferida(int d)
		{
			if (Preferidas.Contains(d))
			{
				Preferidas.Remove(d);
			}
			else
			{
				if (!ContemDezena(d))
					Preferidas.Add(d);
			}

			if (SenaSorteAct != null)
				SenaSorteAct.DezenasAdp.NotifyDataSetChanged();
		}

		/// <summary>
		/// Toggles d in the current game; when the game is full an add is ignored. With QtDezenas 6
		/// and five numbers chosen, the sixth is added and a seventh is refused.
		/// </summary>
		public void SelecionarDezena(int d)
		{
			if (ContemDezena(d))
			{
				Dezenasx.Last().Remove(d);
			}
			else
			{
				if(Dezenasx.Last().Count < Faixa.QtDezenas)
					Dezenasx.Last().Add(d);
			}

			if(SenaSorteAct != null)
				SenaSorteAct.DezenasAdp.NotifyDataSetChanged();

			Calcular();
		}

		public void ClearDezenas()
		{
			Dezenasx.Last().Clear();
			if (SenaSorteAct != null)
				SenaSorteAct.DezenasAdp.NotifyDataSetChanged();
		}

		/// <summary>
		/// Fills the current game with up to QtDezenas preferred numbers, then draws random numbers
		/// until the game is full.
		/// </summary>
		void GerarAleatorio()
		{
			ClearDezenas();

			Dezenasx.Last().AddRange(Preferidas.Take(Faixa.QtDezenas));

			while (true)
			{
				if (Dezenasx.Last().Count >= Faixa.QtDezenas)
					break;
				// Random.Next excludes the upper bound, so draws fall in 1..60; the loop can only
				// end while QtDezenas is at most 60.
				var rand = Contexto.Ctx.Rnd.Next(1, 61);
				if (!ContemDezena(rand))
					SelecionarDezena(rand);
			}
			if (SenaSorteAct != null)
				SenaSorteAct.DezenasAdp.NotifyDataSetChanged();

			Calcular();
		}

		/// <summary>
		/// Works on the bet of the static EmitirSenaSorteAct.Currentx, not necessarily this
		/// instance. It replaces all games with qtd freshly generated random ones.
		/// </summary>
		public void SetSurpresinhas(int qtd)
		{
			EmitirSenaSorteAct.Currentx.Aposta.Dezenasx.Clear();

			for (var i = 1; i <= qtd; i++)
			{
				EmitirSenaSorteAct.Currentx.Aposta.Dezenasx.Add(new List<int>());
				EmitirSenaSorteAct.Currentx.Aposta.GerarAleatorio();
			}
			EmitirSenaSorteAct.Currentx.SurpresinhasAdp.NotifyDataSetChanged();
			EmitirSenaSorteAct.Currentx.ApostasAdp.NotifyDataSetChanged();
		}

		public bool ContemDezena(int d)
		{
			return Dezenasx.Last().Contains(d);
		}

		/// <summary>
		/// Toggles a draw by its EI; removing the only remaining draw is refused, so at least one
		/// stays selected once any was added.
		/// </summary>
		public void SelecionarExtracao(ExtracaoWorkForceAux e)
		{
			if (ContemExtracao(e))
			{
				if (Extracoes.Count == 1)
					return; // Nao deixa zerar

				Extracoes.Remove(Extracoes.FirstOrDefault(x => x.EI == e.EI));
			}
			else
			{
				Extracoes.Add(e);
			}

			if (SenaSorteAct != null)
				SenaSorteAct.ExtracoesAdp.NotifyDataSetChanged();

			Calcular();
		}

		public bool ContemExtracao(ExtracaoWorkForceAux e)
		{
			return Extracoes.FirstOrDefault(x => x.EI == e.EI) != null;
		}

		/// <summary>
		/// Derives all money values from VlRecebido. Example: gross 10.00, fixed commission 0.50,
		/// rate 10 gives commission 0.50 + 1.00 = 1.50; with repasse 0 the net is 8.50. A prize
		/// factor of 100 gives a prize of 850.00 and a rate of 100. With 2 draws and 3 games,
		/// VlAPagar is 2 * 10.00 * 3 = 60.00.
		/// </summary>
		public void Calcular()
		{
			var nsu = "a";
			try
			{
				if (SenaSorteAct != null)
				{
					SenaSorteAct.ivfinalizar.Visibility = (Faixa != null && Dezenasx.Last().Count == Faixa.QtDezenas && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRSenaSorte_WF")).ViewStateTrueVisibleFalseInvisible();
				}

				// Without a logged agent the previous values are kept and only redrawn, and
				// CalculoChanged is not raised.
				if (!Contexto.Ctx.HasAgente)
				{
					AtualizarUi();
					return;
				}

				var padrao = Contexto.Ctx.PadraoAgenteLogado;

					QtJogo = Dezenasx.Count;
					if (SenaSorteAct != null)
						SenaSorteAct.tvfaixa.Text = Dezenasx.Last().Count.ToString("00") + "/" + Faixa.QtDezenas.ToString("00");

					VlApostaBruta = VlRecebido;

					VlComissaoColocacao = (padrao.VlComissaoColocacao +  Math.Round((VlApostaBruta * padrao.TxComissaoColocacao/100), 2));

					VlApostaLiquida =  VlApostaBruta - VlComissaoColocacao - VlRepasse;
					VlPremioCotado = Math.Round(VlApostaLiquida * (decimal)Faixa.FtPremio, 2);
					// Guards the division when commission and repasse consume the whole gross
					// value.
					TxPremioCotado = VlApostaLiquida == 0 ? 0 : Math.Round(VlPremioCotado / VlApostaLiquida, 2);
					VlPremioMaximo = VlPremioCotado;

					VlAPagar = Extracoes.Count * VlApostaBruta * Dezenasx.Count;

				AtualizarUi();

				if (CalculoChanged != null)
					CalculoChanged(this, new EventArgs());
			}
			catch (Exception exc) { GToast.Show(exc.Message + " " + nsu , true, ToastLength.Short); }
		}

		/// <summary>
		/// Minimum comes from the agent's SenaSorte table and is 0 without an agent.
		/// </summary>
		public decimal VlApostaMinima()
		{
			if (!Contexto.Ctx.HasAgente) return 0;
			return Contexto.Ctx.PadraoAgenteLogado.TabelaSenaSorte.VlApostaMinima;
		}

		/// <summary>
		/// Maximum comes from the selected range; it is 0 without an agent or range, which makes
		/// Validar reject any positive bet.
		/// </summary>
		public decimal VlApostaMaxima()
		{
			if (!Contexto.Ctx.HasAgente || Faixa == null) return 0;
			return Faixa.VlApostaMaxima;
		}

		/// <summary>
		/// Finalize is shown only when no send is in progress and the current game is full. A
		/// single game uses the number grid, while several games switch to the games list.
		/// </summary>
		private void AtualizarUi()
		{
			if (SenaSorteAct != null)
			{
				SenaSorteAct.tvvaloraposta.Text = "R$ " + VlApostaBruta.ToString("#,##0.00");
				SenaSorteAct.tvpremio.Text = "R$ " + VlPremioMaximo.ToString("#,##0.00");
				SenaSorteAct.tvvalorapagar.Text = "R$ " + VlAPagar.ToString("#,##0.00");

				SenaSorteAct.ivexcluir.Visibility = (QtJogo > 0 && !Aposta.Ocupado).ViewStateTrueVisibleFalseInvisible();
				SenaSorteAct.ivfinalizar.Visibility = !Aposta.Ocupado && Faixa != null && Dezenasx.Last().Count == Faixa.QtDezenas && Contexto.Ctx.HasAgente && Contexto.Ctx.PermissaoLiberada("EMITIRSenaSorte_WF")
					? ViewStates.Visible : ViewStates.Invisible;

				SenaSorteAct.gvdezenas.Visibility = (Dezenasx.Count == 1).ViewStateTrueVisibleFalseGone();
				SenaSorteAct.gvapostas.Visibility = (Dezenasx.Count > 1).ViewStateTrueVisibleFalseGone();
			}
		}

		/// <summary>
		/// Builds the confirmation text. Labels say "p/" (per bet) when there are several games,
		/// and the bet count is games times draws, e.g. 3 games on 2 draws gives 6. Each game is
		/// listed sorted as two-digit numbers such as "05 12 33".
		/// </summary>
		public string GetResumo()
		{
			var s = "Valor " + (Dezenasx.Count > 1 ? "p/" : " da") + " Aposta: " + VlApostaBruta.ToString("n2");

			s += Environment.NewLine + "Qtd Dezenas: " + Faixa.QtDezenas.ToString("00");
			s += Environment.NewLine + "Prêmio Máximo " + (Dezenasx.Count > 1 ? "p/" : " da") + " Aposta: " + VlPremioMaximo.ToString("#,##0.00");

			if (Extracoes.Count > 1)
				s += Environment.NewLine + "Qtd.Extrações: " + Extracoes.Count.ToString();
			if (Dezenasx.Count > 1 || Extracoes.Count>1)
				s += Environment.NewLine + "Qtd.Apostas: " + (Dezenasx.Count*Extracoes.Count).ToString();
			s += Environment.NewLine + "VALOR A PAGAR: " + VlAPagar.ToString("#,##0.00");

			s += Environment.NewLine;

			foreach (var ap in Dezenasx)
			{
				var sz = "";
				foreach (var d in ap.OrderBy(x => x))
				{
					if (sz == "")
						sz += d.ToString("00");
					else
						sz += " " + d.ToString("00");
				}
				s += Environment.NewLine + "Aposta: " + sz;
				s += Environment.NewLine;
			}

			return s;
		}

		/// <summary>
		/// Recalculates, then checks the request against the limits and requires every game to hold
		/// exactly FaixaSelecao numbers; any breach throws with a message for the user.
		/// </summary>
		public void Validar(EmitirSenaSorteReq r)
		{
			Calcular();
			if (r.VlApostaBruta < VlApostaMinima())
				throw new Exception("Vl Aposta Mínima: " + VlApostaMinima().ToString("n2"));

			if (r.VlApostaBruta > VlApostaMaxima())
				throw new Exception("Vl Aposta Máxima: " + VlApostaMaxima().ToString("n2"));

			if (r.VlPremioCotado > 999999999999999)
				throw new Exception("Vl Prm Máx Excedido-Reduza A Qtd de Odds");

			if (r.TxPremioCotado > 999999999999999)
				throw new Exception("Tx Prm Máx Excedida-Reduza A Qtd de Odds");

			foreach (var ap in Dezenasx)
			{
				if (ap.Count != r.FaixaSelecao)
					throw new Exception("Qtd Dezenas Inválida !!! Fx:" + r.FaixaSelecao + "+ Dez:" + ap.Count);
			}
		}

		public void SolicitarConfirmacaox(GActivity act)
		{
			// The confirmation callback starts a send that is not yet authorized as a repeat of
			// the previous bet.
			Aposta.SolicitarConfirmacaox(ENTipo.SS, act, GetResumo(), VlApostaBruta, Contexto.Ctx.PadraoAgenteLogado.TabelaSenaSorte.VlApostaAConfirmar, async (c) => {
				await EnviarRequisicao(act, c, false);
			}, "Enviando a Aposta");
		}

		public async Task EnviarRequisicao(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada)
		{
			try
			{
				// The service cost becomes the repasse and the values are recalculated before they
				// are copied into the request. A non-zero repasse is also reset when the cost
				// drops to zero.
				if (cfgconf.GetCustoServicos() > 0 || VlRepasse != 0)
				{
					VlRepasse = cfgconf.GetCustoServicos();
					Calcular();
				}

				var Req = new EmitirSenaSorteReq();
				Req.Origem = Origem;
				// The printer is tested before sending, so a printer failure aborts through the
				// catch before anything reaches the server.
				if (cfgconf.DestinoSlip == ENDestinoSlip.Impressao)
				{
					GToast.Show("Testando Impressora...", true, ToastLength.Short);
					await GPrinter.Criar("").TesteConexaoz();

					Req.ModeloImpressora = GPrinter.LoadModelo(Contexto.Ctx.Impressora);
				}
				else
				{
					Req.ModeloImpressora = BelroVan.Pcl.Dto.Impressora.ENModelo.Nenhuma;
				}

				Req.Localizacao = Utils.CriarLocalizacao();

				Req.ClienteId = 0;
				Req.AgenciaId = Contexto.Ctx.AuthResp.ConfigsAgente.Agencia.AgenciaId;
				Req.AgenteId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
				Req.UsuarioId = Contexto.Ctx.AuthResp.Identidade.UsuarioId;
				Req.Observacao = "";
				Req.ModoOperacao = Contexto.Ctx.ModoOperacao;
				Req.TipoApostaId = ENTipo.SS;
				Req.DestinoSlip = cfgconf.DestinoSlip;

				if (SenaSorteAct != null)
					Req.Referencia = SenaSorteAct.tvcliente.Text;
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

				Req.FaixaSelecao = Faixa.QtDezenas;
				Req.Selecoes = new List<List<int>>();

				foreach (var ap in Dezenasx)
				{
					// Sorted copies are sent, so the request and the duplicate hash do not depend
					// on the order of picks.
					Req.Selecoes.Add(ap.OrderBy(x => x).ToList());
				}

				Req.Extracoes = new List<long>();
				Req.Extracoes.AddRange(Extracoes.Select(x => x.EI));
				Req.Telefone = cfgconf.NumeroTelefone;
				Req.Processamento = cfgconf.GetProcessamento() ;
				Req.VersaoJogo = "1";

				// References containing "..." must not already exist on the server, except the one
				// that was recovered into this screen.
				if (Req.Referencia.Contains("...") && referenciarecuperada != Req.Referencia)
				{
					if (await Aposta.ReferenciaExiste(Req.Referencia, ENTipo.SS))
						throw new Exception("Cliente...Perfil Já Existe!!!");
				}

				Validar(Req);


				// The hash is computed before "#igualaut#" is appended and is compared with the
				// hash of the last successful send. A match without authorization asks the user,
				// and a confirmation re-enters this method with authorization set.
				string hashaposta = Extensions.GetMD5DuplicidadeHash(Req);
				if (Contexto.Ctx.ConfigApp.Load("hashultimaSS", "", true) == hashaposta)
				{
					if (apostaigualautorizada)
					{
						Req.Processamento = Req.Processamento + "#igualaut#";
					}
					else
					{
						Aposta.Ocupado = false;
						act.HideProgressDialog();
						Aposta.SolicitarConfirmacaoApostaIgual(act, async (c) => {
							await EnviarRequisicao(act, cfgconf, true);
						},
						async (c) => {

						});

						return;
					}
				}

				if (Contexto.Ctx.ModoOperacao == ENModoOperacao.Treinamento)
					GToast.Show("Aposta Em MODO TREINAMENTO", false);

				// The last document type is cleared before sending and set to "SS" only after
				// success.
				Contexto.Ctx.SaveTpUltDoc("");
				Req.Nsu2 = Contexto.Ctx.GetNsuNow();
				// Logs start empty for each new bet but are kept across retries of the same
				// request.
				logsenvio.Clear();
				await EnviarRequisicaoCore(act, cfgconf, apostaigualautorizada, hashaposta, Req, false);
			}
			catch (Exception exc)
			{
				GDialog.ShowErrorx(act, exc, "Falha Enviando a Aposta", "");
				act.HideProgressDialog();
				Aposta.Ocupado = false;
				AtualizarUi();
			}
		}

		/// <summary>
		/// Messages are collected only after a failed attempt, since the first entry is added in
		/// the failure path; they are sent once the bet succeeds or the user gives up.
		/// </summary>
		List<string> logsenvio = new List<string>();

		void EnviarLogsEnvio(EmitirSenaSorteReq Req, EmitirSenaSorteResp resp)
		{
			// Sends the collected messages from newest to oldest, using 0 as the id when there is
			// no response.
			for (var i = logsenvio.Count-1; i >= 0; i--)
			{
				if (resp == null)
					Aposta.EnviarLog(0, logsenvio[i], Req.Nsu2);
				else
					Aposta.EnviarLog(resp, logsenvio[i], Req.Nsu2);
			}
		}

		/// <summary>
		/// enviada separates failures before the server accepted the bet, which offer a retry, from
		/// failures afterwards, which only tell the user the bet is registered.
		/// </summary>
		async Task EnviarRequisicaoCore(GActivity act, ConfigConfirmacaoAposta cfgconf, bool apostaigualautorizada, string hashaposta, EmitirSenaSorteReq Req, bool retry)
		{
			bool enviada = false;
			try
			{
				if (retry)
				{
					// The failure path hid the progress dialog, so a retry shows it again.
					act.ShowProgressDialog("Enviando a Aposta", true);
				}

				if (logsenvio.Count > 0)
					logsenvio.Add("Nova tentativa de envio da aposta para o servidor");

				var Resp = await Contexto.Ctx.RestClient.Post<EmitirSenaSorteReq, EmitirSenaSorteResp>("api/v1/root/aposta/emitir/SenaSorte", Req);
				enviada = true;

				Aposta.Ocupado = false;

				if (logsenvio.Count > 0)
				{
					logsenvio.Add("Resposta do servidor agora chegou no tablet ok");
					EnviarLogsEnvio(Req, Resp);
				}

				// For an authorized repeat, both this response and the stored previous one are
				// logged; a logging error only raises a toast.
				if (apostaigualautorizada)
				{
					try {
					Aposta.EnviarLog(Resp, "Aposta igual a anterior confirmada p/agente [igualant:sim]", "");
						var ultimaaposta = Utils.DeserializeFromString<EmitirSenaSorteResp>(Contexto.Ctx.ConfigApp.Load("ultimaSSresp", null,true));
						Aposta.EnviarLog(ultimaaposta, "Aposta igual a posterior confirmada p/agente [igualpost:sim]", "");
					} catch (Exception exc) { GToast.Show(exc, "Logando Igual Autorizada", true, true); }
				}

				// The response and hash are stored only after success, so the next identical bet
				// triggers the repeat confirmation.
				Contexto.Ctx.ConfigApp.Save("ultimaSSresp", Utils.SerializeToString(Resp, Formatting.None), true);
				Contexto.Ctx.SaveTpUltDoc("SS");
				Contexto.Ctx.ConfigApp.Save("hashultimaSS", hashaposta, true);

				var nas = "Localizadores:\n";
				foreach (var d in Resp.Detalhes)
				{
					nas += Utils.GetMascaraLocalizador(d.Localizador) + "\n";
				}

				GToast.Show("Aposta: " + nas + "\n" + "Sld Disp:" + Resp.SaldoLimite.ToString("n2"), true);

				ResetAposta(Req);
				await DirecionarSlip(act, Resp, false, "");
				act.HideProgressDialog();

				// Only the first detail's processing result is handled.
				Aposta.TratarRetornoProcessamento(Resp.Detalhes[0]);
			}
			catch (Exception exc)
			{
				if (enviada)
				{
					act.HideProgressDialog();
					Aposta.Ocupado = false;
					GToast.Show(exc, "Aposta registrada no servidor", true);
					return;
				}

				logsenvio.Add("Houve um erro enviando a aposta para os nosso servidores." + exc.Message + " " + exc.StackTrace);

				act.HideProgressDialog();
				Aposta.Ocupado = false;
				GDialog.ShowOptions(act, "Houve um erro enviando a aposta para os nosso servidores." + Environment.NewLine + Environment.NewLine +
					exc.Message, "Atenção!!!", "Repetir", async () =>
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
		/// Chooses the slip route from the first detail's destination. A link share lists each
		/// draw's date and its lookup URL.
		/// </summary>
		public static async Task DirecionarSlip(GActivity act, EmitirSenaSorteResp rs, bool reimprimindo, string motivo)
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
				await Aposta.CompartilharLinkx(act, rs.Detalhes.Select(x => x.ApostaId).ToList(), "Sena do Zenvivik\n" +
																		   string.Join("", rs.Detalhes.Select(x => "Extração em " + x.ExtracaoData.ToString("dd/MM HH:mm") + "\n " +
																				   x.UrlConsulta + "\n\n").ToList()), reimprimindo,"");
			}
		}

		/// <summary>
		/// Downloads one image per ApostaId, keyed by that id. Retrying calls this again with the
		/// reprint flag set, which changes the log text.
		/// </summary>
		static async Task CompartilharImagem(GActivity act, EmitirSenaSorteResp rs, bool reimprimindo, string motivo)
		{
			string logmsg = (reimprimindo ? "Recompartilhamento" : "Compartilhamento") + (motivo == "" ? "" : " [mot:" + motivo + "]");

			try
			{
				GToast.Show("Baixando imagens...", true, ToastLength.Short);

				Aposta.EnviarLog(rs, logmsg + " [selecionou compartilhar imagem]", "");
				var urls = new Dictionary<string, string>();
				foreach (var d in rs.Detalhes)
				{
					urls.Add(d.ApostaId.ToString(), string.Format("api/v1/resources/apostas/{0}/png", d.ApostaId));
				}

				await Utils.ShareImagesx(act, urls, "Apostas", "");

				Aposta.EnviarLog(rs, logmsg + " [fin:ok]", "");
				act.HideProgressDialog();
			}
			catch (Exception e)
			{
				Aposta.EnviarLog(rs, logmsg + " [err:erro compartilhando]", "");
				act.HideProgressDialog();
				Utils.Nada(e);
				GDialog.ShowOptions(act, "Erro Compartilhando Aposta", "PLAY bet", "Repetir", async () =>
				{
					act.ShowProgressDialog("Compartilhando a Aposta", true);
					await CompartilharImagem(act, rs, true, motivo);
				}, "Desistir", () =>
				{
					Aposta.EnviarLog(rs, logmsg + " [fin:desistiu]", "");
				});
			}
		}

		/// <summary>
		/// Asks the screen to start a new bet; it does nothing without a screen.
		/// </summary>
		void ResetAposta(EmitirSenaSorteReq Req)
		{
			if (SenaSorteAct != null)
			{
				SenaSorteAct.EmitirAposta();
			}
		}

		/// <summary>
		/// Prints one slip per detail. A detail on the first detail's draw gets -1 as the first
		/// printer argument, otherwise 1, and a detail on the last detail's draw gets -1 as the
		/// second, otherwise 0.
		/// </summary>
		static async Task Imprimir(GActivity act, EmitirSenaSorteResp rs, bool reimprimindo, string motivo)
		{
			string logmsg = (reimprimindo ? "Reimpressão" : "Impressão") + (motivo == "" ? "" : " [mot:" + motivo + "]");
			try
			{
				GToast.Show("Imprimindo...", true, ToastLength.Short);
				foreach (var d in rs.Detalhes)
				{
					int corteesquerdo = d.ExtracaoId == rs.Detalhes.First().ExtracaoId ? -1 : 1;
					int lidoorientado = d.ExtracaoId == rs.Detalhes.Last().ExtracaoId ? -1 : 0;

					await GPrinter.Criar("").Imprimir(d.Slip.Script, false, reimprimindo, corteesquerdo, lidoorientado);
				}

				Aposta.EnviarLog(rs, logmsg + " [fin:ok]", "");
				act.HideProgressDialog();
			}
			catch (Exception e)
			{
				Aposta.EnviarLog(rs, logmsg + " [err:erro imp]", "");
				act.HideProgressDialog();
				Utils.Nada(e);
				GDialog.ShowOptions(act, "Erro Imprimindo", "PLAY bet", "Repetir", async () =>
				{
					act.ShowProgressDialog("Imprimindo a Aposta", true);
					await Imprimir(act, rs, true, motivo);
				}, "Desistir", () =>
				{
					Aposta.EnviarLog(rs, logmsg + " [fin:desistiu]", "");
				});
			}
		}
	}
}
