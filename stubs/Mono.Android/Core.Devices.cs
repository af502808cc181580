// Stand-in for the Android host (Mono.Android), not the real one: GPS, the Bluetooth printer and USB.
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using Android.App;
using Android.OS;

namespace Android.Locations
{
	public enum Accuracy { NoRequirement = 0, Fine = 1, Coarse = 2 }
	public enum Availability { OutOfService = 0, TemporarilyUnavailable = 1, Available = 2 }

	public partial class Criteria : Java.Lang.Object
	{
		public Accuracy Accuracy { get; set; }
	}

	public partial class Location : Java.Lang.Object
	{
		public Location(string provider) { Provider = provider; }
		public string Provider { get; }
		public double Latitude { get; set; }
		public double Longitude { get; set; }
		public long Time { get; set; }
	}

	public partial interface ILocationListener : Android.Runtime.IJavaObject
	{
		void OnLocationChanged(Location location);
		void OnProviderDisabled(string provider);
		void OnProviderEnabled(string provider);
		void OnStatusChanged(string provider, Availability status, Bundle extras);
	}

	/// <summary>The GPS provider is on; it has a fix only after the device was given one (AndroidHost.SetLocation).</summary>
	public partial class LocationManager : Java.Lang.Object
	{
		public const string GpsProvider = "gps";
		static readonly List<ILocationListener> listeners = new List<ILocationListener>();

		public bool IsProviderEnabled(string provider) => provider == GpsProvider;
		/// <summary>
		/// Criteria and enabledOnly are ignored and the list is always just gps, whereas Android
		/// filters its providers by both.
		/// </summary>
		public IList<string> GetProviders(Criteria criteria, bool enabledOnly) => new List<string> { GpsProvider };
		/// <summary>
		/// The provider, minTime and minDistance are ignored, unlike Android, which spaces updates
		/// by the last two; a listener here is called only from SetFix.
		/// </summary>
		public void RequestLocationUpdates(string provider, long minTime, float minDistance, ILocationListener listener)
		{
			lock (listeners) if (!listeners.Contains(listener)) listeners.Add(listener);
		}
		public void RemoveUpdates(ILocationListener listener)
		{
			lock (listeners) listeners.Remove(listener);
		}

		internal static void SetFix(double lat, double lon)
		{
			var loc = new Location(GpsProvider) { Latitude = lat, Longitude = lon, Time = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() };
			ILocationListener[] to;
			lock (listeners) to = listeners.ToArray();
			foreach (var l in to) l.OnLocationChanged(loc);
		}
	}
}

namespace Android.Bluetooth
{
	/// <summary>The adapter is on and has one paired device: the printer.</summary>
	public sealed partial class BluetoothAdapter : Java.Lang.Object
	{
		public static BluetoothAdapter DefaultAdapter { get; } = new BluetoothAdapter();
		static readonly BluetoothDevice printer = new BluetoothDevice("BLUETOOTH PRINTER");
		public bool IsEnabled => true;
		public ICollection<BluetoothDevice> BondedDevices => new List<BluetoothDevice> { printer };
	}

	public sealed partial class BluetoothDevice : Java.Lang.Object
	{
		internal BluetoothDevice(string name) { Name = name; }
		public string Name { get; }
		/// <summary>
		/// The UUID is ignored, while Android uses it to look up the service on the remote device.
		/// </summary>
		public BluetoothSocket CreateRfcommSocketToServiceRecord(Java.Util.UUID uuid) => new BluetoothSocket();
	}

	/// <summary>Connected, its output stream appends to AndroidHost.PrinterFile.</summary>
	public sealed partial class BluetoothSocket : Java.Lang.Object
	{
		public bool IsConnected { get; private set; }
		public Stream OutputStream { get; private set; }

		void Connect()
		{
			OutputStream = new FileStream(AndroidHost.PrinterFile, FileMode.Append, FileAccess.Write, FileShare.ReadWrite);
			IsConnected = true;
		}
		public Task ConnectAsync() => Task.Run(Connect);
		public void Close()
		{
			OutputStream?.Dispose();
			IsConnected = false;
		}
	}
}

namespace Android.Hardware.Usb
{
	/// <summary>No USB device is attached to the stand-in device.</summary>
	public partial class UsbManager : Java.Lang.Object
	{
		public IDictionary<string, UsbDevice> DeviceList => new Dictionary<string, UsbDevice>();
		public UsbDeviceConnection OpenDevice(UsbDevice device) => null;
		public bool HasPermission(UsbDevice device) => false;
		public void RequestPermission(UsbDevice device, PendingIntent pi) { }
	}

	public partial class UsbDevice : Java.Lang.Object
	{
		public int ProductId { get; }
		public int VendorId { get; }
		public UsbInterface GetInterface(int index) => null;
	}

	public partial class UsbInterface : Java.Lang.Object
	{
		public UsbEndpoint GetEndpoint(int index) => null;
	}

	public partial class UsbEndpoint : Java.Lang.Object { }

	public partial class UsbDeviceConnection : Java.Lang.Object
	{
		/// <summary>
		/// Always -1, Android's failure result, and nothing is sent.
		/// </summary>
		public Task<int> BulkTransferAsync(UsbEndpoint endpoint, byte[] buffer, int length, int timeout) => Task.FromResult(-1);
		public bool ClaimInterface(UsbInterface intf, bool force) => false;
		public void Close() { }
	}
}
