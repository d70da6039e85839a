namespace Bentley.RSS.Support
{
    using System.Drawing;

    /// <summary>
    /// Gets an icon bitmap by its name and size.
    /// </summary>
    public delegate Bitmap GetIconBitmapByNameDelegate(string name, Size size);

    /// <summary>
    /// Gets a localized string by its name.
    /// </summary>
    public delegate string GetLocalizedStringDelegate(string name);
}
