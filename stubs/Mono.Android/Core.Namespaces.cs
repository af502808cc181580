// Stand-in for the Android host (Mono.Android), not the real one: types and namespaces the app imports (using static / using) and uses nothing of.
namespace Android.Appwidget { internal static class CoreNamespace { } }
namespace Android.App.Job { internal static class CoreNamespace { } }
namespace Android.Database { internal static class CoreNamespace { } }
namespace Android.Icu.Text { internal static class CoreNamespace { } }
namespace Android.Icu.Util { internal static class CoreNamespace { } }
namespace Android.InputMethodServices { internal static class CoreNamespace { } }
namespace Android.Media { internal static class CoreNamespace { } }
namespace Android.Net.Wifi { internal static class CoreNamespace { } }
namespace Android.Net.Wifi.P2p { internal static class CoreNamespace { } }
namespace Android.Preferences { internal static class CoreNamespace { } }
namespace Android.Service.Notification { internal static class CoreNamespace { } }
namespace Android.Speech { internal static class CoreNamespace { } }
namespace Android.Telephony { internal static class CoreNamespace { } }
namespace AndroidX.Core.App { internal static class CoreNamespace { } }
namespace AndroidX.Work { internal static class CoreNamespace { } }
namespace Java.Interop { internal static class CoreNamespace { } }
namespace Java.Net { internal static class CoreNamespace { } }
namespace Java.Security { internal static class CoreNamespace { } }
namespace Java.Text { internal static class CoreNamespace { } }
namespace Java.Util.Concurrent { internal static class CoreNamespace { } }
namespace Java.Util.Zip { internal static class CoreNamespace { } }
namespace Javax.Net.Ssl { internal static class CoreNamespace { } }
namespace Org.Json { internal static class CoreNamespace { } }
namespace Xamarin.Android.Net { internal static class CoreNamespace { } }

namespace Android.Content { public partial class ClipData : Java.Lang.Object { } }

namespace Android.Provider { public static partial class ContactsContract { public static partial class CommonDataKinds { } } }

namespace Android.Location { public static partial class GnssMeasurement { } }
