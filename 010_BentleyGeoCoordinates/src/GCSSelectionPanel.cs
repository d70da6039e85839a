using System;
using System.Drawing;
using System.Windows.Forms;
using System.Resources;
using System.Runtime.InteropServices;
using System.IO;
using System.Reflection;

using Bentley.GeoCoordinates;
using Bentley.Geometry;

namespace Bentley.GeoCoordinates
{
    /// <Summary>
    /// This is a completely self-contained library selection panel. Each instance of this panel
    /// is given 'Selected GCS', an optional Favorites list (a file list of user's favorites, with pipes between them, Favorites.dgnlib;File2.dgnlib).
    /// Further, there is the ability to hook up an instance of IHostFormProvider that this panel will
    /// use to get the dialogs to show to give datums/ellipsoids/properties/group properties.
    /// If no instance is provided, a default which returns empty forms for all dialogs is used.
    /// This way if you don't care about the features provided by those dialog boxes,
    /// you don't have to act on them.
    /// @hierarchy GCSSelectionPanel
    /// </Summary>
    public class GCSSelectionPanel : System.Windows.Forms.Panel
        {
        /// <summary>
        /// The panel sets AcceptButton and CancelButton on this form, so hostForm must not be null.
        /// </summary>
        System.Windows.Forms.Form           m_hostForm;

        System.Windows.Forms.TabControl     m_tabControl;
        System.Windows.Forms.TabPage        m_libraryPage;
        System.Windows.Forms.TabPage        m_searchPage;
        System.Windows.Forms.Button         m_searchPageAcceptButton;
        System.Windows.Forms.Button         m_okButton;
        System.Windows.Forms.Button         m_cancelButton;
        System.Windows.Forms.Panel          m_bottomPanel;
        IHostFormProvider                   m_hostFormProvider;     //These dialogs are obtained from Bentley products that bind against DgnGcsSelector.dll

        LibrarySelectionControl             m_librarySelectionControl;
        SearchSelectionControl              m_searchSelectionControl;

        BaseGeoCoordinateSystem             m_selectedGCS;
        /// <summary>
        /// The library tab and the search tab each keep their own last selection. m_selectedGCS
        /// points to whichever one belongs to the active tab.
        /// </summary>
        BaseGeoCoordinateSystem             m_libraryPageSelectedGCS;
        BaseGeoCoordinateSystem             m_searchPageSelectedGCS;

        string                              m_userOrganizationName;

        /// <summary>
        /// PANELWIDTH, PANELHEIGHT and BTN_Y are not read anywhere in this class; the layout code
        /// repeats the literals 300, 40 and 12.
        /// </summary>
        static int                          PANELWIDTH = 300;       // The size of the bottom panel that holds the OK/Cancel buttons.
        static int                          PANELHEIGHT = 40;
        static int                          BTN_Y = 12;             // y-coordinate of the OK/Cancel buttons.

        public static string                LibraryImageKey = "Library";
        public static string                FavoritesImageKey = "Favorites";
        public static string                GroupImageKey = "Group";
        public static string                GCSImageKey = "GCS";

        /*---------------------------------------------------------------------------------**//**
        * @description creates a user interface for selecting a GCS.
        * @param initialSelection InitialSelection, which may be null (coordiante system is not currently selected)
        * @param favoritesFileList FavoritesFileList, which may be null
        * @param hostForm The form that hosts this control
        * @param imageList The image list containing a Library, Favorites, Group, and GCS image. May be null.
        * @param createFavoritesIfNeeded If true a Favorites list will be created if it is empty
        * @param allowOrganizationModification If true the control will allow groups to be created, deleted, and renamed, and GCSes to move around groups.
        * @param allowUserLibraryModification Flag that "I can modify the library"
        * @param hostFormProvider Optional class for creation of Bentley specific dialog boxes
        * @param gcsFilter Filter applied to the coordinate systems shown
        * @param searchSettingsSaver Saves the settings of the search page
        +===============+===============+===============+===============+===============+======*/
        public GCSSelectionPanel (BaseGeoCoordinateSystem initialSelection, string favoritesFileList, System.Windows.Forms.Form hostForm, System.Windows.Forms.ImageList imageList, [MarshalAs (UnmanagedType.U1)] bool createFavoritesIfNeeded, [MarshalAs (UnmanagedType.U1)] bool allowOrganizationModification, [MarshalAs (UnmanagedType.U1)] bool allowUserLibraryModification, IHostFormProvider hostFormProvider, GCSFilterDelegate gcsFilter, ISearchSettingsSaver searchSettingsSaver)
            {
            bool successfulLoad = false;
            // If initialization throws, the base panel is disposed before the exception leaves the
            // constructor. This version skips this class's Dispose override, so SaveSettings is
            // not called on a half-built control.
            try
                {
                m_hostForm = hostForm;

                if (null == hostFormProvider)
                    m_hostFormProvider = new DefaultHostFormProvider();
                else
                    m_hostFormProvider = hostFormProvider;

                // GetDefaultImageList returns null if it fails, so imageList can still be null
                // when passed on.
                if (null == imageList)
                    imageList = GetDefaultImageList ();

                InitializeComponent (initialSelection, favoritesFileList, imageList, createFavoritesIfNeeded, allowOrganizationModification, allowUserLibraryModification, gcsFilter, searchSettingsSaver);                   
                successfulLoad = true;
                }
            finally
                {
                if (!successfulLoad)
                    base.Dispose (true);
                }
            }

        /*---------------------------------------------------------------------------------**//**
        * @description creates a user interface for selecting a GCS, without saving search settings.
        * @param initialSelection InitialSelection, which may be null (coordiante system is not currently selected)
        * @param favoritesFileList FavoritesFileList, which may be null
        * @param hostForm The form that hosts this control
        * @param imageList The image list containing a Library, Favorites, Group, and GCS image. May be null.
        * @param createFavoritesIfNeeded If true a Favorites list will be created if it is empty
        * @param allowOrganizationModification If true the control will allow groups to be created, deleted, and renamed, and GCSes to move around groups.
        * @param allowUserLibraryModification Flag that "I can modify the library"
        * @param hostFormProvider Optional class for creation of Bentley specific dialog boxes
        * @param gcsFilter Filter applied to the coordinate systems shown
        +===============+===============+===============+===============+===============+======*/
        public GCSSelectionPanel (BaseGeoCoordinateSystem initialSelection, string favoritesFileList, System.Windows.Forms.Form hostForm, System.Windows.Forms.ImageList imageList, [MarshalAs (UnmanagedType.U1)] bool createFavoritesIfNeeded, [MarshalAs (UnmanagedType.U1)] bool allowOrganizationModification, [MarshalAs (UnmanagedType.U1)] bool allowUserLibraryModification, IHostFormProvider hostFormProvider, GCSFilterDelegate gcsFilter)
            {
            bool successfulLoad = false;
            try
                {
                m_hostForm = hostForm;

                if (null == hostFormProvider)
                    m_hostFormProvider = new DefaultHostFormProvider();
                else
                    m_hostFormProvider = hostFormProvider;

                if (null == imageList)
                    imageList = GetDefaultImageList ();

                // A null saver means search settings are not persisted.
                InitializeComponent (initialSelection, favoritesFileList, imageList, createFavoritesIfNeeded, allowOrganizationModification, allowUserLibraryModification, gcsFilter, null);                   
                successfulLoad = true;
                }
            finally
                {
                if (!successfulLoad)
                    base.Dispose (true);
                }
            }

        private void ReleaseControls()
            {
            // Search settings are saved before the pages are disposed, while the search control
            // still exists.
            SearchSelectionControl sss = m_searchSelectionControl;
            if (null != sss)
                sss.SaveSettings (); 

            System.Windows.Forms.TabPage lp = m_libraryPage;
            if (null != lp)
                {
                lp.Dispose ();
                m_libraryPage = null;
                }

            System.Windows.Forms.TabPage sp = m_searchPage;
            if (null != sp)
                {
                sp.Dispose ();
                m_searchPage = null;
                }

            System.Windows.Forms.TabControl tc = m_tabControl;
            if (null != tc)
                {
                tc.Dispose ();
                m_tabControl = null;
                }
            }

        public BaseGeoCoordinateSystem SelectedGCS
            {
            get
                {
                BaseGeoCoordinateSystem gcs = m_selectedGCS;

                // The caller gets a new wrapper built on the same Peer, so disposing it does not
                // dispose the panel's own m_selectedGCS object.
                if (null == gcs)
                    return gcs;
                    
                return new BaseGeoCoordinateSystem (gcs.Peer);
                }
            }

        /*---------------------------------------------------------------------------------**//**
        * This method predefines this extra ImageList methods, for clients (MicroStation) who
        * need to get the extra image list they have to pass in, of the proper size, for image
        * support in this control.
        +---------------+---------------+---------------+---------------+---------------+------*/
        public System.Windows.Forms.ImageList GetDefaultImageList ()
            {
            try
                {
                System.Windows.Forms.ImageList imageList = new System.Windows.Forms.ImageList ();
                // The size is read but not used; the icons are scaled to the ImageList's default
                // ImageSize.
                Size size = imageList.ImageSize;
            
                imageList.ColorDepth = ColorDepth.Depth32Bit;

                Assembly asm = System.Reflection.Assembly.GetExecutingAssembly ();
                System.Drawing.Icon geoCoordicon, libraryIcon = null;
                Stream imageStream = null;
            
                imageStream = asm.GetManifestResourceStream ("FolderClosed.ico");
                libraryIcon = new System.Drawing.Icon (imageStream);
                imageStream = asm.GetManifestResourceStream ("GeoCoord.ico");
                geoCoordicon = new System.Drawing.Icon (imageStream);

                System.Windows.Forms.ImageList.ImageCollection images = imageList.Images;

                // Library, Favorites and Group all share the folder icon. These keys must match
                // the ImageKey values the tree nodes set.
                images.Add (LibraryImageKey, libraryIcon);
                images.Add (FavoritesImageKey, libraryIcon);
                images.Add (GroupImageKey, libraryIcon);
                images.Add (GCSImageKey, geoCoordicon);

                return imageList;
                }
            catch (System.Exception)
                {
                return null;
                }
            }

        public string UserOrganizationName
            {
            set {m_userOrganizationName = value;}
            get {return m_userOrganizationName;}
            }

        public void WriteOrganizationFiles()
            {
            // This throws NullReferenceException if called after construction failed, because
            // m_librarySelectionControl would then be unset.
            m_librarySelectionControl.WriteOrganizationFiles();
            }

        /*---------------------------------------------------------------------------------**//**
        * The library tree and search grid may set the current selection
        +---------------+---------------+---------------+---------------+---------------+------*/
        internal void SetSelectedGCS (BaseGeoCoordinateSystem gcs, object sender)
            {
            if (null != gcs)
                {
                // The incoming gcs is not stored. A new wrapper on its Peer is stored instead, so
                // the caller stays the owner of gcs.
                IntPtr peerCopy = gcs.Peer;
                m_selectedGCS = new BaseGeoCoordinateSystem (peerCopy);

                // The sender decides which tab's remembered selection gets replaced. Any other
                // sender changes only the current selection, and its wrapper is then not tracked
                // for disposal.
                if ((object) m_librarySelectionControl == sender)
                    {
                    // NOTE We are done with the current library selection, so get rid of it (especially to avoid leaks in the using dgnlib via CS, mslib case)
                    BaseGeoCoordinateSystem curSel = m_libraryPageSelectedGCS;

                    // The old wrapper is disposed only when it was the tab's remembered one. If it
                    // is still referenced as m_selectedGCS, that reference becomes disposed.
                    if (null != curSel)
                        curSel.Dispose();

                    m_libraryPageSelectedGCS = m_selectedGCS;
                    }
                else if ((object) m_searchSelectionControl == sender)
                    {
                    // NOTE We are done with the current search selection, so get rid of it (especially to avoid leaks in the using dgnlib via CS, mslib case)
                    BaseGeoCoordinateSystem curSel = m_searchPageSelectedGCS;
        
                    if (null != curSel)
                        curSel.Dispose();

                    m_searchPageSelectedGCS = m_selectedGCS;
                    }

               }
            else
                m_selectedGCS = null;
                
            // OK is enabled only when something is selected. The same rule is applied again on
            // every tab switch.
            m_okButton.Enabled = (null != m_selectedGCS);
            }

        internal void AddGCSToFavorites (BaseGeoCoordinateSystem gcs)
            {
            m_librarySelectionControl.AddGCSToFavorites (gcs);
            }

        /*---------------------------------------------------------------------------------**//**
        * Some tree nodes in the control need to be able throw dialogs up -
        * Group Properties, GCS Properties, Library Properties, Ellipsoids, Datums (read-only warning)
        +---------------+---------------+---------------+---------------+---------------+------*/
        internal IHostFormProvider HostFormProvider
            {
            get {return m_hostFormProvider;}
            }

        private void TabPageChanged (object sender, TabControlEventArgs eventArgs)
            {
            // Each tab has its own Enter-key button and its own remembered selection. The search
            // page uses the button given to SearchSelectionControl.
            if (TabControlAction.Selected == eventArgs.Action)
                {
                if ((object) m_searchPage == (object) eventArgs.TabPage)
                    {
                    m_hostForm.AcceptButton = m_searchPageAcceptButton;
                    m_selectedGCS = m_searchPageSelectedGCS;
                    }
                else
                    {
                    m_hostForm.AcceptButton = m_okButton;
                    m_selectedGCS = m_libraryPageSelectedGCS;
                    }
                }

            // This runs for every Selected event, including ones that don't change the selection.
            m_okButton.Enabled = (null != m_selectedGCS);
            }

        private void InitializeComponent (BaseGeoCoordinateSystem initialSelection, string favoritesFileList, System.Windows.Forms.ImageList imageList, [MarshalAs (UnmanagedType.U1)] bool createFavoritesIfNeeded, [MarshalAs (UnmanagedType.U1)] bool allowOrganizationModification, [MarshalAs (UnmanagedType.U1)] bool allowUserLibraryModification, GCSFilterDelegate gcsFilter, ISearchSettingsSaver searchSettingsSaver)
            {   														   
            m_okButton = new System.Windows.Forms.Button ();
            m_cancelButton = new System.Windows.Forms.Button ();

	        m_okButton.DialogResult = System.Windows.Forms.DialogResult.OK;

	        m_okButton.Location = new System.Drawing.Point (20, 12);
	        m_okButton.Size = new System.Drawing.Size (96, 24);
            m_okButton.TabIndex = 10;            
	        m_okButton.Text = GeoCoordinateLocalization.GetLocalizedString ("Ok");
	
	        m_cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel; 

	        m_cancelButton.Location = new System.Drawing.Point (130, 12);
            m_cancelButton.Size = new System.Drawing.Size (96, 24);
	        m_cancelButton.TabIndex = 11;
	        m_cancelButton.Text = GeoCoordinateLocalization.GetLocalizedString ("Cancel");
            // From here on the host form's Enter and Escape keys belong to this panel. These
            // assignments fail with a null host form.
            m_hostForm.AcceptButton = m_okButton;
            m_hostForm.CancelButton = m_cancelButton;

            m_bottomPanel = new System.Windows.Forms.Panel ();
            m_bottomPanel.Size = new System.Drawing.Size(300,40);
	        // Docking decides the bottom strip's width; the Size set above only fixes its 40-pixel
	        // height.
	        m_bottomPanel.Dock = System.Windows.Forms.DockStyle.Bottom;
            m_bottomPanel.SuspendLayout();

	        m_bottomPanel.Controls.Add(m_okButton);
	        m_bottomPanel.Controls.Add(m_cancelButton);

	        m_bottomPanel.ResumeLayout();

            // Library page panel
            m_libraryPage = new System.Windows.Forms.TabPage();
            m_libraryPage.Text = GeoCoordinateLocalization.GetLocalizedString("Library");
            m_libraryPage.Dock = System.Windows.Forms.DockStyle.Fill;
            m_libraryPage.TabIndex = 0;

            m_librarySelectionControl = new LibrarySelectionControl(initialSelection, favoritesFileList, imageList, createFavoritesIfNeeded, allowOrganizationModification, allowUserLibraryModification, this, gcsFilter);
            m_librarySelectionControl.Dock = System.Windows.Forms.DockStyle.Fill;
            m_libraryPage.Controls.Add(m_librarySelectionControl);

            // Search page panel
            m_searchPageAcceptButton = new System.Windows.Forms.Button();
            m_searchPage = new System.Windows.Forms.TabPage();
            m_searchPage.Text = GeoCoordinateLocalization.GetLocalizedString("Search");
            m_searchPage.Dock = System.Windows.Forms.DockStyle.Fill;
            // The search page's TabIndex is 2; the display order comes from the order the pages
            // are added below.
            m_searchPage.TabIndex = 2;

            m_searchSelectionControl = new SearchSelectionControl(m_searchPageAcceptButton, this, gcsFilter, searchSettingsSaver);
            m_searchPage.Controls.Add(m_searchSelectionControl);

            // Tab control
            m_tabControl = new System.Windows.Forms.TabControl();
	        m_tabControl.Location = new System.Drawing.Point(0,0);
	        m_tabControl.SelectedIndex = 0;
            m_tabControl.TabIndex = 0;
            m_tabControl.Dock = System.Windows.Forms.DockStyle.Fill;
            // Selected does not fire for the first page at startup, so AcceptButton and the
            // initial state come from the setup above.
            m_tabControl.Selected += new System.Windows.Forms.TabControlEventHandler (TabPageChanged);
            m_tabControl.SuspendLayout();
            m_tabControl.Controls.Add(m_libraryPage);
            m_tabControl.Controls.Add(m_searchPage);
            m_tabControl.ResumeLayout();

            // Add the tabs and bottom bar
            this.SuspendLayout();
            // With Fill and Bottom docking, a control added later docks first. The bottom panel
            // therefore takes its 40 pixels and the tab control fills what is left.
            this.Controls.Add(m_tabControl);
            this.Controls.Add(m_bottomPanel);
	        this.ResumeLayout();

	        // The panel defaults to 750x600; the host can resize it afterwards.
	        Size = new System.Drawing.Size(750, 600);
            }

        protected override void Dispose (bool disposing)
            {
            if (disposing)
                {
                try
                    {
                    // Controls are released before the base dispose, even if ReleaseControls
                    // throws. The finalizer path touches no managed controls.
                    ReleaseControls();
                    }
                finally
                    {
                    base.Dispose (true);
                    }
                }
            else
                {
                base.Dispose (false);
                }

            }
        }
}
