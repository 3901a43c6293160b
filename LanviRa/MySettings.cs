namespace LanviRa.My {
    // The settings class that MySettingsProperty.Settings returns; the library keeps no settings of its own.
    [System.Runtime.CompilerServices.CompilerGenerated()]
    internal sealed class MySettings : System.Configuration.ApplicationSettingsBase {
        private static readonly MySettings defaultInstance = (MySettings)Synchronized(new MySettings());

        public static MySettings Default {
            get {
                return defaultInstance;
            }
        }
    }
}
