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
				Assert.Contains("toast: Imprimindo...", s);
			}
			finally { Voltar(s); }
			return Impresso().Substring(antes.Length);
		}

		/// <summary>Back to the main screen, closing what is open with its last button.</summary>
		void Voltar(string s)
		{
			for (int i = 0; i < 6 && (!s.StartsWith("== MainActivity") || s.Contains("\n-- ")); i++)
			{
				var b = Regex.Matches(s, @"buttons: .*\[([^\]]+)\]").LastOrDefault();
				s = Do(b == null ? "back" : "button " + b.Groups[1].Value);
			}
		}

		/// <summary>From the main screen, opens the product (and the steps after it) and recovers the bet of the slip's locator; the screen it gives.</summary>
		string Recuperar(string icone, string slip, params string[] passos)
		{
			var s = Do("item mainact_gridviewmenu " + DeviceFixture.Row(fx.Device.Screen(), "@" + icone));
			try
			{
				foreach (var p in passos) Do(p);
				Do("tap ivrecuperar");
				Do("type etvalor " + Regex.Match(slip, @"Localizador: (\d+)").Groups[1].Value);
				return s = Do("tap btok");
			}
			finally { Voltar(s); }
		}

		static string[] Itens(string lista, params int[] posicoes) => posicoes.Select(p => "item " + lista + " " + p).ToArray();
		static string[] Passos(params object[] p) => p.SelectMany(x => x as string[] ?? new[] { (string)x }).ToArray();

		[Fact]
		public void Bingo()
		{
			var slip = Vender("bingo", "tap flb1", "tap ivfinalizar", "button IMPRIMIR");
			Assert.Contains("BI - Bingo", slip);
			Assert.Contains("Jogo: 1 cartela(s)\nValor: 2,00", slip);
		}

		[Fact]
		public void Super5()
		{
			var slip = Vender("quininha", Passos(Itens("gvdezenas", 0, 1, 2, 3, 4), "item gvextracoes 0", "tap ivfinalizar", "type etvaloraposta 2", "tap ivfinalizar"));
			Assert.Contains("S5 - Super 5", slip);
			Assert.Contains("Jogo: 01 02 03 04 05\nValor: 2,00", slip);
		}

		// The number games on the shared screen: pick the first numbers, the first draw, type the value, OK.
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
			var slip = Vender(icone, Passos(Itens("gvdezenas", Enumerable.Range(0, dezenas).ToArray()), "item gvextracoes 0", "tap ivfinalizar", "type etvalor 2", "tap btok"));
			Assert.Contains(produto, slip);
			Assert.Contains("Jogo: " + string.Join(" ", Enumerable.Range(primeira, dezenas).Select(d => d.ToString("00"))) + "\nValor: 2,00", slip);
		}

		[Fact]
		public void RifaMilhar()
		{
			// Row 0 of the grid is the "+" that adds a number by hand.
			var slip = Vender("rifa_milhar_active", "item gvrifamilharmilhares 1236", "tap ivfinalizar", "tap ivfinalizar");
			Assert.Matches("RM - Zoo .*\n.*\nLocalizador: \\d+\nJogo: 1235 \\(1\\)\nValor: 1,00", slip);
		}

		[Fact]
		public void RifaCentena()
		{
			var slip = Vender("rifa_centena_active", "item gvcentenas 124", "tap ivfinalizar", "tap ivfinalizar");
			Assert.Matches("RC - Zoo .*\n.*\nLocalizador: \\d+\nJogo: 123 \\(1\\)", slip);
		}

		[Fact]
		public void RifaDezena()
		{
			var slip = Vender("rifa_dezena_active", "item gvdezenas 12", "tap ivfinalizar", "tap ivfinalizar");
			Assert.Matches("RD - Zoo .*\n.*\nLocalizador: \\d+\nJogo: 12 \\(1\\)", slip);
		}

		[Fact]
		public void RifaGrupo()
		{
			var slip = Vender("rifa_grupo_active", "item gvdezenas 4", "tap ivfinalizar", "tap ivfinalizar");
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
			var slip = Vender("rifa_milhar", "tap imRifa", "item gdnumeros 176", "tap ivfinalizar", "button IMPRIMIR");
			Assert.Contains("Jogo: 0177\nValor: 10,00\nPrêmio máximo: 15.000,00", slip);
		}

		[Fact]
		public void TimeCerto()
		{
			// The value field's action key emits the bet.
			var slip = Vender("time", "item gvclubes 0", "tap ivfinalizar", "type etvaloraposta 2");
			Assert.Contains("TC - Time Certo", slip);
			Assert.Contains("Jogo: 01 Leões\nValor: 2,00", slip);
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
			// Milhar 1234 on the 1st prize for 2,00: modality, positions, number, value, then the draw.
			var slip = Vender("resbutj", "item gv_icones 0", "tap buttonEZCAdpseco", "tap btproximo", "tap bt1", "tap bt2", "tap bt3", "tap bt4", "tap btck", "tap btproximo",
				"tap bt2", "tap bt0", "tap bt0", "tap btfinalizar", "item gv_extracoes =Amanhã 14:20", "tap iv_finalizar", "button IMPRIMIR");
			Assert.Matches("JB - Zoo PT .*\n.*\nLocalizador: \\d+\nJogo: M 1234 1 2,00\nValor: 2,00", slip);
		}

		[Fact]
		public void Esportiva()
		{
			// The home win of the first event at 2,10, for 5,00: the prize is 5,00 x 2,10 less the 10% commission.
			var slip = Vender("futebol", "tap tvodd1", "tap ivfinalizar", "type etvaloraposta 5", "tap ivfinalizar");
			Assert.Contains("\nAE\n", slip);
			Assert.Contains("Valor: 5,00\nPrêmio máximo: 9,45", slip);
		}

		[Fact]
		public void ReimpressaoDoUltimoBilhete()
		{
			var slip = Vender("rifa_grupo_active", "item gvdezenas 6", "tap ivfinalizar", "tap ivfinalizar");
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
