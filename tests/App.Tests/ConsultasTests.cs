using System;
using System.Linq;
using System.Text.RegularExpressions;
using Xunit;

namespace App.Tests
{
	/// <summary>
	/// The consultations, each as a person does it on the device: log on as the agent 33333, open a product from the main
	/// menu, then the consultation from its right menu, choose and read the screen. What is shown is what the back-end's
	/// data file holds: yesterday's draws with their results, the finished raffle and pools, the events and their odds.
	/// </summary>
	[Collection("device")]
	public class ConsultasTests
	{
		const string Senha = "TEST_PASSWORD_PLACEHOLDER";
		readonly DeviceFixture fx;
		public ConsultasTests(DeviceFixture fx) { this.fx = fx; }

		/// <summary>Yesterday as the result lists show it; the default period of the results screens starts then.</summary>
		static readonly string Ontem = DateTime.Today.AddDays(-1).ToString("dd/MM");

		string Do(string comando) => fx.Device.Do(comando);

		string Menu(string item) => Do("item appfloatleftmenu_content_lv " + DeviceFixture.Row(Do("tap appactionbar_ivrightmenu"), item));

		/// <summary>The row of the list whose text starts with the words, e.g. a draw "Zoo PT 14/12/26 14:20".</summary>
		static int Linha(string screen, string comeco)
		{
			var upto = screen.Substring(0, screen.IndexOf("\"" + comeco, StringComparison.Ordinal));
			return int.Parse(Regex.Matches(upto, @"#(\d+)").Last().Groups[1].Value);
		}

		/// <summary>Logs on as the agent, leaves the printer unchosen and opens the product of the main-menu icon; then the consultation of its right menu, when one is named.</summary>
		string Abrir(string icone, string consulta = null)
		{
			var s = fx.Logon("33333", Senha);
			if (s.Contains("[NÃO]")) s = Do("button NÃO");
			Assert.StartsWith("== MainActivity", s);
			s = Do("item mainact_gridviewmenu " + DeviceFixture.Row(s, "@" + icone));
			// The animal game opens on its choice of game: closed, its menu shows.
			if (s.Contains("gv_icones")) s = Do("back");
			return consulta == null ? s : Menu(consulta);
		}

		/// <summary>A results screen of the four-digit draws: picks yesterday's draw of the name in its picker and shows it; given the
		/// period's button, the period is first set to the day before yesterday alone, and that day's draw is picked.</summary>
		string ResultadoDoSorteio(string icone, string seletor, string mostrar, string sorteio, string periodo = null)
		{
			var s = Abrir(icone, "Consultar Resultados");
			var dia = DateTime.Today.AddDays(periodo == null ? -1 : -2);
			if (periodo != null)
				foreach (var passo in new[] { "tap " + periodo, "tap btinicial", "date " + dia.ToString("dd/MM/yyyy"), "tap btfinal", "date " + dia.ToString("dd/MM/yyyy"), "tap btconfirmar" })
					Do(passo);
			s = Do("tap " + seletor);
			Do("item lvpicker " + Linha(s, sorteio + " " + dia.ToString("dd/MM/yy")));
			Do("tap btok");
			return Do("tap " + mostrar);
		}

		[Fact]
		public void ZooResultsShowTheDrawOfThePeriodChosenWithItsPrizes()
		{
			try
			{
				var s = ResultadoDoSorteio("resbutj", "conresult_bt_extracao", "conresult_bt_apurar", "Zoo PT", "conresult_bt_periodo");
				Assert.StartsWith("== ConsultaResultadosZooAct", s);
				Assert.Contains("conresultitem_tv_extracao TextView \"" + DateTime.Today.AddDays(-2).ToString("dd/MM") + " 14:20\\n01º-6955-14\\n02º-0968-17\\n03º-9264-16\\n04º-2028-07", s);
				// Opened again, the screen offers the draws of the period it shows, not of the one chosen before.
				fx.Voltar();
				s = Abrir("resbutj", "Consultar Resultados");
				Assert.Contains("Zoo PT " + DateTime.Today.AddDays(-1).ToString("dd/MM/yy"), Do("tap conresult_bt_extracao"));
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void RifaMilharResultsShowTheThousandsOfTheDraw()
		{
			try
			{
				var s = ResultadoDoSorteio("rifa_milhar_active", "btnselecao", "btnscreen", "Zoo Noite");
				Assert.StartsWith("== ConsultaResultadosRifaMilharAct", s);
				Assert.Contains("tvextracao TextView \"" + Ontem + " 21:20\\n01º 5054\\n02º 9179\\n03º 2961", s);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void RifaCentenaResultsShowTheHundredsOfTheDraw()
		{
			try
			{
				var s = ResultadoDoSorteio("rifa_centena_active", "x_btn", "exe_btn", "Zoo Noite");
				Assert.StartsWith("== ConsultaResultadosRifaCentenaAct", s);
				Assert.Contains("tv_extracao TextView \"" + Ontem + " 21:20\\n01º 054\\n02º 179\\n03º 961", s);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void RifaDezenaResultsShowTheTensOfTheDraw()
		{
			try
			{
				var s = ResultadoDoSorteio("rifa_dezena_active", "btnextracao", "btnexecutar", "Zoo Noite");
				Assert.StartsWith("== ConsultaResultadosRifaDezenaAct", s);
				Assert.Contains("tvextracao TextView \"" + Ontem + " 21:20\\n01º 54\\n02º 79\\n03º 61", s);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void RifaGrupoResultsShowTheGroupsOfTheDraw()
		{
			try
			{
				var s = ResultadoDoSorteio("rifa_grupo_active", "consultaresultadosrifagrupoact_btextracao", "consultaresultadosrifagrupoact_btok", "Zoo Noite");
				Assert.StartsWith("== ConsultaResultadosRifaGrupoAct", s);
				Assert.Contains("tvextracao TextView \"" + Ontem + " 21:20\\n01º 14\\n02º 20\\n03º 16", s);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void RifaResultsShowTheNumberDrawnForTheFinishedRaffle()
		{
			try
			{
				Abrir("rifa_milhar", "Consultar Resultados");
				var s = Do("tap btnscreen");
				Assert.StartsWith("== ConsultaResultadosRifaAct", s);
				Assert.Contains("tvtitulo TextView \"Rifa da TV\"", s);
				Assert.Contains("tvresultado TextView \"417\"", s);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void BolaoDezenaResultsShowTheTensDrawn()
		{
			try
			{
				Abrir("bolao_dezena", "Consultar Resultados");
				var s = Do("tap bttela");
				Assert.StartsWith("== ConsultaResultadosBolaoDezenaAct", s);
				Assert.Contains("tvtitulo TextView \"*** Bolão de Dezena Anterior\"", s);
				Assert.Contains("tvresultado TextView \"03 11 19 27 35 42\"", s);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void BolaoResultsListThePoolsAndShowTheirGames()
		{
			try
			{
				var s = Abrir("bolao_campeao", "Consultar Resultados");
				Assert.StartsWith("== ConsultaResultadosBolaoAct", s);
				s = Do("item lv " + Linha(s, "Bolão da Rodada"));
				Assert.Contains("-- dialog: \n  tv_titulo TextView \"Detalhes do Bolão\"", s);
				Assert.Contains("Leões x Águias\"", s);
				Assert.Contains("\"1º lugar: 700,00\"", s);
			}
			finally { fx.Voltar(); }
		}

		/// <summary>Football and every tournament, in a screen of the sports bets.</summary>
		string FutebolTodos(string modalidade, string torneios)
		{
			Do("tap " + modalidade);
			Do("item modalidadeeventopicker_lv 0");
			Do("tap " + torneios);
			Do("tap ivopttodos");
			return Do("tap btok");
		}

		[Fact]
		public void EsportivaResultsShowTheScoreOfYesterdaysGame()
		{
			try
			{
				Abrir("futebol", "Consultar Resultados");
				FutebolTodos("btmenu", "bttorn");
				var s = Do("tap btcons");
				Assert.StartsWith("== ConsultaResultadosRalroZaAct", s);
				Assert.Contains("tvitemtorneio TextView \"*** Torneio Campeonato Estadual - Brasil\"", s);
				Assert.Contains("tvevento TextView \"" + Ontem + " Leões              2 x 1   \"", s);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void CotacoesShowTheOddsOfTheComingGames()
		{
			try
			{
				Abrir("futebol", "Consultar Cotações");
				FutebolTodos("btnmoda", "btntorn");
				var s = Do("tap btnsearch");
				Assert.StartsWith("== ConsultaCotacoesRalroZaAct", s);
				Assert.Contains("tvheader1 TextView \"          Casa        Empate      Fora        \"\n      tvevento TextView \""
					+ DateTime.Today.AddDays(1).ToString("dd/MM") + " Leões\"\n      tvevento2 TextView \"16:00 Águias\"\n"
					+ "      tvecotacao TextView \"          2,10        3,20        3,40        \"", s);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void TabelaZooShowsWhatEachGamePays()
		{
			try
			{
				var s = Abrir("resbutj", "Tabela JB");
				Assert.StartsWith("== ConsultaTabelaZooAct", s);
				Assert.Contains("\"Milhar: 4.000,000\"", s);
				Assert.Contains("\"Grupo: 18,000\"", s);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void ConsultarApostaShowsTheBetOfTheLocator()
		{
			try
			{
				Abrir("lotinha", "Consultar Aposta");
				Do("type etvalor 1000000000901");
				var s = Do("tap btok");
				Assert.Contains("tvtitulo TextView \"Consulta de Aposta\"", s);
				Assert.Contains("\"Localizador..: 1000.0000.00901\"", s);
				Assert.Contains("\"Produto......: LT\"", s);
				Assert.Contains("\"Agente.......: Ana Agente\"", s);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void UltimasTransacoesShowTheAgencysStatement()
		{
			try
			{
				Abrir("lotinha", "Últimas Transações");
				var s = Do("tap btvisualizar");
				Assert.Contains("\"CONTA: Agência Centro\"", s);
				Assert.Matches("\"SALDO FINAL: +-?[\\d.]+,\\d\\d", s);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void PushAndRealTimeMessagesAreShownAndAnAlertOfTheirDataToo()
		{
			try
			{
				Abrir("lotinha");
				var s = Do("push Sorteio adiado para as 21h");
				Assert.Contains("-- dialog:  | Sorteio adiado para as 21h\n   buttons: [OK]", s);
				Do("button OK");
				s = Do("push {\"header\":\"Banca\",\"title\":\"x\",\"u\":\"{\\\"Tipo\\\":\\\"ALERT\\\",\\\"Msg\\\":\\\"Extração cancelada\\\"}\"}");
				Assert.Contains("-- dialog: Banca | Extração cancelada\n   buttons: [OK]", s);
				Do("button OK");
				// On the real-time channel of another user (55555) nothing shows; on this user's own (33333), the alert.
				Assert.DoesNotContain("Para outro agente", Do("publish USID:102 |ALERT|Para outro agente"));
				s = Do("publish USID:101 |ALERT|Resultado atrasado");
				Assert.Contains("-- dialog: PLAY bet | Resultado atrasado\n   buttons: [OK]", s);
			}
			finally { fx.Voltar(); }
		}
	}
}
