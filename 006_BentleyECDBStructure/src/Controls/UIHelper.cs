using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
	internal abstract class UIHelper
	{
		/// <summary>
		/// Loads the embedded images from the specified resource name into the specified image list.
		/// </summary>
		/// <param name="imageList">The list to add the images to.</param>
		/// <param name="resourceIdentifier">The identifier of the embedded resource (can be obtained via "Assembly.GetManifestResourceNames" method).</param>
		public static void LoadImages(ImageList imageList, string resourceIdentifier)
		{
            System.Reflection.Assembly thisExe;
            thisExe = System.Reflection.Assembly.GetExecutingAssembly();

            // The strip is cut into images of the image list's ImageSize, so the bitmap width
            // should be a multiple of that width.
            System.Drawing.Bitmap bitmap = new System.Drawing.Bitmap(thisExe.GetManifestResourceStream(resourceIdentifier), false);

            // The top-left pixel's colour is treated as the background and made transparent
            // throughout the strip.
            bitmap.MakeTransparent(bitmap.GetPixel(0, 0));

            imageList.Images.AddStrip(bitmap);
		}
	}
}
