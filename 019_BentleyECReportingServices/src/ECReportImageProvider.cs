#if !MDLAPPS
using System;
using System.Globalization;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Bentley.EC.AbstractUI;
using Bentley.EC.Plugin;
using Bentley.EC.Presentation.Image;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using Bentley.Collections;
using Bentley.Exceptions;
using Bentley.General;
using Bentley.ECObjects.Schema;

namespace Bentley.EC.ReportingServices
{
  class ECReportImageProvider : ImageProvider
  {
    #region ImageProvider Implementation

    /// <summary>
    /// Gets the Image associated with the given ImageKey (Can be null if nothing to provide)
    /// </summary>
    /// <param name="connection">see base class</param>
    /// <param name="imageKey">see base class</param>
    /// <param name="extendedParameters">see base class</param>
    /// <returns>see base class</returns>
    public override ECImage GetImage(RepositoryConnection connection, ImageKey imageKey, IExtendedParameters extendedParameters)
    {
      if (null == imageKey)
      {
        throw ThrowingPolicy.Apply(new ArgumentNullException("imageKey"));
      }

      if (null == imageKey.ID)
      {
        return null;
      }

      if (connection != null && !ECReportConnectionProvider.SupportsConnection(connection))
      {
        return null;
      }

      ECImage itemImage = GetEmbeddedIcon(imageKey);
      if (null == itemImage)
      {
        itemImage = GetEmbeddedBitmap(imageKey);
      }

      return itemImage;
    }

    /// <summary>
    /// Gets an image key for instances of a table
    /// </summary>
    /// <param name="connection">see base class</param>
    /// <param name="ecClass">see base class</param>
    /// <param name="size">see base class</param>
    /// <param name="extendedParameters">see base class</param>
    /// <returns></returns>
    public override ImageKey GetKeyFromClass(RepositoryConnection connection, IECClass ecClass, Size size, IExtendedParameters extendedParameters)
    {
      if (null == ecClass)
      {
        throw ThrowingPolicy.Apply(new ArgumentNullException("ecClass"));
      }

        if (ecClass.Name == ECReportSchemaFileLocater.EC_REPORT_CATEGORY_CLASSNAME)//"REPORT_CATEGORY" =
        {
            // Add image and return image key...
            return new ImageKey("ECLiteralImage://FolderClosed");
        }
        
        else if (ecClass.Name == ECReportSchemaFileLocater.EC_REPORT_CLASSNAME)//"REPORT" = EC_REPORT_CLASSNAME
        {
            // Add image and return image key...Report Icon.
            return new ImageKey("ECLiteralImage://Report");
        }

      return null;
    }

    /// <summary>
    /// Gets the plugin.
    /// </summary>
    /// <param name="session">See base class</param>
    /// <returns>See base class</returns>
    public override ECPluginIdentifier GetECPluginIdentifier(ECSession session)
    {
      if (session == null)
      {
          LocalizedStrings.Culture = System.Threading.Thread.CurrentThread.CurrentUICulture;
      }
      else
      {
          LocalizedStrings.Culture = session.UICulture;
      }

      return new ECPluginIdentifier("Bentley.EC.ReportingServices", LocalizedStrings.PluginDisplayName);
    }

    #endregion

    #region Private Functions

    /// <summary>
    /// Gets an embedded image from the executing assembly
    /// </summary>
    /// <param name="fileName">Name of the file.</param>
    /// <param name="imageKey">The image key.</param>
    /// <returns>ECImage</returns>
    private static ECImage GetEmbeddedImage(string fileName, ImageKey imageKey)
    {
      Assembly assembly = Assembly.GetExecutingAssembly();
      Stream stream = assembly.GetManifestResourceStream(fileName);
      if (null == stream)
      {
        return null;
      }

      ECImage itemImage = new ECImage(imageKey.Type, imageKey.ID);
      Bitmap bitmap = new Bitmap(stream);

      itemImage.Image = bitmap;
      itemImage.IsDefault = true;
      itemImage.SuggestedFileName = fileName;
      return itemImage;
    }

    /// <summary>
    /// Gets an embedded bitmap from plugin.
    /// </summary>
    /// <param name="imageKey">The image key.</param>
    /// <returns>ECImage</returns>
    private static ECImage GetEmbeddedBitmap(ImageKey imageKey)
    {
      string fileName = imageKey.ID + "_" + imageKey.Size.Width.ToString(CultureInfo.InvariantCulture) + "_" + imageKey.Size.Height.ToString(CultureInfo.InvariantCulture) + ".bmp";
      return GetEmbeddedImage(fileName, imageKey);
    }

    /// <summary>
    /// Gets the icon from plugin.
    /// </summary>
    /// <param name="imageKey">The image key.</param>
    /// <returns></returns>
    private static ECImage GetEmbeddedIcon(ImageKey imageKey)
    {
      string fileName = imageKey.ID + ".ico";

      Assembly assembly = Assembly.GetExecutingAssembly();
      Stream stream = assembly.GetManifestResourceStream(fileName);
      if (null == stream)
      {
        return null;
      }

      IconExtractionHelper extracter = new IconExtractionHelper(stream);
      Icon icon = extracter.GetIcon(imageKey.Size, 32);
      if (null == icon)
      {
        return null;
      }

      ECImage itemImage = new ECImage(imageKey.Type, imageKey.ID);

      itemImage.Image = icon.ToBitmap();
      itemImage.IsDefault = true;
      itemImage.SuggestedFileName = fileName;
      return itemImage;
    }
    #endregion
  }
}
#endif
