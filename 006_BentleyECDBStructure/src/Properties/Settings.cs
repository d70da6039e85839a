namespace Bentley.DBStructure.Properties
{
    /// <summary>
    /// The project's settings class; the list controls import its namespace.
    /// </summary>
    internal sealed class Settings : System.Configuration.ApplicationSettingsBase
    {
        private static readonly Settings defaultInstance = (Settings)Synchronized(new Settings());

        public static Settings Default
        {
            get { return defaultInstance; }
        }
    }
}
