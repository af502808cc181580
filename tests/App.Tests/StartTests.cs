/*
 * Checks that the device boots to the logon activity showing the login and password fields, the
 * version "1.0" and the settings button.
 */
using Xunit;

namespace App.Tests
{
	[Collection("device")]
	public class StartTests
	{
		readonly DeviceFixture fx;
		public StartTests(DeviceFixture fx) { this.fx = fx; }

		[Fact]
		public void BootShowsTheLogonScreen()
		{
			var screen = fx.BootScreen;
			Assert.StartsWith("== LogonAct", screen);
			Assert.Contains("logonlayedlogin EditText", screen);
			Assert.Contains("logonlayedsenha EditText", screen);
			Assert.Contains("logonlaytvversao TextView \"1.0\"", screen);
			Assert.Contains("logonlaybcfg Button", screen);
		}
	}
}
