// Stand-in for the Android host (Mono.Android), not the real one: Android.Provider.
using Android.Content;

namespace Android.Provider
{
	public static partial class Settings
	{
		public const string ActionLocationSourceSettings = "android.settings.LOCATION_SOURCE_SETTINGS";

		/// <summary>The stand-in device's fixed secure settings.</summary>
		public static partial class Secure
		{
			public const string AndroidId = "android_id";
			public static string GetString(ContentResolver resolver, string name) => name == AndroidId ? "a1b2c3d4e5f60718" : null;
		}
	}
}
