// Stand-in for the Android host (Mono.Android), not the real one: Android.Provider.
namespace Android.Provider
{
	public static partial class Settings
	{
		public const string ActionLocationSourceSettings = "android.settings.LOCATION_SOURCE_SETTINGS";
	}
}
