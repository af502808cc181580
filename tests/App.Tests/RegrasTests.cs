/*
 * Tests the app's helpers without a booted device: text-to-number conversions, column padding,
 * query clause joining, phone trimming, duplicate-bet MD5 fingerprints, the DES round trip, the
 * money filter and locator mask on an EditText, and 58 mm slip wrapping. The RestClient tests each
 * start a one-shot loopback HTTP server with Servir and check how server errors, long bodies and a
 * refused connection come back. RegrasConfigTests instead needs the booted device, because it
 * reads and writes the app's saved settings.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Android.Text;
using Android.Widget;
using BelroVan.Pcl.Dto;
using com.obvovio.droid.agent;
using Xunit;
using Utils = com.obvovio.droid.agent.Utils;

namespace App.Tests
{
	/// <summary>The app's own rules that need no booted device: conversions, fingerprints, cipher, input rules, slip text, server errors.</summary>
	public class RegrasTests
	{
		static readonly CultureInfo PtBr = new CultureInfo("pt-BR");

		/// <summary>
		/// xUnit builds a new instance for each test, so every test runs under pt-BR, where
		/// "1.234,50" uses a point for thousands and a comma for decimals.
		/// </summary>
		public RegrasTests() { CultureInfo.CurrentCulture = PtBr; }

		[Theory]
		[InlineData("1.234,56", "1234.56")]
		[InlineData("12.5", "12.5")]
		[InlineData("", "0")]
		[InlineData(null, "0")]
		public void ToDecimalReadsTheBrazilianAndTheDotForms(string texto, string esperado)
		{
			// The expected value is parsed with the invariant culture so that "1234.56" means the
			// same whatever the current culture is.
			Assert.Equal(decimal.Parse(esperado, CultureInfo.InvariantCulture), texto.ToDecimal());
		}

		[Fact]
		public void ConversionsRefuseTextThatIsNoNumberAndTakeBlankAsZero()
		{
			// A failed conversion throws a plain Exception whose message includes the rejected
			// text.
			Assert.Contains("12a", Assert.Throws<Exception>(() => "12a".ToDecimal()).Message);
			Assert.Equal(0, "  ".ToInt());
			Assert.Equal(42, "42".ToInt());
			Assert.StartsWith("ero conv", Assert.Throws<Exception>(() => "4x".ToInt()).Message);
			Assert.Equal(12345678901L, "12345678901".ToInt64());
			Assert.Equal(0L, "".ToInt64());
			// The list is split on '#', and the repeated 2 appears only once in the expected
			// result.
			Assert.Equal(new List<decimal> { 1.5m, 2m }, "#1,5#2#2#".GetListSharpDecimal());
		}

		[Fact]
		public void ColumnHelpersPadAndCutToTheWidth()
		{
			// Left pads on the left to the width with the given character, or cuts to the width;
			// Right pads on the right. Center puts the odd extra space on the right: "abc" in 6
			// gives one space before and two after. A text longer than the width keeps its first
			// characters.
			Assert.Equal("00042", "42".Left(5, "0"));
			Assert.Equal("abc", "abcdef".Left(3));
			Assert.Equal("ab   ", "ab".Right(5));
			Assert.Equal(" abc  ", "abc".Center(6));
			Assert.Equal("abcd", "abcdefgh".Center(4));
			Assert.Equal("ef", "abcdef".Ends(2));
			Assert.Equal("ab", "ab".Ends(5));
			// The 1970-01-01 date prints as blanks as wide as the format, five for "dd/MM". A zero
			// amount prints empty, or as the substitute text when one is given.
			Assert.Equal("     ", new DateTime(1970, 1, 1).ToStringV("dd/MM"));
			Assert.Equal("", 0m.ToStringV("n2"));
			Assert.Equal("-", 0m.ToString("n2", "-"));
			Assert.Equal("1.234,50", 1234.5m.ToString("n2", "-"));
		}

		[Fact]
		public void QueryClausesJoinWithTheirOperatorAndSkipEmptyOnes()
		{
			// The empty clause is skipped. A clause added with "Or" is joined by that operator,
			// and descending order fields get " Desc".
			var q = Utils.CriarQueryReq("");
			q.AddWhere("");
			q.AddWhere("AgenteId = 1");
			q.AddWhere("Tipo = 2", "Or");
			q.AddOrderAsc("Numero");
			q.AddOrderDesc("Emissao");
			Assert.Equal("AgenteId = 1 Or Tipo = 2", q.Where);
			Assert.Equal("Numero , Emissao Desc", q.Order);
		}

		[Theory]
		[InlineData("(011) 98765-4321", "11987654321")]
		[InlineData("+55 11 98765-4321", "11987654321")]
		[InlineData("55 98765-4321", "55987654321")]
		public void ClientPhoneIsSentFromTheAreaCodeOn(string digitado, string enviado)
		{
			// Only the digits are kept, and a leading 0 or 55 before the area code is dropped:
			// "(011) 98765-4321" becomes 11987654321. In "55 98765-4321", 55 is the area code
			// itself and stays.
			Assert.Equal(enviado, Utils.AjusteTelefone(digitado, true));
		}

		/// <summary>
		/// A fresh request is built on each call, so one case's change never reaches another.
		/// </summary>
		static EmitirKenoReq Keno() => new EmitirKenoReq
		{
			AgenciaId = 1, AgenteId = 2, ClienteId = 3, Referencia = "ref", UsuarioId = 4, QtJogo = 2, VlApostaBruta = 5m,
			Extracoes = new List<long> { 10, 11 },
			Selecoes = new List<List<int>> { new List<int> { 1, 2, 3 }, new List<int> { 4, 5 } }
		};

		[Fact]
		public void TheSameBetGivesTheSameFingerprintAndAnyChangeAnother()
		{
			var h = Keno().GetMD5DuplicidadeHash();
			Assert.Equal(h, Keno().GetMD5DuplicidadeHash());
			Assert.Matches("^[0-9a-f]{32}$", h);
			// Each action changes a single field. Reversing the first selection only changes its
			// order, so number order counts in the fingerprint.
			var mudados = new Action<EmitirKenoReq>[]
			{
				e => e.AgenteId = 9, e => e.Referencia = "outra", e => e.VlApostaBruta = 6m, e => e.QtJogo = 3,
				e => e.Extracoes[1] = 12, e => e.Selecoes[0].Reverse(), e => e.ModoOperacao = ENModoOperacao.Treinamento
			};
			var vistos = new HashSet<string> { h };
			foreach (var m in mudados)
			{
				var e = Keno();
				m(e);
				// HashSet.Add returns false on a repeat, so each changed bet's hash must differ
				// from the original and from every other.
				Assert.True(vistos.Add(e.GetMD5DuplicidadeHash()));
			}
			var d = new DepositoClienteReq { AgenteId = 1, ClienteId = 2, UsuarioId = 3, Valor = 10m };
			var hd = d.GetMD5DuplicidadeHash();
			d.Valor = 11m;
			Assert.NotEqual(hd, d.GetMD5DuplicidadeHash());
		}

		[Fact]
		public void CipherGivesTheTextBackOnlyWithItsKey()
		{
			// The same text and key always give the same ciphertext, and another key gives
			// another.
			var c = Crypto.Encrypt("senha çé 123", "chave", Crypto.ENAlgorithm.DES);
			Assert.NotEqual("senha çé 123", c);
			Assert.Equal(c, Crypto.Encrypt("senha çé 123", "chave", Crypto.ENAlgorithm.DES));
			Assert.NotEqual(c, Crypto.Encrypt("senha çé 123", "chave2", Crypto.ENAlgorithm.DES));
			Assert.Equal("senha çé 123", Crypto.Decrypt(c, "chave", Crypto.ENAlgorithm.DES));
			string outra;
			// With the wrong key, decryption may throw or return other text; either way it must
			// not give the plain text back.
			try { outra = Crypto.Decrypt(c, "errada", Crypto.ENAlgorithm.DES); }
			catch (System.Security.Cryptography.CryptographicException) { outra = null; }
			Assert.NotEqual("senha çé 123", outra);
		}

		[Theory]
		[InlineData("12.345", "12.34")]
		[InlineData("1234567890123", "1234567890")]
		[InlineData("123456789.234", "123456789.23")]
		[InlineData("1.2.3", "1.23")]
		public void MoneyFieldTakesTenDigitsAndTwoDecimals(string digitado, string fica)
		{
			var et = new EditText(null);
			// The filter type is loaded by name from the app's assembly and built for 10 integer
			// digits and 2 decimals. For example, "1.2.3" keeps one point and gives "1.23", and
			// "12.345" stops at "12.34".
			var filtro = typeof(Contexto).Assembly.GetType("com.obvovio.droid.agent.DecimalInputFilter");
			et.SetFilters(new[] { (IInputFilter)Activator.CreateInstance(filtro, 10, 2) });
			et.HostType(digitado);
			Assert.Equal(fica, et.Text);
		}

		[Fact]
		public void LocatorMaskInsertsItsPointsAndStopsAtItsLength()
		{
			var et = new EditText(null);
			// The mask inserts the points as digits arrive. Of the 14 digits typed, the last is
			// dropped because the mask has 13 places.
			new EditTextMask(et, "####.####.#####");
			et.HostType("12345");
			Assert.Equal("1234.5", et.Text);
			et.HostType("678901234");
			Assert.Equal("1234.5678.90123", et.Text);
			Assert.Equal(et.Text, 1234567890123L.GetMascaraLocalizador());
			// GetMascaraLocalizador pads with zeros to 13 digits before applying the same mask.
			Assert.Equal("0000.0000.00042", 42L.GetMascaraLocalizador());
		}

		[Fact]
		public void SlipLinesLoseAccentsAndWrapAtTheWidthAsked()
		{
			var s = new GSlipI58MMA();
			s.Add("Prêmio");
			s.Add("Aposta número 1234 válida", 12);
			s.Add("ABCDEFGHIJKLMNO", 12);
			s.AddFlush();
			// Accents are removed. A width of 12 wraps at spaces, and a word longer than 12
			// characters is cut at 12. The flush appends "\t".
			Assert.Equal("Premio\nAposta\nnumero 1234\nvalida\nABCDEFGHIJKL\nMNO\n\t", s.GetScript());
			Assert.Equal(GSlip.ENLayout.Estreito, s.Layout);
			Assert.StartsWith(s.FONT_2(), new GSlipISunmi().FONT_2());
			Assert.EndsWith(s.NEGRITOON(), new GSlipISunmi().FONT_2());
		}

		/// <summary>A server on 127.0.0.1 that answers one request with the status and body given.</summary>
		static string Servir(HttpStatusCode status, string corpo, TaskCompletionSource<string> pedido = null)
		{
			// Binding to port 0 lets the system pick a free port. The listener is released so that
			// HttpListener can take that port.
			var l = new TcpListener(IPAddress.Loopback, 0);
			l.Start();
			var url = "http://127.0.0.1:" + ((IPEndPoint)l.LocalEndpoint).Port + "/";
			l.Stop();
			var h = new HttpListener();
			h.Prefixes.Add(url);
			h.Start();
			Task.Run(async () =>
			{
				var c = await h.GetContextAsync();
				var ce = c.Request.Headers["Content-Encoding"];
				var rq = ce == "gzip" ? new GZipStream(c.Request.InputStream, CompressionMode.Decompress) : c.Request.InputStream;
				// Records the request's Content-Encoding and its body, unzipped when it is gzip,
				// so the caller can check what was sent.
				pedido?.SetResult(ce + "|" + new StreamReader(rq).ReadToEnd());
				c.Response.StatusCode = (int)status;
				var b = Encoding.UTF8.GetBytes(corpo);
				await c.Response.OutputStream.WriteAsync(b);
				c.Response.Close();
				h.Stop();
			});
			return url.TrimEnd('/');
		}

		[Fact]
		public async Task ServerErroBecomesTheMessageWithItsUpdateAddress()
		{
			// The server's Erro JSON puts the update address in a "[url:...]" marker. The helpers
			// below find it and remove it, and removal leaves the two spaces around it.
			var url = Servir(HttpStatusCode.BadRequest, "{\"Mensagem\":\"Versão antiga. [url:http://127.0.0.1/app.apk] Atualize\",\"Interno\":\"\",\"Detalhes\":[]}");
			var ex = await Assert.ThrowsAsync<Exception>(() => new RestClient(url, 10).Get("api/v1/x", false));
			Assert.EndsWith("Versão antiga. [url:http://127.0.0.1/app.apk] Atualize", ex.Message);
			Assert.True(ex.ContemUrl());
			Assert.Equal("http://127.0.0.1/app.apk", ex.GetUrl());
			Assert.EndsWith("Versão antiga.  Atualize", ex.GetMessageLessUrl());
			// The server's full error text stays on the inner exception under "ErroPcl".
			Assert.Contains("Detalhes", (string)ex.InnerException.Data["ErroPcl"]);
		}

		[Fact]
		public async Task ServerTimeoutErroIsTranslatedOnce()
		{
			var url = Servir(HttpStatusCode.InternalServerError, "{\"Mensagem\":\"Consulta excedeu o timeout\",\"Detalhes\":null}");
			var ex = await Assert.ThrowsAsync<Exception>(() => new RestClient(url, 10).Get("api/v1/x", false));
			Assert.EndsWith("Tempo de resposta esgotado." + Environment.NewLine + "Consulta excedeu o timeout", ex.Message);
			// Splitting on the timeout phrase must give exactly one part after it, so the phrase
			// appears only once.
			Assert.Single(ex.Message.Split("Tempo de resposta esgotado.").Skip(1));
		}

		[Fact]
		public async Task FailureWithoutErroNamesTheHttpStatus()
		{
			var url = Servir(HttpStatusCode.NotFound, "<html>not found</html>");
			var ex = await Assert.ThrowsAsync<Exception>(() => new RestClient(url, 10).Get("api/v1/x", false));
			Assert.EndsWith("Erro HTTP 404 - Não Encontrado", ex.Message);
			// A body that is not the Erro JSON gives the status code and its Portuguese reason,
			// and the inner exception's Source holds the full request URL.
			Assert.Equal(url + "/api/v1/x", ex.InnerException.Source);
		}

		/// <summary>
		/// A 10-character body goes out plain and a 300-character one goes out gzip-encoded, so the
		/// size limit lies between those two.
		/// </summary>
		[Theory]
		[InlineData(10, "")]
		[InlineData(300, "gzip")]
		public async Task LongRequestBodiesGoOutCompressed(int tamanho, string encoding)
		{
			var pedido = new TaskCompletionSource<string>();
			var url = Servir(HttpStatusCode.OK, "{\"Mensagem\":\"ok\"}", pedido);
			var req = new Erro { Mensagem = new string('x', tamanho) };
			var resp = await new RestClient(url, 10).Post<Erro, Erro>("api/v1/x", req, false);
			Assert.Equal("ok", resp.Mensagem);
			Assert.Equal(encoding + "|" + Utils.SerializeToString(req), await pedido.Task);
		}

		[Fact]
		public void PushedUpdatesAreReadFromBase64Gzip()
		{
			var ms = new MemoryStream();
			// leaveOpen keeps the MemoryStream usable after the GZipStream is disposed; disposing
			// writes the gzip trailer before ToArray reads the bytes.
			using (var gz = new GZipStream(ms, CompressionMode.Compress, true)) gz.Write(Encoding.UTF8.GetBytes("{\"a\":\"ção\"}"));
			Assert.Equal("{\"a\":\"ção\"}", Utils.DeCompressSZip(Convert.ToBase64String(ms.ToArray())));
		}

		[Fact]
		public async Task ServerDownIsToldInPortuguese()
		{
			var l = new TcpListener(IPAddress.Loopback, 0);
			l.Start();
			// The port is released before the request, so nothing listens on it and the connection
			// is refused.
			var url = "http://127.0.0.1:" + ((IPEndPoint)l.LocalEndpoint).Port;
			l.Stop();
			var ex = await Assert.ThrowsAsync<Exception>(() => new RestClient(url, 10).Post<CriarPingReq>("/api/v1/ping", new CriarPingReq(), false));
			Assert.Contains("Conexão recusada pelo servidor.", ex.Message);
		}
	}

	/// <summary>Rules that read the booted app's settings (Contexto.Ctx): each uses its own setting names and leaves them deleted.</summary>
	[Collection("device")]
	public class RegrasConfigTests
	{
		/// <summary>
		/// The fixture is requested only so that xUnit boots the device before these tests read the
		/// app's settings.
		/// </summary>
		public RegrasConfigTests(DeviceFixture fx) { CultureInfo.CurrentCulture = new CultureInfo("pt-BR"); }

		[Fact]
		public void SettingsComeBackAsSavedCipheredAndByAnyCase()
		{
			var cfg = new ConfigApp();
			// The GUID gives each run a setting name no earlier run has saved.
			var n = "RegrasTeste" + Guid.NewGuid().ToString("N");
			try
			{
				Assert.Equal("nada", cfg.Load(n, "nada"));
				cfg.Save(n, "http://127.0.0.1:1");
				// Each setting is stored in a file named by the MD5 of "set_" plus the lowercased
				// name, which is why loading by the uppercased name finds it. The file content is
				// ciphered, so the address is not in the text.
				var arq = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), Utils.GerarMD5Hash("set_" + n.ToLower() + ".set"));
				Assert.DoesNotContain("127.0.0.1", File.ReadAllText(arq));
				Assert.Equal("http://127.0.0.1:1", cfg.Load(n.ToUpper(), ""));
				cfg.Save(n, 1234.56m);
				Assert.Equal(1234.56m, cfg.Load(n, 0m));
				cfg.Save(n, true);
				Assert.True(cfg.Load(n, false));
				cfg.Save(n, new DateTime(2026, 12, 15, 10, 20, 30));
				Assert.Equal(new DateTime(2026, 12, 15, 10, 20, 30), cfg.Load(n, DateTime.MinValue));
				cfg.Save(n, 7, false);
				Assert.Equal(7, cfg.Load(n, 0, false));
				cfg.Delete(n);
				Assert.Equal(-1, cfg.Load(n, -1));
			}
			finally { cfg.Delete(n); }
		}

		[Theory]
		[InlineData("DPP-350 bt", Impressora.ENModelo.IDPP350)]
		[InlineData("rpp300 x", Impressora.ENModelo.IRPP300BU)]
		[InlineData("BlueTooth Printer", Impressora.ENModelo.IPOS8001DD)]
		[InlineData("MTP-3 ", Impressora.ENModelo.IMTP3)]
		[InlineData("usb:generic-1", Impressora.ENModelo.IUsbGenerica)]
		[InlineData("Virtual BT", Impressora.ENModelo.IABCT)]
		[InlineData("B121", Impressora.ENModelo.IPOS8001DD2)]
		[InlineData("Printer_01", Impressora.ENModelo.IPOS8001DD2)]
		[InlineData("Qualquer", Impressora.ENModelo.IDesconhecida)]
		public void PrinterModelComesFromItsNameWhenNoneIsSaved(string nome, Impressora.ENModelo modelo)
		{
			// The GUID suffix ensures no model is saved under the name, so the model comes from
			// the name's text alone.
			Assert.Equal(modelo, GPrinter.LoadModelo(nome + " " + Guid.NewGuid().ToString("N")));
		}

		[Fact]
		public void SavedPrinterModelWinsOverTheName()
		{
			var nome = "DPP-350 " + Guid.NewGuid().ToString("N");
			try
			{
				// The saved model is kept under "imp_" plus the MD5 of the name. GSlip.Criar then
				// picks the slip class from that saved model.
				GPrinter.SaveModelo(nome, Impressora.ENModelo.I58LUXPAY);
				Assert.Equal(Impressora.ENModelo.I58LUXPAY, GPrinter.LoadModelo(nome));
				Assert.IsType<GSlipI58LUXPAY>(GSlip.Criar(nome));
			}
			finally { new ConfigApp().Delete("imp_" + Utils.GerarMD5Hash(nome)); }
		}
	}
}
