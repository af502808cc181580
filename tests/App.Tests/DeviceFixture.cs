using System;
using System.IO;
using AndroidDevice;
using Xunit;

namespace App.Tests
{
	/// <summary>The Android host is one per process, as on a phone: every test shares one booted device.</summary>
	public class DeviceFixture
	{
		public Device Device { get; } = new Device(Path.Combine(Path.GetTempPath(), "apptests-" + Guid.NewGuid().ToString("N")));
	}

	[CollectionDefinition("device")]
	public class DeviceCollection : ICollectionFixture<DeviceFixture> { }
}
