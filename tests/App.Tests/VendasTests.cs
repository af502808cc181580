using System;
using System.Linq;
using System.Text.RegularExpressions;
using Xunit;

namespace App.Tests
{
	/// <summary>
	/// The agent's sales, each as a person does it on the device: log on as 33333, pick the Bluetooth printer, open the
	/// product from the main menu, choose, emit, and read the slip the printer got (the back-end writes it from the bet
	/// it kept, so it shows what the app sent).
	/// </summary>
	[Collection("device")]
	public class VendasTests
	{
		const string Senha = "TEST_PASSWORD_PLACEHOLDER";
		readonly DeviceFixture fx;
		public VendasTests(DeviceFixture fx) { this.fx = fx; }

		string Do(string comando) => fx.Device.Do(comando);

		string Menu(string item) => Do("item appfloatleftmenu_content_lv " + DeviceFixture.Row(Do("tap appactionbar_ivrightmenu"), item));

		/// <summary>Everything the printer got so far.</summary>
		string Impresso()
		{
			var p = Do("printed");
			return p.StartsWith("(nothing printed)") ? "" : p.Substring(0, p.Length - 1);
		}

		/// <summary>Sells the product of the main-menu icon through the steps and returns what was printed for it; ends on the main screen.</summary>
		string Vender(string icone, params string[] passos)
		{
			var s = fx.Logon("33333", Senha);
			if (s.Contains("[SIM]")) Do("button SIM");
			else Menu("Impressoras");
			s = Do("item lv 0");
			Assert.StartsWith("== MainActivity", s);
			var antes = Impresso();
			try
			{
				s = Do("item mainact_gridviewmenu " + DeviceFixture.Row(s, "@" + icone));
				// "item <list> =<text>" taps the row that shows the text.
				foreach (var p in passos)
				{
					var m = Regex.Match(p, "^(item \\S+) =(.+)$");
					s = Do(m.Success ? m.Groups[1].Value + " " + DeviceFixture.Row(s, m.Groups[2].Value) : p);
				}
				Assert.True(Impresso().Length > antes.Length, s);
			}
			finally { fx.Voltar(); }
			return Impresso().Substring(antes.Length);
		}

		/// <summary>From the main screen, opens the product (and the steps after it) and recovers the bet of the slip's locator; the screen it gives.</summary>
		string Recuperar(string icone, string slip, params string[] passos)
		{
			Do("item mainact_gridviewmenu " + DeviceFixture.Row(fx.Device.Screen(), "@" + icone));
			try
			{
				foreach (var p in passos) Do(p);
				Do("tap ivrecuperar");
				Do("type etvalor " + Regex.Match(slip, @"Localizador: (\d+)").Groups[1].Value);
				return Do("tap btok");
			}
			finally { fx.Voltar(); }
		}

		static string[] Itens(string lista, params int[] posicoes) => posicoes.Select(p => "item " + lista + " " + p).ToArray();
		static string[] Passos(params object[] p) => p.SelectMany(x => x as string[] ?? new[] { (string)x }).ToArray();

		[Fact]
		public void Bingo()
		{
			// Five cards on tomorrow's draw and one on the next day's: each draw's slip has its own cards.
			var slip = Vender("bingo", "tap flb2 0", "tap flb1 1", "tap ivfinalizar", "button IMPRIMIR");
			Assert.Matches("BI - Bingo " + DateTime.Today.AddDays(1).ToString("dd/MM/yyyy") + " 19:30\n.*\n.*\nJogo: 5 cartela\\(s\\)\nValor: 10,00", slip);
			Assert.Matches("BI - Bingo " + DateTime.Today.AddDays(2).ToString("dd/MM/yyyy") + " 19:30\n.*\n.*\nJogo: 1 cartela\\(s\\)\nValor: 2,00", slip);
		}

		[Fact]
		public void Super5()
		{
			var slip = Vender("quininha", Passos(Itens("gvdezenas", 0, 1, 2, 3, 4), "item gvextracoes 0", "tap ivfinalizar", "type etvaloraposta 2", "tap ivfinalizar"));
			Assert.Contains("S5 - Super 5", slip);
			Assert.Contains("Jogo: 01 02 03 04 05\nValor: 2,00", slip);
		}

		// The number games on the shared screen: pick the first numbers, the first two draws, type the value, OK. Each
		// draw's slip carries the value typed.
		[Theory]
		[InlineData("keno", 20, 1, "KE - Keno")]
		[InlineData("lotinha", 15, 1, "LT - Lotinha")]
		[InlineData("lotinhadiv", 15, 1, "LD - Lotinha Zenvivik")]
		[InlineData("quina_", 5, 1, "QS - Quina Zenvivik")]
		[InlineData("sena", 6, 1, "SS - Sena Zenvivik")]
		[InlineData("seninha", 6, 1, "S6 - Super 6")]
		[InlineData("supermania", 6, 0, "SM - Super Mania")]
		public void Loterias(string icone, int dezenas, int primeira, string produto)
		{
			var passos = Passos(Itens("gvdezenas", Enumerable.Range(0, dezenas).ToArray()), Itens("gvextracoes", 0, 1), "tap ivfinalizar", "type etvalor 2", "tap btok");
			var slip = Vender(icone, passos);
			Assert.Contains(produto, slip);
			Assert.Equal(2, Regex.Matches(slip, "Jogo: " + string.Join(" ", Enumerable.Range(primeira, dezenas).Select(d => d.ToString("00"))) + "\nValor: 2,00").Count);
			// The same bet again is taken for a repeat of the last one sent, and asked about.
			Do("item mainact_gridviewmenu " + DeviceFixture.Row(fx.Device.Screen(), "@" + icone));
			try
			{
				var s = "";
				foreach (var p in passos) s = Do(p);
				Assert.Contains("Esta aposta é igual à última enviada.", s);
			}
			finally { fx.Voltar(); }
		}

		[Fact]
		public void RifaMilhar()
		{
			// Row 0 of the grid is the "+" that adds a number by hand. On the 1st prize and the 1st to 5th, on two draws, at 1,00:
			// each draw's bet is two games.
			var slip = Vender("rifa_milhar_active", "item gvrifamilharmilhares 1236", "tap btrifamilharcorrida1a5", "item gvrifamilharextracoes 1", "tap ivfinalizar",
				"type tvvaloraposta 1", "tap ivfinalizar");
			Assert.Equal(2, Regex.Matches(slip, "RM - Zoo .*\n.*\nLocalizador: \\d+\nJogo: 1235 \\(1,1a5\\)\nValor: 2,00").Count);
		}

		[Fact]
		public void RifaCentena()
		{
			var slip = Vender("rifa_centena_active", "item gvcentenas 124", "tap ivfinalizar", "type etvaloraposta 1");
			Assert.Matches("RC - Zoo .*\n.*\nLocalizador: \\d+\nJogo: 123 \\(1\\)", slip);
		}

		[Fact]
		public void RifaDezena()
		{
			var slip = Vender("rifa_dezena_active", "item gvdezenas 12", "tap ivfinalizar", "type etvaloraposta2 1", "tap ivfinalizar");
			Assert.Matches("RD - Zoo .*\n.*\nLocalizador: \\d+\nJogo: 12 \\(1\\)", slip);
		}

		[Fact]
		public void RifaGrupo()
		{
			var slip = Vender("rifa_grupo_active", "item gvdezenas 4", "tap ivfinalizar", "type tvvaloraposta 1", "tap ivfinalizar");
			Assert.Matches("RG - Zoo .*\n.*\nLocalizador: \\d+\nJogo: G05 \\(1\\)", slip);
		}

		[Fact]
		public void SuperRifa()
		{
			var slip = Vender("superrifa", "item gvmilhares 12346", "tap ivfinalizargd", "button IMPRIMIR");
			Assert.Contains("SR - Super Show", slip);
			Assert.Contains("Jogo: 12345\nValor: 2,00", slip);
		}

		[Fact]
		public void Rifa()
		{
			// The second raffle, of hundreds at 5,00 a number: the numbers 042 and 100.
			var slip = Vender("rifa_milhar", "tap imRifa 1", "item gdnumeros 41", "item gdnumeros 99", "tap ivfinalizar", "button IMPRIMIR");
			Assert.Contains("Jogo: 042 | 100\nValor: 10,00", slip);
		}

		[Fact]
		public void RifaDoMilhao()
		{
			// The third raffle, of shares at 20,00 with no number chosen: ten and one more; the numbers are the server's.
			var slip = Vender("rifa_milhar", "tap imRifa 2", "tap fl10", "tap flmais", "tap ivfinalizar", "button IMPRIMIR");
			Assert.Matches("Localizador: \\d+\nJogo: \\d{6}( \\| \\d{6}){10}\nValor: 220,00", slip);
		}

		[Fact]
		public void TimeCerto()
		{
			// Two games picked at random; the value field's action key emits the bet, of both games.
			var slip = Vender("time", "item gvsurpresinhas 1", "tap ivfinalizar", "type etvaloraposta 2");
			Assert.Contains("TC - Time Certo", slip);
			Assert.Matches("Jogo: \\d\\d [^|\n]+ \\| \\d\\d [^|\n]+\nValor: 4,00", slip);
		}

		[Fact]
		public void BolaoCampeao()
		{
			var slip = Vender("bolao_campeao", "tap banner", "tap ivcasamais", "tap iv_finalizarW", "tap iv_finalizar", "button IMPRIMIR");
			Assert.Contains("Jogo: 1x0 | 0x0 | 0x0\nValor: 10,00", slip);
			var s = Recuperar("bolao_campeao", slip);
			Assert.Contains("tvcasa TextView \"Leões\"", s);
			Assert.Contains("tvresultadocasa TextView \"1\"", s);
		}

		[Fact]
		public void BolaoDezena()
		{
			var slip = Vender("bolao_dezena", Passos("tap iv", Itens("gvdezenas", 1, 3, 5, 7, 9, 11, 13, 15, 17, 19), "tap ivfinalizar", "button IMPRIMIR"));
			Assert.Contains("Jogo: 01 | 03 | 05 | 07 | 09 | 11 | 13 | 15 | 17 | 19\nValor: 10,00\nPrêmio máximo: 5.000,00", slip);
			Assert.Contains("tvselecao TextView \"Dezenas Selecionadas: 10\"", Recuperar("bolao_dezena", slip, "tap iv"));
		}

		[Fact]
		public void BolaoDralero()
		{
			var slip = Vender("bolao", Passos(Itens("gvdezenas", Enumerable.Range(0, 10).ToArray()), "tap ivfinalizar", "button IMPRIMIR"));
			Assert.Contains("BN - Bolão AE", slip);
			Assert.Contains("Jogo: 00 01 02 03 04 05 06 07 08 09\nValor: 5,00", slip);
		}

		[Fact]
		public void Zoo()
		{
			// Milhar 1234 on the 1st prize for 2,00 (modality, positions, number, value), then Centena 567 for 3,00, whose row is then
			// opened and its play removed; then two draws. The one slip holds both draws' bets, each paying at most the table's
			// Milhar factor (4.000) times 2,00.
			var slip = Vender("resbutj", "item gv_icones 0", "tap buttonEZCAdpseco", "tap btproximo", "tap bt1", "tap bt2", "tap bt3", "tap bt4", "tap btck", "tap btproximo",
				"tap bt2", "tap bt0", "tap bt0", "tap btnovamodalidade", "item gv_icones 3", "tap buttonEZCAdpseco", "tap btproximo", "tap bt5", "tap bt6", "tap bt7", "tap btck",
				"tap btproximo", "tap bt3", "tap bt0", "tap bt0", "tap btfinalizar", "tap ll_detalheitem 1", "tap ivapagar", "button Sim", "back",
				"item gv_extracoes =Amanhã 14:20", "item gv_extracoes =Amanhã 21:20", "tap iv_finalizar", "button IMPRIMIR");
			Assert.Matches("JB - Zoo PT .*\n.*\nLocalizador: \\d+\nJogo: M 1234 1 2,00\nValor: 2,00\nPrêmio máximo: 8.000,00", slip);
			Assert.Matches("JB - Zoo Noite .*\n.*\nLocalizador: \\d+\nJogo: M 1234 1 2,00\nValor: 2,00\nPrêmio máximo: 8.000,00", slip);
		}

		[Fact]
		public void NacionalCap()
		{
			// Two titles of the week's campaign at 10,00: the slip numbers each, with its twenty tens.
			var slip = Vender("nacional_cap", "tap img", "type etvalor 2", "tap btok");
			Assert.Contains("Nacional Cap da Semana", slip);
			Assert.Equal(2, Regex.Matches(slip, "Título \\d+:( \\d\\d){20}\n").Count);
			Assert.Contains("Quantidade: 2\nValor: 20,00", slip);
		}

		[Fact]
		public void Esportiva()
		{
			// The home win of the first event at 2,10 and, from the second event's "+" markets, over 2.5 goals at 1,90 (the odd after the
			// markets', the 1X2 odds' and the line's areas), for 5,00: the prize is 5,00 x 2,10 x 1,90 less the 10% commission.
			var slip = Vender("futebol", "tap tvodd1", "tap tvmais 1", "tap llroot 7", "tap ivfinalizar", "type etvaloraposta 5", "tap ivfinalizar");
			Assert.Contains("\nAE\n", slip);
			Assert.Contains("Jogo: 1 2.10 | MAIS 1.90\nValor: 5,00\nPrêmio máximo: 17,96", slip);
		}

		[Fact]
		public void ReimpressaoDoUltimoBilhete()
		{
			var slip = Vender("rifa_grupo_active", "item gvdezenas 6", "tap ivfinalizar", "type tvvaloraposta 1", "tap ivfinalizar");
			var localizador = Regex.Match(slip, @"Localizador: \d+").Value;
			var antes = Impresso();
			Menu("Reimpressão");
			Do("type etvalor " + Senha);
			Do("tap btok");
			var s = Do("tap btok");
			Assert.StartsWith("== MainActivity", s);
			var copia = Impresso().Substring(antes.Length);
			Assert.Contains("REIMPRESSAO", copia);
			Assert.Contains(localizador + "\nJogo: G07 (1)", copia);
		}
	}
}
