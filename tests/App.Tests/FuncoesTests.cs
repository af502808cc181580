/*
 * Drives the shared device through DeviceFixture as a person would: each fact logs on (Entrar or
 * Produto for the agent 33333, PainelSupervisor or Agencia for the supervisor 22222), reaches a
 * job by finding the row number of a menu item, tile or list entry in the screen dump, acts, and
 * asserts on the returned screen and on the "printed" text. Every fact ends in a finally with
 * fx.Voltar, so the next one starts from the main or logon screen. All facts share one device and
 * one back-end, and their data changes as they run, so balance checks read the value before acting
 * and compare after. Amounts are read and written in pt-BR form, and SMS tokens are taken from the
 * back-end's output through ServerLine.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Text.RegularExpressions;
using Xunit;

namespace App.Tests
{
	/// <summary>
	/// The agent's and the supervisor's jobs other than selling, each followed on the device as a person does it: log on,
	/// open the job from its menu, do it, and read the screen and the printer. The bets to pay and to cancel are ones the
	/// back-end's data file starts with (Zoo 1000000000903 prized, Lotinha 1000000000902 open; Lotinha 1000000000901,
	/// prized, no test pays).
	/// </summary>
	[Collection("device")]
	public class FuncoesTests
	{
		/// <summary>
		/// The one password of every login used here; it is also typed again when a job asks for
		/// confirmation and is expected inside the Jobs page URL.
		/// </summary>
		const string Senha = "TEST_PASSWORD_PLACEHOLDER";
		readonly DeviceFixture fx;
		/// <summary>
		/// xUnit injects the collection fixture, so every class in the "device" collection shares
		/// this device and server and runs one after another, each seeing what the others changed.
		/// </summary>
		public FuncoesTests(DeviceFixture fx) { this.fx = fx; }

		string Do(string comando) => fx.Device.Do(comando);

		/// <summary>Logs on and picks the Bluetooth printer, ending on the main screen.</summary>
		string Entrar(string login)
		{
			// Logon returns the screen left after the password is typed, which may still carry the
			// logon's question or message.
			var s = fx.Logon(login, Senha);
			// A tile's visibility that throws empties the main grid with a "03-" toast.
			Assert.DoesNotContain("toast: 03-", s);
			// When the logon's question offers SIM, answering it opens the printer list; otherwise
			// the list is opened from the right menu's "Impressoras". Both paths are expected to
			// reach the list lv, whose row 0 is picked.
			if (s.Contains("[SIM]")) Do("button SIM");
			else Menu("Impressoras");
			s = Do("item lv 0");
			// Picking the printer must land on the main screen; anything else fails here, before
			// the caller's steps.
			Assert.StartsWith("== MainActivity", s);
			return s;
		}

		/// <summary>Taps an item of the menu the action bar opens on the right.</summary>
		string Menu(string item) => Do("item appfloatleftmenu_content_lv " + DeviceFixture.Row(Do("tap appactionbar_ivrightmenu"), item));

		/// <summary>Taps the tile of a grid of jobs (the panels' gvacoes).</summary>
		string Tile(string titulo, string grid = "gvacoes") => Do("item " + grid + " " + DeviceFixture.Row(fx.Device.Screen(), titulo));

		/// <summary>
		/// Jobs that confirm the password first show a field etvalor; this types it and confirms,
		/// returning the screen the job opens on.
		/// </summary>
		string ConfirmarSenha()
		{
			Do("type etvalor " + Senha);
			return Do("tap btok");
		}

		/// <summary>The value a view shows, e.g. "R$ 150,00" of tv_saldoagencia.</summary>
		static string Texto(string screen, string id) => Regex.Match(screen, id + @" \w+ ""([^""]*)""").Groups[1].Value;

		/// <summary>
		/// Takes the first amount shaped like 4.000,00 from the view's text and reads it in pt-BR,
		/// where "." groups thousands and "," marks decimals: "R$ 4.000,00" gives 4000.00. If the
		/// view or amount is absent the match is empty and decimal.Parse throws FormatException.
		/// </summary>
		static decimal Valor(string screen, string id) =>
			decimal.Parse(Regex.Match(Texto(screen, id), @"-?[\d.]+,\d\d").Value, new System.Globalization.CultureInfo("pt-BR"));

		/// <summary>
		/// The reverse of Valor for comparisons with screen and printer text: 1234.5 gives
		/// "1.234,50", and a negative value gets a leading "-".
		/// </summary>
		static string Brl(decimal v) => v.ToString("#,##0.00", new System.Globalization.CultureInfo("pt-BR"));

		/// <summary>The last number of the SMS the back-end sends to the client's phone (the stand-in writes it to its output).</summary>
		string Sms(string texto) => fx.ServerLine(texto).Split(' ').Last();

		// ---------------- agent 33333 ----------------

		/// <summary>A product's screen, whose right menu holds the agent's common jobs.</summary>
		string Produto()
		{
			var s = Entrar("33333");
			// Icons of the main grid show as "@name" in the dump, so the row is found by the
			// icon's name.
			return Do("item mainact_gridviewmenu " + DeviceFixture.Row(s, "@lotinha"));
		}

		[Fact]
		public void ResultadosShowTheDrawsOfTheKindChosen()
		{
			try
			{
				Produto();
				Menu("Consultar Resultados");
				var s = Do("tap btextracao");
				// DeviceFixture.Row matches the whole quoted text, so this picks the row reading
				// exactly "Lt" and not a longer name starting with it.
				Do("item lvitens " + DeviceFixture.Row(s, "Lt"));
				Do("tap btok");
				s = Do("tap btcons");
				Assert.StartsWith("== ConsultaResultadosExtracaoAct", s);
				Assert.Contains("tvtipo TextView \"*** Lt\"", s);
				Assert.Contains("1 - 02 03 04 05 07 08 09 12 13 14 16 18 19 20 22", s);
				// Only the kind chosen is listed; S6 draws, also in the data, must not appear.
				Assert.DoesNotContain("*** S6", s);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void CancelamentoCancelsTheOpenBetAndTheConsultationShowsItCancelled()
		{
			try
			{
				Produto();
				Menu("Cancelamento de Aposta");
				var s = ConfirmarSenha();
				Assert.StartsWith("== CancelamentoApostaAct", s);
				// Typing the locator loads the bet; it has to be open to be cancelled, and after
				// this test it stays cancelled for every later one.
				s = Do("type etloc 1000000000902");
				Assert.Contains("Status.......: Aberta", s);
				Do("type etmot cliente desistiu da aposta");
				Do("tap btcancelar");
				// The cancel asks for confirmation; Sim sends it and returns the success dialog
				// with the locator.
				s = Do("button Sim");
				Assert.Contains("Cancelamento de Aposta Registrado Com Sucesso\nLoc:1000000000902", s);
				Do("button Fechar");
				// Consulting the same locator afterwards proves the back-end, not just the screen,
				// holds the new status.
				Menu("Consultar Aposta");
				Do("type etvalor 1000000000902");
				s = Do("tap btok");
				Assert.Contains("Status.......: Cancelada", s);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void PagamentoPaysThePrizeAndTheStatementShowsThePayment()
		{
			try
			{
				Produto();
				var s = Menu("Pagamento de Prêmio");
				Assert.StartsWith("== PagamentoPremioAct", s);
				// Its Milhar 9455 (1,00) hit the 1st prize and pays the table's factor, 4.000; its Grupo 05 missed.
				s = Do("type etloc 1000000000903");
				Assert.Contains("Status.......: Premiada", s);
				Assert.Contains("tvvlpremio TextView \"A Pagar: R$ 4.000,00\"", s);
				Do("tap btpagar");
				// Sim confirms the payment dialog opened by btpagar.
				s = Do("button Sim");
				Assert.Contains("Pagamento Registrado Com Sucesso\nLoc:1000000000903\nValor: R$ 4.000,00", s);
				Do("button Fechar");
				Menu("Últimas Transações");
				s = Do("tap btvisualizar");
				Assert.Contains("Pagamento prêmio 1000000000903", s);
				// The statement lists the payment as a debit of the full prize.
				Assert.Contains("-4.000,00 DB", s);
			}
			finally { fx.Voltar(); }
		}

		/// <summary>Client deposit or withdrawal: the client by phone, then the amount (its field's action key goes on).</summary>
		void ClienteEValor(string telefone, string valor)
		{
			// btsim accepts the client found by the phone; typing the amount is what moves on,
			// through the field's action key.
			Do("type ettelefone " + telefone);
			Do("tap btsim");
			Do("type etvalor " + valor);
		}

		[Fact]
		public void DepositoPrintsTheReceiptWithTheClientsNewBalance()
		{
			try
			{
				Produto();
				Menu("Depósito Site AE");
				ClienteEValor("11999990002", "30");
				// Screen reads the device without acting, showing the confirmation dialog with the
				// client and amount.
				Assert.Contains("Cliente: Fábio Cliente\nValor do Depósito:30,00", fx.Device.Screen());
				Do("button CONFIRMAR");
				ConfirmarSenha();
				// The printed text can hold earlier receipts; the new balance of 30,00 after a
				// deposit of 30,00 means this client is expected to start from zero.
				var p = Do("printed");
				Assert.Contains("DEPÓSITO", p);
				Assert.Contains("Fábio Cliente\nValor: 30,00\nSaldo: 30,00", p);
				// The same deposit again is caught and offers the reprint of the last one.
				Menu("Depósito Site AE");
				ClienteEValor("11999990002", "30");
				Do("button CONFIRMAR");
				// A second deposit of the same client and amount is caught after the password, not
				// saved again.
				Assert.Contains("Depósito Igual ao Anterior", ConfirmarSenha());
				Do("button Reimprimir");
				Do("tap btok");
				// Only the part after the last DEPÓSITO heading is checked, so the original
				// receipt printed above cannot satisfy the match.
				Assert.Matches("REIMPRESSAO.*\n(.*\n)*Fábio Cliente\nValor: 30,00", Do("printed").Split("DEPÓSITO").Last());
				Menu("Últimas Transações");
				Assert.Contains("Depósito cliente Fábio Cliente", Do("tap btvisualizar"));
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void SaqueWithTheTokenOfTheClientsSmsPrintsTheReceipt()
		{
			try
			{
				Produto();
				Menu("Saque Site AE");
				// Withdrawal asks the password before the client, unlike deposit, which asks it
				// after.
				ConfirmarSenha();
				ClienteEValor("11999990001", "20");
				var s = Do("button CONFIRMAR");
				// The token layout appearing means the back-end has sent the client's SMS and
				// waits for its token.
				Assert.Contains("llcoletartoken LinearLayout\n", s);
				// Sms waits on the server's output lines, up to 10 seconds each, for the one
				// mentioning the withdrawal token and takes its last word; without such a line
				// ServerLine throws TimeoutException.
				Do("type ettoken " + Sms("token do saque"));
				Do("button CONFIRMAR");
				var p = Do("printed");
				Assert.Contains("SAQUE", p);
				Assert.Contains("Eva Cliente\nValor: 20,00", p);
				// Reimpressão reprints the last receipt, here the withdrawal, under a REIMPRESSAO
				// header.
				Menu("Reimpressão");
				ConfirmarSenha();
				Do("tap btok");
				Assert.Matches("REIMPRESSAO.*\n(.*\n)*Eva Cliente\nValor: 20,00", Do("printed").Split("SAQUE").Last());
				Menu("Últimas Transações");
				Assert.Contains("Saque cliente Eva Cliente", Do("tap btvisualizar"));
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void RegistroRegistersTheClientWhomTheDepositThenFindsByPhone()
		{
			try
			{
				Produto();
				Menu("Registro Site AE");
				ConfirmarSenha();
				Do("type ettelefone 11988887777");
				Do("type etnome Gabriel Cliente Novo");
				Do("tap btsim");
				Do("type etsenha segredo1");
				Do("type etsenha2 segredo1");
				// Typing the SMS token completes the registration; the name comes back in
				// capitals.
				var s = Do("type ettokentelefone " + Sms("token do registro"));
				Assert.Contains("Cliente Registrado: GABRIEL CLIENTE NOVO\nTelefone:11988887777", s);
				Do("button OK");
				Menu("Depósito Site AE");
				// Typing the new phone in the deposit screen is enough to show the client found,
				// without an amount.
				Assert.Contains("tvcliente TextView \"GABRIEL CLIENTE NOVO\"", Do("type ettelefone 11988887777"));
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void OpcoesDaAgenciaShowTheBalanceAndTheAccountingDraftEndsOnIt()
		{
			try
			{
				Entrar("33333");
				Menu("Opções da Agência");
				var s = ConfirmarSenha();
				Assert.StartsWith("== PainelAgenciaAct", s);
				Assert.Contains("tv_nomeagencia TextView \"Agência Centro\"", s);
				// Kept as text, so the draft's final balance must match the panel's exactly as
				// shown, format included.
				var saldo = Texto(s, "tv_saldoagencia");
				s = Tile("Prestação de Contas");
				// The agent's accounting opens as a draft, "Rasc PC"; the supervisor's in
				// PrestarContas opens as "PC".
				Assert.StartsWith("== CriarPrestacaoContasAct: Rasc PC", s);
				Assert.Equal(saldo, Texto(s, "tvsldfinval"));
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void AjudaOpensTheHelpPageOfTheServer()
		{
			try
			{
				var s = Entrar("33333");
				s = Do("item mainact_gridviewmenu " + DeviceFixture.Row(s, "@ajuda"));
				// The page's address is built from the ServerUrl the logon pointed the app at.
				Assert.Contains("webview WebView \"" + fx.ServerUrl + "/pub/ajudav.html | Ajuda\"", s);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void RegrasOpensTheRulesPageOfTheServer()
		{
			try
			{
				var s = Entrar("33333");
				s = Do("item mainact_gridviewmenu " + DeviceFixture.Row(s, "@regras"));
				Assert.Contains("webview WebView \"" + fx.ServerUrl + "/pub/regras.html | Regras\"", s);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void DestaquesShowTheServersPicturesAndOpenTheirPages()
		{
			try
			{
				var s = Entrar("33333");
				// Both pictures of the pager come from the back-end as 1x1 bitmaps.
				Assert.Contains("mainact_vwpdestaques ViewPager\n    #0\n      - ImageView \"bitmap 1x1\"\n    #1\n      - ImageView \"bitmap 1x1\"", s);
				Assert.Contains("iv ImageView \"bitmap 1x1\"", Do("item mainact_vwpdestaques 0"));
				Do("tap iv");
				// Page 1 of the pager opens the rules page in its own WebView, wv.
				Assert.Contains("wv WebView \"" + fx.ServerUrl + "/pub/regras.html | Regras\"", Do("item mainact_vwpdestaques 1"));
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void NovidadesOpenWhenTheLogonMessageAnnouncesThem()
		{
			try
			{
				// Agent 55555's logon message speaks of "#novidades".
				var s = fx.Logon("55555", Senha);
				// Logon is called directly rather than Entrar, which would answer the dialog with
				// SIM or open the printers; OK must lead to the news page.
				Assert.Contains("-- dialog: Logon | Confira as #novidades da semana", s);
				s = Do("button OK");
				Assert.StartsWith("== NovidadesAgenteAct", s);
				Assert.Contains("webview WebView \"" + fx.ServerUrl + "/pub/novidadesagente.html | Novidades do Agente\"", s);
			}
			finally { fx.Voltar(); }
		}

		// ---------------- supervisor 22222 ----------------

		string PainelSupervisor()
		{
			var s = Entrar("22222");
			// He sells nothing: the main grid holds just Regras and Ajuda.
			Assert.Equal(new[] { "@regras", "@ajuda" }, Regex.Matches(s.Split("mainact_gridviewmenu")[1].Split("mainact_vwpdestaques")[0], @"iv ImageView ""(@\w+)""").Select(m => m.Groups[1].Value));
			s = Menu("Opções do Supervisor");
			Assert.StartsWith("== PainelSupervisorAct", s);
			return s;
		}

		/// <summary>The supervisor's panel of an agency, from his list of agencies (refreshed first).</summary>
		string Agencia(string nome)
		{
			PainelSupervisor();
			Tile("Agências");
			// The refresh reloads the agencies from the back-end before a row is looked up, so a
			// list left from an earlier run does not count.
			var s = Do("tap @nsm_refresh");
			s = Do("item listagencias " + DeviceFixture.Row(s, nome));
			Assert.Contains("tv_nomeagencia TextView \"" + nome + "\"", s);
			return s;
		}

		[Fact]
		public void AgenciasListsTheSupervisorsAgencies()
		{
			try
			{
				PainelSupervisor();
				Tile("Agências");
				var s = Do("tap @nsm_refresh");
				Assert.Contains("selagenciaitem_tvagencia TextView \"Agência Centro\"", s);
				Assert.Contains("selagenciaitem_tvagencia TextView \"Agência Norte\"", s);
			}
			finally { fx.Voltar(); }
		}

		/// <summary>A supply to the agency, as the dialog takes it; the panel's balance after it.</summary>
		string Suprimento(decimal valor)
		{
			Tile("Suprimento");
			// Whole amounts such as 25 or 200 turn into plain digits, the form the field takes.
			Do("type telax_suprimento_etvl " + valor);
			var s = Do("tap telax_suprimento_bintok");
			Assert.Contains("Suprimento Registrado Com Sucesso", s);
			// OK closes the success dialog and returns the agency panel with its new balance.
			return Do("button OK");
		}

		[Fact]
		public void SuprimentoAddsToTheAgencysBalanceAndPrintsTheReceipt()
		{
			try
			{
				var antes = Valor(Agencia("Agência Norte"), "tv_saldoagencia");
				var s = Suprimento(25);
				// Compared with the balance read just before, since earlier tests of the
				// collection change Agência Norte's balance.
				Assert.Equal(antes + 25, Valor(s, "tv_saldoagencia"));
				var p = Do("printed");
				Assert.Contains("SUPRIMENTO", p);
				Assert.Contains("Agência Norte\nCarlos Supervisor\nValor: 25,00", p);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void RetiradaTakesFromTheAgencysBalanceAndPrintsTheReceipt()
		{
			try
			{
				var antes = Valor(Agencia("Agência Norte"), "tv_saldoagencia");
				Tile("Retirada");
				Do("type etvl 40");
				Do("type etobs recolhido");
				var s = Do("tap btok");
				Assert.Contains("Retirada Registrada Com Sucesso", s);
				Assert.Equal(antes - 40, Valor(s, "tv_saldoagencia"));
				Assert.Contains("RETIRADA", Do("printed"));
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void AcordoReplacesTheAgencysBalanceWithTheAmountAgreed()
		{
			try
			{
				Agencia("Agência Norte");
				Suprimento(200);
				Tile("Acordo");
				Do("type etvlacordo 100");
				Do("type etvlparcela 50");
				Do("tap rbtpmensal");
				Do("type etdia 10");
				Do("type ethistorico Acordo de teste mensal");
				// bt1 sends the agreement and OK closes its dialog, leaving the panel with the
				// agreed amount as balance.
				Do("tap bt1");
				var s = Do("button OK");
				Assert.Contains("Acordo Registrado Com Sucesso", s);
				Assert.Equal("R$ 100,00", Texto(s, "tv_saldoagencia"));
				Assert.Contains("Parcela: 50,00 MENSAL-10", Do("printed"));
				// The receipt's own dialog is closed before the tile grid can be used again.
				Do("button OK");
				s = Tile("Acordos");
				Assert.Contains("\"Freq Debitos: MENSAL-10\"", s);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void AlterarLimiteShowsTheNewLimitOnThePanel()
		{
			try
			{
				Agencia("Agência Norte");
				Tile("Alterar Limite");
				Do("type etvllimnovo 4000");
				Do("type etvllimextranovo 600");
				Do("type etobs aumento de limite");
				var s = Do("tap ok");
				Assert.Contains("Limite Alterado Com Sucesso", s);
				// The panel shows the limit as the base plus the extra limit.
				Assert.Contains("tv_limiteagencia TextView \"R$ 4.000,00 + 600,00\"", s);
			}
			finally { fx.Voltar(); }
		}

		/// <summary>Closes the agency's accounting; the panel again after it.</summary>
		string PrestarContas()
		{
			var s = Tile("Prestação de Contas");
			Assert.StartsWith("== CriarPrestacaoContasAct: PC", s);
			// The accounting screen must open without the message asking to update the version.
			Assert.DoesNotContain("Atualize a Versão", s);
			Do("tap ivfinalizar");
			s = Do("button Sim");
			Assert.Contains("-- dialog: Prestação de Contas | P.Contas:", s);
			return Do("button OK");
		}

		[Fact]
		public void PrestacaoDeContasPrintsTheAccountingAndListsItOnThePanel()
		{
			try
			{
				var saldo = Valor(Agencia("Agência Norte"), "tv_saldoagencia");
				var s = PrestarContas();
				Assert.StartsWith("== PainelAgenciaAct", s);
				// Searched only from lv_prestacoes on, so the panel's own balance above the list
				// cannot satisfy it: the new accounting's row must show the balance read before
				// closing.
				Assert.Contains(Brl(saldo) + "\"", s.Substring(s.IndexOf("lv_prestacoes", StringComparison.Ordinal)));
				var p = Do("printed");
				Assert.Contains("PRESTAÇÃO DE CONTAS", p);
				Assert.Contains("Saldo final: " + Brl(saldo), p);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void ApanhaCollectsThePendingAccountingsAndZeroesTheBalance()
		{
			try
			{
				// Two accountings, a supply between them; collected together, each takes its own amount.
				Agencia("Agência Norte");
				PrestarContas();
				Suprimento(10);
				PrestarContas();
				var s = Tile("Apanha");
				// Every row number after LVLista counts as a pending accounting, and each is
				// tapped so all are collected together.
				var pendentes = Regex.Matches(s.Substring(s.IndexOf("LVLista", StringComparison.Ordinal)), @"#(\d+)").Count;
				for (int i = 0; i < pendentes; i++) Do("item LVLista " + i);
				s = Do("tap BConfirmar");
				Assert.Contains("-- dialog: Apanha | Apanha:", s);
				Assert.Contains("APANHA", Do("printed"));
				s = Do("button OK");
				Assert.Equal("R$ 0,00", Texto(s, "tv_saldoagencia"));
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void SaldoAgenciaListsTheBalanceOfEachAgency()
		{
			try
			{
				PainelSupervisor();
				var s = Tile("Saldo Agência");
				Assert.StartsWith("== ConsultaContaTesourariaSaldoAgenciaAct", s);
				// Agency names are cut short on this screen, "Agência Centro" showing as "Agência
				// Cent".
				Assert.Contains("tvconta1 TextView \"Agencia: Agência Cent S Cta..:", s);
				Assert.Contains("tvconta1 TextView \"Agencia: Agência Nort S Cta..:", s);
				Assert.Contains("tvfootergeral2 TextView \"  Qtd.Agt: 2", s);
				// Agência Centro's first row shows at least the 900,00 its prized Lotinha bet waits to be paid.
				Assert.True(Valor(s, "tvconta3") >= 900, Texto(s, "tvconta3"));
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void BorderoSendsTheSupervisorsStatementAndPrintsIt()
		{
			try
			{
				PainelSupervisor();
				var s = Tile("Borderô");
				Assert.StartsWith("== CriarBorderoSupervisorsAct", s);
				s = Do("tap btcalcular");
				Assert.Contains("\"Sld Conta..:", s);
				Do("tap btfinalizar");
				s = Do("button Enviar");
				Assert.Contains("-- dialog: Borderô | Borderô:", s);
				var p = Do("printed");
				Assert.Contains("BORDERÔ", p);
				Assert.Contains("Carlos Supervisor", p);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void TransferenciaMovesFromTheSupervisorsAccountToTheCash()
		{
			try
			{
				// The supervisor's own balance, shown on his panel, is the one the transfer takes
				// from.
				var antes = Valor(PainelSupervisor(), "tv_saldosupervisor");
				Tile("Transferência");
				Do("type telax_transferencia_etvl 50");
				var s = Do("tap telax_transferencia_bintransferirok");
				Assert.Contains("Transferência Criada Com Sucesso", s);
				Assert.Equal(antes - 50, Valor(s, "tv_saldosupervisor"));
				Assert.Contains("Carlos Supervisor\nCaixa Central\nValor: 50,00", Do("printed"));
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void ResumoDiarioListsTheAgenciesOfTheDay()
		{
			try
			{
				PainelSupervisor();
				Tile("Resumo Diário");
				var s = Do("tap btvisualizar");
				Assert.Contains("\"Carlos Supervisor\"", s);
				Assert.Matches("\"Agência Norte Créd [\\d.,]+ Déb [\\d.,]+ Saldo -?[\\d.,]+\"", s);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void JobsOpensTheRequestsPageOfTheServer()
		{
			try
			{
				PainelSupervisor();
				var s = Tile("Jobs");
				// The page's address carries the supervisor's login and password as tl and ts.
				Assert.Contains("webView1 WebView \"" + fx.ServerUrl + "/jobs/solicitacoes?tl=22222&ts=" + Senha + "&tu=1 | Solicitações\"", s);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void NovidadesOpensTheSupervisorsNewsPage()
		{
			try
			{
				PainelSupervisor();
				var s = Tile("Novidades");
				Assert.Contains("webview WebView \"" + fx.ServerUrl + "/pub/novidadessupervisor.html | Novidades do Supervisor\"", s);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void ApostasListsTheBetsSoldInTheSupervisorsAgenciesByTheAgentChosen()
		{
			try
			{
				PainelSupervisor();
				// Every status is chosen at first, and the picker says so.
				Assert.Contains("btstatus Button \"Todos\"", Tile("Apostas"));
				// The data file's bet of today, sold by Ana Agente in Agência Centro.
				Assert.Contains(" LT 1000000000902 ", Do("tap btcons"));
				var s = Do("tap btagente");
				Do("item gv " + DeviceFixture.Row(s, "Beto Agente"));
				s = Do("tap btcons");
				// Filtered by another agent, Ana Agente's bet drops out.
				Assert.DoesNotContain("1000000000902", s);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void LeituristasSupplyGoesToTheReadersBalance()
		{
			try
			{
				Entrar("22222");
				Menu("Leituristas");
				// The sync action reloads the readers from the back-end before the row is looked
				// up.
				var s = Do("tap @ic_sync");
				s = Do("item selsup_lvsearch " + DeviceFixture.Row(s, "Dora Leiturista"));
				Assert.Contains("tv_nomesupervisor TextView \"Dora Leiturista\"", s);
				var antes = Valor(s, "tv_saldosupervisor");
				Tile("Suprimento");
				// The readers' Suprimento tile opens the transfer dialog, so its ids are the ones
				// typed here.
				Do("type telax_transferencia_etvl 20");
				s = Do("tap telax_transferencia_bintransferirok");
				Assert.Contains("Transferência Criada Com Sucesso", s);
				// The amount is added to the reader's balance on the panel shown after the
				// transfer.
				Assert.Equal(antes + 20, Valor(s, "tv_saldosupervisor"));
			}
			finally { fx.Voltar(); }
		}
	}
}
