/*
 * Holds the plugin's identifier string and its localized display name.
 */
namespace Bentley.SQLECPlugin
{
    internal static class Constants
    {
        public const string ECPluginID = "Bentley.SQLECPlugin";

        public static readonly string ECPluginDisplayName = LocalizedStrings.SQLDatabasePlugin;
    }
}
