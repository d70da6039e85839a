// Stand-in for the maker's EC presentation services (Bentley.EC.Presentation.Image,
// Bentley.ECObjects.Standards): class images (none are kept here: every lookup answers "no image")
// and the standard instance label (the value of an "InstanceLabel" property, if the class has one).
using System.Drawing;
using Bentley.Collections;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Repository;

namespace Bentley.EC.Presentation.Image
    {
    public class ImageKey { }

    public class ECImage
        {
        public System.Drawing.Image Image { get; set; }
        }

    public class ImageService
        {
        public ImageKey GetKeyFromClass (RepositoryConnection connection, IECClass ecClass, Size size, IExtendedParameters parameters) { return null; }
        public ECImage GetImage (RepositoryConnection connection, ImageKey key, IExtendedParameters parameters) { return null; }
        }

    public static class ImageServiceFactory
        {
        private static readonly ImageService s_service = new ImageService ();
        public static ImageService GetService () { return s_service; }
        }
    }

namespace Bentley.ECObjects.Standards
    {
    public static class InstanceLabel
        {
        public static string Get (IECInstance instance)
            {
            IECPropertyValue value = instance.FindPropertyValue ("InstanceLabel", false, false, false);
            return null == value ? null : value.StringValue;
            }
        }
    }
