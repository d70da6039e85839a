namespace Bentley.RSS.Support
{
    using System.Drawing;
    using System.Resources;

    /// <summary>
    /// Gives the reader its texts and icons. A host may hand in its own providers; otherwise the
    /// texts come from the embedded Strings resources and each icon is a blank bitmap of the asked size.
    /// </summary>
    public static class BentleyRSSResourceManager
    {
        private static readonly ResourceManager s_strings =
            new ResourceManager("Bentley.RSS.Support.Strings", typeof(BentleyRSSResourceManager).Assembly);

        /// <summary>Gets or sets the host's provider of localized strings.</summary>
        public static GetLocalizedStringDelegate LocalizedStringProvider { get; set; }

        /// <summary>Gets or sets the host's provider of icon bitmaps.</summary>
        public static GetIconBitmapByNameDelegate IconBitmapProvider { get; set; }

        /// <summary>Gets the text of the given name; the name itself when none is known.</summary>
        public static string GetLocalizedString(string name)
        {
            string text = null != LocalizedStringProvider ? LocalizedStringProvider(name) : s_strings.GetString(name);
            return text ?? name;
        }

        /// <summary>Gets the icon of the given name at the given size; never null.</summary>
        public static Bitmap GetIconBitmapByName(string name, Size size)
        {
            Bitmap bitmap = null != IconBitmapProvider ? IconBitmapProvider(name, size) : null;
            return bitmap ?? new Bitmap(size.Width, size.Height);
        }
    }
}
