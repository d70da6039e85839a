/*
 * A panel that lists ellipsoid libraries and their ellipsoids in a tree on the left, with a
 * property pane on the right and Done, Edit, New and Delete buttons along the bottom. Editing
 * starts from the Edit button, a double-click or the Edit menu item. Each of these reaches
 * EditPropertiesClickEvent, which copies the selected node's ellipsoid and has EditEllipsoid show
 * the host-supplied modal form on that copy. If the user confirms, the original's ReplaceInLibrary
 * is called with the copy. A successful replace updates the node and the pane and sets the flag
 * that the host reads through NeedGCSReload. Delete and Cut hand the node to its parent
 * EllipsoidLibraryNode's DeleteMember, and Copy and Cut place the ellipsoid's key name on the
 * clipboard.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.Drawing;
using System.Reflection;

using ECObjects = Bentley.ECObjects;
using Bentley.GeoCoordinates;
using Bentley.UI.Controls.WinForms;


namespace Bentley.GeoCoordinates
    {        
    /// <summary>
    /// A control to allow the user to edit ellipsoid definitions.
    /// </summary>
    public partial class EllipsoidEditingPanel : Panel
        { 
        /// <summary>
        /// The owning form: the constructor makes the Done button its AcceptButton, and it is the
        /// owner of message boxes and is passed to DeleteMember.
        /// </summary>
        Form                                m_hostForm;
        Button                              m_doneButton;
        Button                              m_editButton;
        Button                              m_newButton;
        Button                              m_deleteButton;
        Panel                               m_bottomPanel;
        TreeView                            m_treeView;
        /// <summary>
        /// Shows whichever ellipsoid SetSelectedEllipsoid assigns; assigning null clears it.
        /// </summary>
        GeoEllipsoidPropertyPane            m_propertyPane;

        GCSECObjectModel                    m_ecObjectModel;
        ContextMenu                         m_contextMenu;
        IHostFormProvider2                  m_hostFormProvider;
        /// <summary>
        /// Unmanaged library pointer, stored as passed to the constructor; Dispose in this class
        /// does not release it.
        /// </summary>
        unsafe Cartographic.Library         *m_library;       
        String                              m_userOrganizationName;
        MenuItem                            m_cutMenuItem,      m_copyMenuItem,
                                            m_pasteMenuItem,    m_deleteFromLibraryMenuItem,
                                            m_editMenuItem;

        /// <summary>
        /// Set to true only after a successful ReplaceInLibrary in EditPropertiesClickEvent and
        /// never reset here, so once any edit is saved it stays true for the life of the panel.
        /// </summary>
        bool                                m_needGCSReload;
        
        /// <summary>
        /// Key of the ellipsoid icon in the default image list, also read by
        /// EllipsoidNode.InitializeImageKeys; a caller-supplied image list needs an image under
        /// this key for ellipsoid nodes to show an icon.
        /// </summary>
        public static String                EllipsoidImageKey = "Ellipsoid";
        
        /// <summary>
        /// The bottom panel is docked to the bottom, which stretches its width to the parent, so in
        /// practice only the 40-pixel height takes effect.
        /// </summary>
        const int       PANELWIDTH          = 300;
        const int       PANELHEIGHT         = 40;
        /// <summary>
        /// Top offset of every button inside the bottom panel; with 24-pixel-high buttons they span
        /// 12 to 36 within the 40-pixel panel.
        /// </summary>
        const int       BTN_Y               = 12;

        /// <summary>
        /// Status values returned by GeoEllipsoid.ReplaceInLibrary and tested in
        /// EditPropertiesClickEvent.
        /// </summary>
        const int       STATUS_IllegalKeyName   = -100040;
        const int       STATUS_LibraryReadOnly  = -100003;
        const int       STATUS_NameUnchanged    = -100042;
        const int       STATUS_Success          = 0;

        /// <summary>
        /// Creates the panel. <paramref name="hostFormProvider"/> is used to return the forms that are shown
        /// modally when an ellipsoid is edited.
        /// </summary>
        /// <param name="hostFormProvider">The provider of the modal forms.</param>
        public unsafe EllipsoidEditingPanel (Form hostForm, IHostFormProvider2 hostFormProvider, ImageList imageList, Cartographic.Library *library, String userOrganizationName) : base ()
            {
            // Stays false if any step below throws, so the finally block disposes the partly built
            // panel before the exception reaches the caller.
            bool        methodSucceeded = false;
            
            try
                {
                m_hostForm                      = hostForm;
                m_hostFormProvider              = hostFormProvider;          
                // One model per panel, later shared with the property pane in InitializeComponent.
                m_ecObjectModel                  = new GCSECObjectModel (false, false);

                m_library                        = library;
                // The fallback list is built from embedded icons; GetDefaultImageList returns null
                // on any failure, and the tree view then gets no images.
                if (null == imageList)
                    imageList = GetDefaultImageList ();
                
                m_userOrganizationName          = userOrganizationName;
                
                // Must run after the fields above are set, because it assigns
                // m_hostForm.AcceptButton and hands m_ecObjectModel to the property pane.
                InitializeComponent (imageList);
                
                methodSucceeded = true;
                }
            finally
                {
                if (!methodSucceeded)
                    base.Dispose (true);
                }
            }

        //==========================================================================================
        private void DisposeGroupNodes()
            {
            // Only the root collection is walked, so only top-level nodes that are GroupTreeNode
            // instances get disposed here.
            foreach (TreeNode node in m_treeView.Nodes)
                {
                GroupTreeNode       typeNode = node as GroupTreeNode;
                if (null != typeNode)
                    typeNode.Dispose ();
                }
            }
            
        /// <summary>
        /// Gets the default image list used to display nodes in the tree view.
        /// </summary>
        public ImageList GetDefaultImageList ()
            {
            ImageList       imageList;
            try
                {
                imageList = new ImageList ();
                Size        imageSize = imageList.ImageSize;

                // 32-bit depth keeps the icons' alpha channel.
                imageList.ColorDepth    = System.Windows.Forms.ColorDepth.Depth32Bit;

                Assembly assy = Assembly.GetExecutingAssembly ();
                Icon libIcon = null, ellipsoidIcon = null;

                // If a resource name is not found the stream is null and constructing the Icon
                // throws, which the catch below turns into a null return.
                Stream resource     = assy.GetManifestResourceStream ("FolderClosed.ico");
                libIcon  = new Icon (resource); 

                resource    = assy.GetManifestResourceStream ("GeoCoordEllipsoid.ico");
                ellipsoidIcon  = new Icon (resource);

                ImageList.ImageCollection    imageCollection = imageList.Images;
                // The library icon goes under GCSSelectionPanel.LibraryImageKey, the same key that
                // EllipsoidLibraryNode.InitializeImageKeys assigns to library nodes.
                imageCollection.Add (GCSSelectionPanel.LibraryImageKey, libIcon);
                imageCollection.Add (EllipsoidImageKey, ellipsoidIcon);

                return imageList;
                }
            catch (Exception)
                {
                return (null);
                }
            }
            
        /// <summary>
        /// Gets the host form provider.
        /// </summary>
        public IHostFormProvider2 HostFormProvider
            {
            get { return this.m_hostFormProvider; }
            }

        /// <summary>
        /// Lets the host check, after the panel closes, whether any ellipsoid was replaced in a
        /// library.
        /// </summary>
        public bool NeedGCSReload
            {
            get { return m_needGCSReload; }
            }   
        
        private void InitializeComponent (ImageList imageList) 
            {
            // Splits the panel: the tree goes in Panel1 and the property pane in Panel2.
            SplitContainer      splash = new SplitContainer ();

            //     
            // m_doneButton
            // 
            m_doneButton = new Button ();
            // Because of this DialogResult, clicking Done closes a modally shown host form with OK
            // and needs no click handler.
            m_doneButton.DialogResult = DialogResult.OK;
            m_doneButton.Location = new Point (20, BTN_Y);
            m_doneButton.Size = new System.Drawing.Size (96, 24);
            m_doneButton.TabIndex = 10;
            m_doneButton.Text = GeoCoordinateLocalization.GetLocalizedString ("Done");

            //     
            // m_editButton
            // 
            m_editButton = new Button ();
            m_editButton.Location = new Point (130, BTN_Y);
            m_editButton.Size = new System.Drawing.Size (96, 24);
            m_editButton.TabIndex = 12;
            m_editButton.Text = GeoCoordinateLocalization.GetLocalizedString ("Edit");
            m_editButton.Click += new EventHandler(EditPropertiesClickEvent);
            m_editButton.Enabled = false;

            // 
            // m_newButton
            // 
            m_newButton = new Button ();
            m_newButton.Location = new Point (240, BTN_Y);
            m_newButton.Size = new System.Drawing.Size (96, 24);
            m_newButton.TabIndex = 13;
            m_newButton.Text = GeoCoordinateLocalization.GetLocalizedString ("New");
            m_newButton.Click += new EventHandler(NewButtonClicked);

            // 
            // m_deleteButton
            // 
            m_deleteButton = new Button ();
            m_deleteButton.Location = new Point (350, BTN_Y);
            m_deleteButton.Size = new System.Drawing.Size (96, 24);
            m_deleteButton.TabIndex = 14;
            m_deleteButton.Text = GeoCoordinateLocalization.GetLocalizedString ("Delete");
            m_deleteButton.Click += new EventHandler(DeleteFromLibraryClickEvent);
            m_deleteButton.Enabled = false;

            // Pressing Enter in the host form clicks Done.
            m_hostForm.AcceptButton = m_doneButton;

            // 
            // m_bottomPanel
            // 
            m_bottomPanel = new Panel ();
            m_bottomPanel.Size = new Size (PANELWIDTH, PANELHEIGHT);
            m_bottomPanel.Dock = System.Windows.Forms.DockStyle.Bottom;
            // Layout is suspended while the four buttons are added and resumed once afterwards.
            m_bottomPanel.SuspendLayout();
            m_bottomPanel.Controls.Add (m_doneButton);
            m_bottomPanel.Controls.Add (m_editButton);
            m_bottomPanel.Controls.Add (m_newButton);
            m_bottomPanel.Controls.Add (m_deleteButton);

            m_bottomPanel.ResumeLayout ();

            //  TreeView
            // 
            m_treeView = new TreeView ();
            m_treeView.HideSelection = false;
            m_treeView.ImageList = imageList;
            m_treeView.Dock = System.Windows.Forms.DockStyle.Fill;
            m_treeView.AfterSelect += new TreeViewEventHandler(this.NodeSelected);
            m_treeView.NodeMouseDoubleClick += new TreeNodeMouseClickEventHandler(this.NodeDoubleClicked);
            m_treeView.NodeMouseClick += new System.Windows.Forms.TreeNodeMouseClickEventHandler(this.NodeClicked);

            // Has to fill the tree before the next line, since Nodes[0] throws if there is no root
            // node, and the constructor's finally then disposes the panel.
            PopulateLibraryNode ();
            
            // Select and expand the GCSLibrary root node
            m_treeView.SelectedNode     = m_treeView.Nodes[0];
            m_treeView.Nodes[0].Expand();
                
            // The pane starts with no ellipsoid and uses the panel's shared object model.
            m_propertyPane = new GeoEllipsoidPropertyPane (null, m_ecObjectModel, "GCSLibrary");
            m_propertyPane.LayoutPreset     = Bentley.UI.Controls.WinForms.GroupPanel.GroupLayoutPreset.Category;
            m_propertyPane.Dock             = DockStyle.Fill;

            //
            // splash container
            //
            splash.Panel1.Controls.Add (m_treeView);
            splash.Panel2.Controls.Add (m_propertyPane);
            splash.Dock                     = System.Windows.Forms.DockStyle.Fill;
            splash.Size = new System.Drawing.Size (450, 400);
            // Each side keeps at least 150 pixels, so at the initial width of 450 only 150 pixels
            // are left for moving the splitter.
            splash.Panel1MinSize = (150);
            splash.Panel2MinSize = (150);

            this.Dock = System.Windows.Forms.DockStyle.Fill;
            this.Size = new System.Drawing.Size (450, 450);
            SuspendLayout();
            // Add order matters: WinForms docks the control added last first, so m_bottomPanel
            // takes the bottom strip and the Fill-docked split container gets what remains. In the
            // reverse order the container would cover the buttons.
            this.Controls.Add(splash);
            this.Controls.Add(m_bottomPanel);
            ResumeLayout();
            }

        private void SetSelectedEllipsoid (GeoEllipsoid ellipsoid)
            {
            m_propertyPane.Ellipsoid = ellipsoid;
            }

        ///<summary>Open an editing form for the given ellipsoid. The ellipsoid is edited in place.</summary>
        ///<returns>true if the operation is successful</returns>
        private bool EditEllipsoid (GeoEllipsoid ellipsoid)
            {
            // CanEdit has to be true before the form contents are built. It is set back to false
            // once the dialog closes, whether the user pressed OK or cancelled.
            ellipsoid.CanEdit = true;

            // must construct the edit form after the set CanEdit, so it sets up things correctly
            Form editForm = HostFormProvider.GetEditEllipsoidForm ();
            // Constructed only for its effect on editForm; the reference is not kept.
            new EditEllipsoidFormContents (editForm, ellipsoid, true);
            DialogResult result = HostFormProvider.ShowModal (editForm);

            ellipsoid.CanEdit = false;
            if (editForm != null)
                editForm.Dispose();

            // Only OK counts as success, so the caller applies the edited copy only after OK; any
            // other result leaves the library untouched.
            return DialogResult.OK == result;
            }
            
        private void NodeDoubleClicked (Object sender, TreeNodeMouseClickEventArgs eventArgs)
            {
            // The edit it starts acts on the tree's SelectedNode rather than on eventArgs.Node, so
            // it relies on the double-click having selected this node.
            EllipsoidNode ellipsoidNode = eventArgs.Node as EllipsoidNode;
            if (null != ellipsoidNode)
                {
                m_propertyPane.Ellipsoid = ellipsoidNode.Ellipsoid;
                SetSelectedEllipsoid (ellipsoidNode.Ellipsoid);
                EditPropertiesClickEvent (sender, eventArgs);
                }
            else
                {
                // Double-clicking a node that is not an ellipsoid clears the property pane.
                SetSelectedEllipsoid (null);
                }
            }
            
        /// <summary>
        /// <param name="sender"></param>
        /// <param name="eventArgs"></param>
        /// Fires when a mouse event occurs on any nodes. The node will be selected (have focus)
        /// any time the user right-clicks on a node.
        /// </summary> 
        private void NodeClicked (Object sender, TreeNodeMouseClickEventArgs eventArgs)
            {
            // when the user right clicks on the node, we want the corresponding menu context to focus on that node.
            // so, make sure the node is selected, if the right-click lands on it
            if (System.Windows.Forms.MouseButtons.Right == eventArgs.Button)
                m_treeView.SelectedNode = eventArgs.Node;
            }

           
        /// <summary>
        /// Rebuilds the menu from the selected node's capability flags each time it pops up. For
        /// example, an EllipsoidNode outside the user library has CanCopyToClipboard and
        /// CanPasteFromClipboard true but CanDeleteFromLibrary and CanEdit false, so it gets only
        /// Copy and Paste.
        /// </summary>
        private void MenuPopupEvent (Object sender, EventArgs eventArgs)
            {
            ContextMenu         contextMenu = sender as ContextMenu;
            if (null == contextMenu)
                return;

            TreeView            treeView = this.m_treeView;
            if (null == treeView)
                return;
                
            // If the selection is not an EllipsoidTreeNode, the menu keeps whatever items it had
            // before.
            EllipsoidTreeNode selectedNode = treeView.SelectedNode as EllipsoidTreeNode;
            if (null == selectedNode)
                return;

            Menu.MenuItemCollection     items = contextMenu.MenuItems;
                        
            // Clearing first stops items added for the previously selected node from carrying
            // over.
            items.Clear ();
            if (selectedNode.CanCopyToClipboard)
                items.Add (m_copyMenuItem);

            if (selectedNode.CanPasteFromClipboard)
                items.Add (m_pasteMenuItem);

            if (selectedNode.CanDeleteFromLibrary)
                items.Add (m_deleteFromLibraryMenuItem);

            if (selectedNode.CanEdit)
                items.Add (m_editMenuItem);
            }
            
        
        //------------------- Context Menu Items -------------------------------
        // Row Operation Event Handlers
        private void PasteClickEvent (Object sender, EventArgs eventArgs)
            {
            TreeView            treeView = this.m_treeView;
            if (null == treeView)
                return;

            TreeNode selectedNode = treeView.SelectedNode;
            if (null == selectedNode)
                return;
                
            // Paste applies only to a library node itself or to a direct child of one.
            if (null == selectedNode as EllipsoidLibraryNode && null == selectedNode.Parent as EllipsoidLibraryNode)
                return;

            IDataObject     dataObject  = Clipboard.GetDataObject ();
            }

        private void CopyMemberClickEvent (Object sender, EventArgs eventArgs)
            {
            TreeView            treeView = this.m_treeView;
            if (null == treeView)
                return;

            EllipsoidNode ellipsoidNode = treeView.SelectedNode as EllipsoidNode;
            if (null == ellipsoidNode)
                return;

            // The clipboard carries a MemberNodeInfo built from the ellipsoid's key name, which is
            // its current Name, not the GeoEllipsoid object.
            IDataObject dataObject = new DataObject (new MemberNodeInfo (ellipsoidNode.KeyName));
            Clipboard.SetDataObject (dataObject);
            }

            
        private void CutMemberClickEvent (Object sender, EventArgs eventArgs)
            {
            TreeView            treeView = this.m_treeView;
            if (null == treeView)
                return;
                
            TreeNode selectedNode = treeView.SelectedNode;
            if (null == selectedNode)
                return;

            EllipsoidNode        ellipsoidNode = selectedNode as EllipsoidNode;
            if (null == ellipsoidNode)
                return;

            // Cut is Copy followed by removal through the parent library node. If the parent is
            // not an EllipsoidLibraryNode, the name is copied but nothing is removed.
            IDataObject dataObject = new DataObject (new MemberNodeInfo (ellipsoidNode.KeyName));
            Clipboard.SetDataObject (dataObject);
            EllipsoidLibraryNode gcsLibNode = ellipsoidNode.Parent as EllipsoidLibraryNode;
            if (null != gcsLibNode)
                gcsLibNode.DeleteMember (ellipsoidNode, m_hostForm);
            }


        private void DeleteFromLibraryClickEvent (Object sender, EventArgs eventArgs)
            {
            TreeView            treeView = this.m_treeView;
            if (null == treeView)
                return;
                
            TreeNode selectedNode = treeView.SelectedNode;
            if (null == selectedNode)
                return;

            EllipsoidNode        ellipsoidNode = selectedNode as EllipsoidNode;
            if (null == ellipsoidNode)
                return;

            // Remove the node
            EllipsoidLibraryNode gcsLibNode = ellipsoidNode.Parent as EllipsoidLibraryNode;
            // Removal is left to the parent library node, which receives the host form; an
            // ellipsoid node that is not directly under a library node is ignored.
            if (null != gcsLibNode)
                {
                gcsLibNode.DeleteMember (ellipsoidNode, m_hostForm);
                }
            }
            
        private void EditPropertiesClickEvent (Object sender, EventArgs eventArgs)
            {
            TreeView            treeView = this.m_treeView;
            if (null == treeView)
                return;
            
            TreeNode selectedNode = treeView.SelectedNode;
            if (null == selectedNode)
                return;
                
            EllipsoidNode        ellipsoidNode=selectedNode as EllipsoidNode;
            if (null == ellipsoidNode)
                return;
                
            // The edit works on a copy, so a cancelled dialog or a rejected replace leaves the
            // node's ellipsoid unchanged.
            GeoEllipsoid newEllipsoid = new GeoEllipsoid (ellipsoidNode.Ellipsoid);
            if (EditEllipsoid (newEllipsoid))
                {
                // The original ellipsoid replaces itself in its library with the edited copy, and
                // the status chooses the outcome. Illegal name or read-only library shows a
                // message. NameUnchanged does nothing. Success updates the node. Any other status
                // is passed over without a message.
                int         status = ellipsoidNode.Ellipsoid.ReplaceInLibrary (newEllipsoid);
                if (STATUS_IllegalKeyName == status)
                    {
                    MessageBox.Show (m_hostForm, GeoCoordinateLocalization.GetLocalizedString ("IllegalEllipsoidName"), GeoCoordinateLocalization.GetLocalizedString ("CannotReplaceEllipsoidTitle"), MessageBoxButtons.OK);
                    }
                else if (STATUS_LibraryReadOnly == status)
                    {
                    MessageBox.Show (m_hostForm, GeoCoordinateLocalization.GetLocalizedString ("LibraryReadOnly"), GeoCoordinateLocalization.GetLocalizedString ("CannotReplaceEllipsoidTitle"), MessageBoxButtons.OK);
                    }
                else if (STATUS_NameUnchanged != status)
                    {
                    if (STATUS_Success == status)
                        {
                        // Update the ellipsoid node and re-select it in order to update the property pane.
                        ellipsoidNode.Ellipsoid = newEllipsoid;
                        // The node text follows the new name, so a rename shows in the tree at
                        // once.
                        ellipsoidNode.Text = newEllipsoid.Name;
                        SetSelectedEllipsoid (ellipsoidNode.Ellipsoid);

                        // Tells the host that library contents changed; see NeedGCSReload.
                        m_needGCSReload = true;
                        }
                    }
                }
            }

        /// <summary>
        /// Creates menus items used in the tree
        /// </summary>
        private void CreateMenuItems ()
            {
            // Delete and Edit properties use the same handlers as the Delete and Edit buttons, so
            // the menu and the buttons behave the same.
            m_cutMenuItem = new MenuItem (GeoCoordinateLocalization.GetLocalizedString ("Cut"));
            m_cutMenuItem.Click += new EventHandler(this.CutMemberClickEvent);
            
            m_copyMenuItem = new MenuItem (GeoCoordinateLocalization.GetLocalizedString ("Copy"));
            m_copyMenuItem.Click += new EventHandler(this.CopyMemberClickEvent);
            
            m_pasteMenuItem = new MenuItem (GeoCoordinateLocalization.GetLocalizedString ("Paste"));
            m_pasteMenuItem.Click += new EventHandler(this.PasteClickEvent);
            
            m_deleteFromLibraryMenuItem = new MenuItem (GeoCoordinateLocalization.GetLocalizedString ("DeleteFromLibrary"));
            m_deleteFromLibraryMenuItem.Click += new EventHandler(this.DeleteFromLibraryClickEvent);
            
            m_editMenuItem = new MenuItem (GeoCoordinateLocalization.GetLocalizedString ("EditProperties"));
            m_editMenuItem.Click += new EventHandler(this.EditPropertiesClickEvent);
            }

        /// <summary>
        /// When disposing, the top-level group nodes go first, and the finally ensures the base
        /// panel is still disposed if one of them throws. On the finalizer path (disposing false)
        /// managed tree nodes are not touched.
        /// </summary>
        protected override void Dispose (bool disposing)
            {
            if (disposing)
                {
                try
                    {
                    DisposeGroupNodes();
                    }
                finally
                    {
                    base.Dispose(true);
                    }
                }
            else
                {
                base.Dispose (false);
                }
            }
        }
        
        
    }
