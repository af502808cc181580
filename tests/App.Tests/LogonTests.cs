/*
 * Checks the app's logon flow on the shared booted device, reading the screen text that fx.Logon
 * and fx.Device.Do return: a good logon reaching the main menu's product icons, the expiry warning
 * and forced password change, the offer of the server's version to an app reporting another one,
 * and the refusal of a wrong password.
 */
using Xunit;

namespace App.Tests
{
	/// <summary>
	/// xUnit runs classes of one collection one after another with the same fixture, so these tests
	/// never use the device at the same time.
	/// </summary>
	[Collection("device")]
	public class LogonTests
	{
		readonly DeviceFixture fx;
		public LogonTests(DeviceFixture fx) { this.fx = fx; }

		[Fact]
		public void AgentLogsOnAndSeesTheProductsOfTheMainMenu()
		{
			var screen = fx.Logon("33333", "TEST_PASSWORD_PLACEHOLDER");
			Assert.StartsWith("== MainActivity: Banca Exemplo - Agência Centro", screen);
			Assert.Contains("iv ImageView \"@keno\"", screen);
			Assert.Contains("iv ImageView \"@lotinha\"", screen);
			Assert.Contains("iv ImageView \"@supermania\"", screen);
		}

		[Fact]
		public void AnExpiredPasswordMustBeChangedAndOneNearItsEndIsAnnounced()
		{
			Assert.Contains("-- dialog: Logon | A Sua Senha Expira Em 4 Dias.", fx.Logon("77777", "TEST_PASSWORD_PLACEHOLDER"));
			// The warning dialog must be closed before the next logon can drive the screen.
			fx.Device.Do("button FECHAR");
			Assert.Contains("tvobs TextView \"A Sua Senha Está Vencida\\nMudança de Senha Obrigatória\"", fx.Logon("66666", "TEST_PASSWORD_PLACEHOLDER"));
			fx.Device.Do("type etsenhaatual TEST_PASSWORD_PLACEHOLDER");
			fx.Device.Do("type etnovasenha nova123");
			fx.Device.Do("type etconfirmacao nova123");
			Assert.Contains("-- dialog: Alterar Senha | Senha Alterada Com Sucesso", fx.Device.Do("tap btok"));
			fx.Device.Do("button OK");
			// Logging on again with the new password shows the change was kept and the expired
			// notice is gone.
			var screen = fx.Logon("66666", "nova123");
			Assert.StartsWith("== MainActivity", screen);
			Assert.DoesNotContain("Senha Está Vencida", screen);
		}

		[Fact]
		public void AnAppOfAnotherVersionIsOfferedTheServersVersion()
		{
			// AppVersao is static, so it is saved here and restored in finally; otherwise later
			// tests would log on as version 0.9.
			var instalada = com.obvovio.droid.agent.Contexto.AppVersao;
			try
			{
				// The phone has an older version of the app installed.
				com.obvovio.droid.agent.Contexto.AppVersao = "0.9";
				Assert.Contains("-- dialog: Nova Versão Disponível | Versão 1.0 disponível (instalada: 0.9)", fx.Logon("33333", "TEST_PASSWORD_PLACEHOLDER"));
				Assert.Contains("intent: android.intent.action.VIEW " + fx.ServerUrl + "/pub/novaversao.html", fx.Device.Do("button ATUALIZAR AGORA"));
			}
			finally { com.obvovio.droid.agent.Contexto.AppVersao = instalada; }
		}

		[Fact]
		public void WrongPasswordShowsTheServersRefusal()
		{
			var screen = fx.Logon("33333", "errada");
			// A refused logon leaves the app on the logon activity.
			Assert.StartsWith("== LogonAct", screen);
			Assert.Contains("-- dialog: Login | Erro na Autenticação\nLogin ou Senha Inválidos", screen);
		}
	}
}
