using System.Resources;

namespace Bentley.GeoCoordinates
    {
    /// <summary>The localized texts of the selector (Strings.resx).</summary>
    internal static class GeoCoordinateLocalization
        {
        static readonly ResourceManager s_resources = new ResourceManager ("Bentley.GeoCoordinates.Strings", typeof (GeoCoordinateLocalization).Assembly);

        /// <summary>The text of that key; the key itself when there is none.</summary>
        internal static string GetLocalizedString (string key)
            {
            return s_resources.GetString (key) ?? key;
            }
        }
    }
