namespace Bentley.RSS.Support
{
    using System.Drawing;
    using System.Resources;

    /// <summary>
    /// Gives the reader its texts and icons: the texts come from the embedded Strings resources and
    /// each icon is a blank bitmap of the asked size.
    /// </summary>
    public static class BentleyRSSResourceManager
    {
        private static readonly ResourceManager s_strings =
            new ResourceManager("Bentley.RSS.Support.Strings", typeof(BentleyRSSResourceManager).Assembly);

        /// <summary>Gets the text of the given name; the name itself when none is known.</summary>
        public static string GetLocalizedString(string name)
        {
            return s_strings.GetString(name) ?? name;
        }

        /// <summary>Gets the icon of the given name at the given size; never null.</summary>
        public static Bitmap GetIconBitmapByName(string name, Size size)
        {
            return new Bitmap(size.Width, size.Height);
        }
    }
}
