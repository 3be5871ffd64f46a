namespace GoPlusCertificati.My
{
    // The settings class that MySettingsProperty names (Visual Basic generates it, C# does not); the program keeps no settings of its own.
    internal sealed partial class MySettings : global::System.Configuration.ApplicationSettingsBase
    {
        private static readonly MySettings defaultInstance = (MySettings)Synchronized(new MySettings());

        public static MySettings Default
        {
            get { return defaultInstance; }
        }
    }
}
