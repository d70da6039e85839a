using System;
using System.Collections.Generic;

using Bentley.Collections;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Instance;
using Bentley.ECSystem.Repository;
using Bentley.EC.Presentation.Image;
using System.Drawing;
using Bentley.ECObjects.Standards;
using Bentley.ECObjects;
using Bentley.ECExchange.Differencing;
using System.Reflection;
using System.Windows.Forms;

namespace Bentley.ECExchangeApplication.Controls.Differencing
{
    /// <summary>
    /// This class is supports extending the presentation functionality in catalog.
    /// </summary>
    public class PresentationExtensions
    {
        private INamingExtension _naming;
        private IImagingExtension _imaging;

        internal event EventHandler ImagingExtensionChanged;
        
        internal PresentationExtensions()
        {
            Imaging = new DefaultImagingExtension();
            Naming = new DefaultNamingExtension();
        }

        /// <summary>
        /// Used to override the standard Image behavior in the Diff Control.
        /// </summary>
        public IImagingExtension Imaging
        {
            get { return _imaging; }
            set
            {
                // Assigning the current instance again does nothing and raises no event.
                if (Imaging != value)
                {
                    // Null restores a DefaultImagingExtension. If the default is already in place,
                    // nothing changes and the event is not raised, so the image list is not
                    // rebuilt.
                    if (value != null)
                        _imaging = value;
                    else if (!(_imaging is DefaultImagingExtension))
                        _imaging = new DefaultImagingExtension();
                    else
                        return;
                    // Subscribers such as ImageProvider rebuild their cached icons when this event
                    // fires.
                    if (ImagingExtensionChanged != null)
                        ImagingExtensionChanged(this, EventArgs.Empty);
                }
            }
        }

        /// <summary>
        /// Used to override the standard Naming behavior in the Diff Control.
        /// </summary>
        public INamingExtension Naming
        {
            get { return _naming; }
            set
            {
                if (Naming != value)
                {
                    // Null restores the default naming. Unlike Imaging, no event is raised here,
                    // because names are not cached.
                    if (value == null)
                        _naming = new DefaultNamingExtension();
                    else
                        _naming = value;
                }
            }
        }

        /// <summary>
        /// Allows the client to handle the FilterProperty event which is triggered as the control
        /// gets ready to filter properties.
        /// </summary>
        public event EventHandler<DiffControlFilterGridPropertyArgs> FilterGridProperty;

        internal void RaiseFilterGridProperty(DiffControlFilterGridPropertyArgs args)
        {
            // Clients may set Ignore on the args, and the caller reads it after this returns.
            if (FilterGridProperty != null)
                FilterGridProperty(this, args);
        }
    }

    /// <summary>
    /// The event args for the FilterGridProperty event.
    /// </summary>
    public class DiffControlFilterGridPropertyArgs : EventArgs
    {
        private bool _ignore;
        private string _property;
        private IECInstance _sourceInstance;
        private IECInstance _targetInstance;

        /// <summary>
        /// Set to true to ignore filtering of the property and allow the standard behavior to occur.
        /// For example, you may want to ignore formatting of a byte array and show the text content
        /// of it.
        /// </summary>
        public bool Ignore
        {
            get { return _ignore; }
            set { _ignore = value; }
        }

        /// <summary>
        /// Property to determine if the value of an instance is the same as the related instance.
        /// This property is usefull when Ignore is set to true.  If the client is presenting their
        /// own version of a property, they may want to set the text color of the property to blue to
        /// indicate to the user that there is a difference.
        /// </summary>
        public bool IsEqual
        {
            get
            {
                // If either property value is null, the result is false, even when both are null.
                // Otherwise the values are compared by their text form, so values of different
                // types can count as equal when their text matches.
                IECPropertyValue sourceValue = this.SourceInstance[PropertyName];
                IECPropertyValue targetValue = this.TargetInstance[PropertyName];
                if (sourceValue == null || targetValue == null)
                    return false;

                return sourceValue.ToString() == targetValue.ToString();
            }
        }

        /// <summary>
        /// The access string for the related property.
        /// </summary>
        public string PropertyName
        {
            get { return _property; }
        }

        /// <summary>
        /// The source instance being examined that owns the related property.
        /// </summary>
        public IECInstance SourceInstance
        {
            get { return _sourceInstance; }
        }

        /// <summary>
        /// The target instance being examined that owns the related property.
        /// </summary>
        public IECInstance TargetInstance
        {
            get { return _targetInstance; }
        }

        internal DiffControlFilterGridPropertyArgs(IECInstance sourceInstance, IECInstance targetInstance, string propertyname)
        {
            _sourceInstance = sourceInstance;
            _targetInstance = targetInstance;
            _property = propertyname;
        }
    }

    /// <summary>
    /// A default implemtation of the Naming extension used for the differencing control.
    /// </summary>
    public class DefaultNamingExtension : INamingExtension
    {
        #region INamingExtension Members

        /// <summary>
        /// The default implementation for the differencing control's naming extension interface.  This method will
        /// use the InstanceLabel standard class to find the name of the instance.  If an InstanceLabel was not provided
        /// or was not set with a naming value, this method will look for commmon naming properties as a last resort.
        /// 
        /// You can use the ECX Standard Schema's Code property and DsComment class to indicate your naming preference.  There has been overall
        /// support for InstanceLabel and Code across the entire ECObjects framework.  However, there are some Bentley schemas such as the PropertyCategory
        /// that utilize DsComment still.  Additionally, "ECProperty.DisplayLabel" is the first custom attribute this method looks for before looking for common
        /// properties. Being that InstanceLabel is a standard class, you may want to set Code before DsComment in case both exist.  Legacy support is also in this method
        /// where it checks for InstanceLabel before Code (which just means you can always include InstanceLabel before code and you will be compatible across both versions).
        /// </summary>
        /// <param name="instance"></param>
        /// <returns></returns>
        public string GetName(IECInstance instance)
        {
            string name = InstanceLabel.Get(instance);
            // A label that only repeats the class display label or class name is not treated as a
            // real name, so the common naming properties are tried instead.
            if(String.IsNullOrEmpty(name) || 
               name == ((IECNamedValueContainer)instance).ClassDefinition.DisplayLabel || 
               name == ((IECNamedValueContainer)instance).ClassDefinition.Name)
            {
                name = TryGetLabelFromProperties(instance);
            }
            return name;
        }

        private static string TryGetLabelFromProperties(IECInstance instance)
        {
            // The order matters here, because the first property with a non-empty string value
            // wins. If none matches, the result is null.
            string[] propertiesForName = {
                "DisplayLabel",
                "DISPLAY_LABEL",                
                "Label",
                "LABEL",
                "Name", 
                "NAME",             
                "TAG_NUMBER",
                "TAG_NO"};

            string name = null;

            for(int i = 0; name == null && i < propertiesForName.Length;)
            {
                // The index is advanced inside the call, and the loop stops as soon as a name is
                // found.
                name = TryGetPropertyValue(instance, propertiesForName[i++]);
            }
            return name;
        }

        private static string TryGetPropertyValue(IECInstance instance, string accessString)
        {
            IECPropertyValue value = instance.FindPropertyValue(accessString, false, false, false);
            // Only string-typed values count, so a non-string value in a property called "Name" is
            // skipped.
            if (value != null && !value.IsNull && value.Type == Bentley.ECObjects.ECObjects.StringType && !string.IsNullOrEmpty(value.StringValue))
                return value.StringValue;
            return null;
        }

        #endregion
    }

    /// <summary>
    /// Default implementation of the Imaging extension used by the differencing control.
    /// </summary>
    public class DefaultImagingExtension : IImagingExtension
    {
        private RepositoryConnection _connection;
        /// <summary>
        /// The repository connection that is used when pulling images from knowledge source images.
        /// </summary>
        public RepositoryConnection Connection
        {
            get { return _connection; }
            set { _connection = value; }
        }

        private IExtendedParameters _extendedParameters;
        /// <summary>
        /// The collection knowledge source image attributes that is provided to the image service
        /// calls to get the image for the ecclass.
        /// </summary>
        public IExtendedParameters ExtendedParameters
        {
            get { return _extendedParameters; }
            set { _extendedParameters = value; }
        }

        #region IImageExtension Members

        /// <summary>
        /// This is the default implementation for getting images to be displayed in the differencing control.  It
        /// utilizes the built in logic of the image service to find a knowledge source image to handle the image requirements.
        /// </summary>
        /// <param name="ecClass"></param>
        /// <returns></returns>
        public Image GetImage(IECClass ecClass)
        {
            // Without a connection no image lookup is made, and the caller falls back to the empty
            // icons.
            if (this.Connection == null)
                return null;

            // The 16x16 request matches the ImageList size used by ImageProvider.
            ImageKey imgKey = ImageServiceFactory.GetService().GetKeyFromClass(this.Connection, ecClass, new Size(16, 16), this.ExtendedParameters);
            if (imgKey == null)
                return null;
            ECImage image = ImageServiceFactory.GetService().GetImage(this.Connection, imgKey, this.ExtendedParameters);
            if (image == null)
                return null;
            return image.Image;
        }

        #endregion
    }

    internal class ImageProvider : IDisposable
    {
        private const string cExpandedFolderKey = "0 EXPANDED_FOLDER";
        private const string cCollapsedFolderKey = "0 COLLAPSED_FOLDER";
        private DiffManager _manager;
        private Dictionary<string, object> _processedItems = new Dictionary<string, object>();
        private Image _arrowDown;
        private Image _paperclip;

        private ImageList _imageList;

        public ImageProvider(DiffManager manager)
        {
            _manager = manager;
            _manager.Extensions.ImagingExtensionChanged += new EventHandler(Extensions_ImagingExtensionChanged);
            _imageList = new ImageList();
            _imageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit; 
            _imageList.ImageSize = new Size(16, 16);
            _arrowDown = UIHelper.LoadImage("Bentley.ECExchangeApplication.Controls.Differencing.Resources.arrow_down_small.bmp");
            _paperclip = UIHelper.LoadImage("Bentley.ECExchangeApplication.Controls.Differencing.Resources.paperclip.bmp");
            InitializeImageList();
        }

        public ImageList ImageList
        {
            get { return _imageList; }
        }

        /// <summary>
        /// A record present on only one side still gets an icon: the target class is used when
        /// there is one, otherwise the source class.
        /// </summary>
        public int GetImageIndex(ECKey key, bool differentByChild, bool hasBackedResources)
        {
            Pair<IECInstance> pair = _manager.Comparer.GetInstancePair(key);
            IECClass ecclass = pair.Target != null ? pair.Target.ClassDefinition : pair.Source.ClassDefinition;
            return GetImageIndex(ecclass, differentByChild, hasBackedResources);
        }

        public int GetImageIndex(IECClass ecClass, bool differentByChild, bool hasBackedResources)
        {
            //If we aren't showing domain images, always return an empty icon based on child and backed resources
            if (!_manager.Options.ShowDomainImages)
            {
                return GetEmptyImageIndex(differentByChild, hasBackedResources);
            }

            // The key is the schema name, class name and two flag digits, so "Plant" + "Pump" with
            // a child difference and no resources gives "PlantPump10".
            string key = GetKey(ecClass, differentByChild, hasBackedResources);
            if (_processedItems.ContainsKey(key))
            {
                int existingIndex = _imageList.Images.IndexOfKey(key);
                if(existingIndex >= 0)
                    return existingIndex;
                return GetEmptyImageIndex(differentByChild, hasBackedResources);
            }

            // The plain key is marked as processed before the extension is asked, so a class whose
            // extension returns no image is not queried again for its plain icon.
            if (!_processedItems.ContainsKey(GetKey(ecClass, false, false)))
                _processedItems.Add(GetKey(ecClass, false, false), null);

            //Try to retrieve the image from the extension and add it to the image list.  Then create 
            //versions of it if the class contains differences from child or we have backed resources.
            Image image = GetImageFromExtension(ecClass);                    
            if(image != null)
            {
                string keyPrefix = GetKeyPrefix(ecClass);
                // The plain image is stored under the "00" key because CreateModifiedImage clones
                // it from that key.
                ImageList.Images.Add(GetKey(keyPrefix, false, false), image);
                
                if (differentByChild || hasBackedResources)
                {
                    CreateModifiedImage(keyPrefix, differentByChild, hasBackedResources);
                    _processedItems.Add(GetKey(keyPrefix, differentByChild, hasBackedResources), null);
                }
            }
            else if (!_processedItems.ContainsKey(key))
            {
                _processedItems.Add(key, null);
            }

            // The recursive call ends after one more step, because every path above has put the
            // requested key into _processedItems. When no image was stored under that key,
            // IndexOfKey returns -1 and the empty icon for the flags is used.
            return GetImageIndex(ecClass, differentByChild, hasBackedResources);
        }

        public int GetExpandedFolderImageIndex(bool differentByChild)
        {
            return _imageList.Images.IndexOfKey(GetKey(cExpandedFolderKey, differentByChild, false));
        }

        public int GetCollapsedFolderImageIndex(bool differentByChild)
        {
            return _imageList.Images.IndexOfKey(GetKey(cCollapsedFolderKey, differentByChild, false));
        }

        /// <summary>
        /// This relies on the first four frames of StandardImages.bmp being ordered as plain, child
        /// difference, backed resources, and both.
        /// </summary>
        public int GetEmptyImageIndex(bool differentByChild, bool hasBackedResources)
        {
            if (!differentByChild && !hasBackedResources)
                return 0;
            if (!differentByChild)
                return 2;
            if (!hasBackedResources)
                return 1;
            return 3;
        }

        public Image GetImage(IECClass ecClass, bool differentByChild, bool hasBackedResources)
        {
            int index = GetImageIndex(ecClass, differentByChild, hasBackedResources);
            return ImageList.Images[index];
        }

        public Image GetImage(ECKey key, bool differentByChild, bool hasBackedResources)
        {
            int index = GetImageIndex(key, differentByChild, hasBackedResources);
            return ImageList.Images[index];
        }

        public void Dispose()
        {
            _imageList.Dispose();
        }

        private void InitializeImageList()
        {
            // Clearing both the list and the processed set drops every icon from the previous
            // extension, so indices handed out earlier may no longer point to the same image.
            _imageList.Images.Clear();
            _processedItems.Clear();

            // AddStrip cuts the bitmap into 16-pixel-wide frames to match ImageSize. Frames 0 to 3
            // are the empty icons and frames 4 and 5 are the folders, so the strip must hold at
            // least six frames.
            Assembly thisExe = System.Reflection.Assembly.GetExecutingAssembly();
            Bitmap image = new Bitmap(thisExe.GetManifestResourceStream("Bentley.ECExchangeApplication.Controls.Differencing.Resources.StandardImages.bmp"));
            // The colour of the top-left pixel becomes transparent everywhere in the strip.
            image.MakeTransparent(image.GetPixel(0, 0));
            _imageList.Images.AddStrip(image);

            //Set the folder images
            _imageList.Images.SetKeyName(4, GetKey(cExpandedFolderKey, false, false));
            _imageList.Images.SetKeyName(5, GetKey(cCollapsedFolderKey, false, false));
            // Only the child-difference variants of the folders are built, which is why the folder
            // index methods take no resource flag.
            CreateModifiedImage(cExpandedFolderKey, true, false);
            CreateModifiedImage(cCollapsedFolderKey, true, false);
        }

        /// <summary>
        /// The "00" image for keyPrefix must already be in the list. It is cloned so the overlay
        /// never draws onto the shared original.
        /// </summary>
        private int CreateModifiedImage(string keyPrefix, bool differentByChild, bool hasBackedResources)
        {
            string originalKey = GetKey(keyPrefix, false, false);
            Image original = _imageList.Images[originalKey];
            Image image = (Image)original.Clone();
            using (Graphics g = Graphics.FromImage(image))
            {
                if (differentByChild)
                {                  
                    // The arrow is drawn at the lower left and the paperclip at the upper right of
                    // the 16x16 icon, so both overlays can appear together.
                    g.DrawImage(_arrowDown, 0, 5);
                }
                if (hasBackedResources)
                {
                    g.DrawImage(_paperclip, 10, 0);
                }
            }
            _imageList.Images.Add(GetKey(keyPrefix, differentByChild, hasBackedResources), image);
            // Add appends, so the new image is always the last one in the list.
            return _imageList.Images.Count - 1;
        }

        private Image GetImageFromExtension(IECClass ecClass)
        {
            return _manager.Extensions.Imaging.GetImage(ecClass);
        }

        private static string GetKey(IECClass cls, bool differentByChild, bool hasBackedResources)
        {
            return GetKey(GetKeyPrefix(cls), differentByChild, hasBackedResources);
        }

        private static string GetKeyPrefix(IECClass ecClass)
        {
            string prefix = "";
            if (ecClass.Schema != null)
                prefix = ecClass.Schema.Name;
            prefix += ecClass.Name;
            return prefix;
        }

        private static string GetKey(string keyPrefix, bool differentByChild, bool hasBackedResources)
        {
            return keyPrefix + (differentByChild ? "1" : "0") + (hasBackedResources ? "1" : "0");
        }

        private void Extensions_ImagingExtensionChanged(object sender, EventArgs e)
        {
            InitializeImageList();
        }
    }
}
