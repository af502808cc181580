using Xunit;

namespace App.Tests
{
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
		public void WrongPasswordShowsTheServersRefusal()
		{
			var screen = fx.Logon("33333", "errada");
			Assert.StartsWith("== LogonAct", screen);
			Assert.Contains("-- dialog: Login | Erro na Autenticação\nLogin ou Senha Inválidos", screen);
		}
	}
}
