/*
 * Shows organization and library files as a tree next to a property pane so the user can pick a
 * geographic coordinate system, and lets them edit the organization through a context menu, the
 * clipboard and drag-and-drop. The constructor builds the EC object model, then the tree with its
 * handlers, menu items and file nodes, then the property pane, and finally selects the caller's
 * initial coordinate system. Selection changes flow out through GCSSelectionPanel.SetSelectedGCS.
 * Every structural edit flags the owning FileTreeNode through SetOrganizationChanged, and
 * WriteOrganizationFiles later asks each root file node to write itself. MouseDown, MouseMove and
 * MouseUp share the pending-drag state in m_dragNode and m_dragRectangle. DragOver picks the drag
 * effect, and DragDrop applies the effect that DragOver last chose.
 */
using System;
using System.Collections.Generic;
using Bentley.ECObjects;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.XML;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Drawing;
using Bentley.GeoCoordinates.Cartographic;

namespace Bentley.GeoCoordinates
    {
    /// <summary>
    /// Select a coordinate system from one of several organization files
    /// </summary>
    public partial class LibrarySelectionControl : System.Windows.Forms.Panel
        {        
        #region Fields
        
        /// <summary>
        /// Root nodes are FileTreeNode items with group, uncategorized and member nodes below them.
        /// Root node 0 is treated as the favorites file whenever it is not a library file, and
        /// several methods index Nodes[0] without checking the count.
        /// </summary>
        private TreeView m_treeView;
        /// <summary>
        /// Right-hand pane showing the properties of the selected member's coordinate system. It is
        /// rebuilt after an edit and reloaded after datum or ellipsoid changes.
        /// </summary>
        private GCSPropertyPane m_propertyPane;
        /// <summary>
        /// Supplies the OrganizationClass used to create and write organization instances, and
        /// builds the property instance lists for the property pane.
        /// </summary>
        private GCSECObjectModel m_ecObjectModel;
        /// <summary>
        /// Semicolon-separated list of organization files, as passed to the constructor.
        /// </summary>
        private string m_favoritesFileList;
        /// <summary>
        /// Context menu handed to every group and member node created in this class, so new nodes
        /// share the same menu and MenuPopupEvent handling.
        /// </summary>
        private ContextMenu m_contextMenu;
        /// <summary>
        /// Receives the current selection through SetSelectedGCS and supplies HostFormProvider and
        /// UserOrganizationName for the modal editing dialogs.
        /// </summary>
        private GCSSelectionPanel m_gcsSelectionPanel;
        /// <summary>
        /// Filter handed to every GroupTreeNode created here, so new and copied groups show library
        /// members the same way as existing ones.
        /// </summary>
        private GCSFilterDelegate m_gcsFilter;
        /// <summary>
        /// Each menu item is created once in CreateMenuItems and reused. MenuPopupEvent re-adds
        /// only the ones that apply to the selected node each time the menu opens.
        /// </summary>
        private MenuItem m_createSubgroupMenuItem;
        private MenuItem m_deleteGroupMenuItem;
        private MenuItem m_cutMenuItem;
        private MenuItem m_copyMenuItem;
        private MenuItem m_pasteMenuItem;
        private MenuItem m_addToFavoritesMenuItem;
        private MenuItem m_deleteMemberMenuItem;
        private MenuItem m_deleteFromLibraryMenuItem;
        private MenuItem m_editMenuItem;
        private MenuItem m_editDatumsItem;
        private MenuItem m_editEllipsoidsItem;
        /// <summary>
        /// Node under the last left or right press, kept as a drag candidate until the pointer
        /// leaves m_dragRectangle or the button is released.
        /// </summary>
        private SelectionPanelTreeNode m_dragNode;
        /// <summary>
        /// Dead zone around the press point, sized by SystemInformation.DragSize. Rectangle.Empty
        /// means no drag is pending.
        /// </summary>
        private Rectangle m_dragRectangle;
        /// <summary>
        /// Height in pixels of the bands at the top and bottom of the tree where DragOver scrolls
        /// the view by one line per event.
        /// </summary>
        private static int SCROLLREGION = 20;
        #endregion
        #region KeyStateFlags
        /// <summary>
        /// Bit masks tested against DragEventArgs.KeyState: 4 is SHIFT, 8 is CTRL and 32 is ALT.
        /// </summary>
        private static int SHIFT_KEY = 0x4;
        private static int CTRL_KEY = 0x8;
        private static int ALT_KEY = 0x20;
        #endregion
        #region ScrollMessages
        /// <summary>
        /// Sending WM_VSCROLL with SB_LINEUP or SB_LINEDOWN as wParam scrolls the tree window by
        /// one line, the same as clicking a scroll bar arrow.
        /// </summary>
        private const int WM_VSCROLL = 0x115;
        private const int SB_LINEUP = 0;
        private const int SB_LINEDOWN = 1;

        /// <summary>
        /// Win32 SendMessage, used only by DragOver to scroll the tree's native window while a drag
        /// hovers near its edges.
        /// </summary>
        [DllImport("user32.dll", CharSet = CharSet.Ansi)]
        private static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);
        #endregion
        #region Methods
             
        /// <summary> 
        /// Constructor
        /// </summary>
        /// <param name="initialSelection">The initial selection, or null for no selection</param>
        /// <param name="favoritesFileList">The list of organization files (separated by semicolons)</param>
        /// <param name="imageList">object used to tree node icons</param>
        /// <param name="createFavoritesIfNeeded">true to create the favorites file if
        /// necessary</param>
        /// <param name="allowOrganizationModification">
        /// true when modification of organization files is allowed.
        /// </param>
        /// <param name="allowUserLibraryModification">
        /// true when adding modification of user library files is allowed.
        /// </param>
        /// <param name="selectionPanel">The GCSSelectionPanel being served.</param>
        /// <param name="gcsFilter">The GCS filter to be used when displaying library members.</param>
        public LibrarySelectionControl(BaseGeoCoordinateSystem initialSelection,
                              string                      favoritesFileList,
                              ImageList                   imageList,
                              bool                        createFavoritesIfNeeded,
                              bool                        allowOrganizationModification,
                              bool                        allowUserLibraryModification,
                              GCSSelectionPanel           selectionPanel,
                              GCSFilterDelegate           gcsFilter)
            {
            // The flag stays false if any step below throws, so the finally block releases the
            // panel through the base Dispose before the exception reaches the caller. That path
            // calls the base class directly and does not run DisposeExistingTreeNodes.
            bool succeeded = false;
            try 
                {
                // The model must exist before InitializeComponent, because the property pane is
                // built from it and organization files are read and written through its
                // OrganizationClass.
                m_ecObjectModel = new Bentley.GeoCoordinates.GCSECObjectModel(false, false);
                // Fields are assigned before InitializeComponent runs, since the nodes and
                // handlers it creates use the selection panel and the filter.
                m_favoritesFileList = favoritesFileList;
                m_gcsSelectionPanel = selectionPanel;
                m_gcsFilter = gcsFilter;

                // InitializeComponent fills the tree before SetInitialSelection runs, because
                // SetInitialSelection walks the root file nodes to find the initial coordinate
                // system.
                InitializeComponent(favoritesFileList, imageList, createFavoritesIfNeeded, allowOrganizationModification, allowUserLibraryModification);
                SetInitialSelection(initialSelection);
                succeeded = true;
                }
            finally
                {
                if (!succeeded)
                    base.Dispose (true);
                }
            }
        /// <summary>
        /// Dispose of the existing tree nodes
        /// </summary>
        private void DisposeExistingTreeNodes()
            {
            // Only root-level nodes that cast to GroupTreeNode are disposed here. Other root nodes
            // are skipped.
            foreach (TreeNode child in m_treeView.Nodes)
                {
                GroupTreeNode groupNode = child as GroupTreeNode;
                if (null != groupNode) 
                    ((IDisposable)groupNode).Dispose();
                }
            }
        /// <summary>
        /// Handle the BeforeExpand event.
        /// </summary>
        private void HandleBeforeExpandEvent(object sender, TreeViewCancelEventArgs eventArgs)
            {
            // Groups and the uncategorized node load their children lazily, just before they
            // expand. Any other node type expands with the children it already has.
            TreeNode node = eventArgs.Node;
            GroupTreeNode groupNode = node as GroupTreeNode;
            if (null != groupNode)
                groupNode.Populate();
            else
                {
                UncategorizedTreeNode unCatNode = node as UncategorizedTreeNode;
                if (null != unCatNode)
                    unCatNode.Populate();
                }
            }
        /// <summary>
        /// Handle the NodeSelected event
        /// </summary>
        private void NodeSelected(object sender, TreeViewEventArgs eventArgs)
            {
            // A member selection shows its coordinate system in the property pane and reports it.
            // Selecting a file, group or other node reports null, so the caller has no coordinate
            // system selected.
            MemberTreeNode memberNode = eventArgs.Node as MemberTreeNode;
            if (null != memberNode)
                {
                m_propertyPane.CoordSys = memberNode.GCS;
                m_gcsSelectionPanel.SetSelectedGCS (memberNode.GCS, this);
                }
            else
                {
                m_gcsSelectionPanel.SetSelectedGCS (null, this);
                }
            }
        /// <summary>
        /// Handle the NodeDoubleClicked event
        /// </summary>
        /// <remarks>
        /// Sends the value to the GCSSelectionPanel, so it can pass it back to the caller.
        /// </remarks>
        private void NodeDoubleClicked(object sender, TreeNodeMouseClickEventArgs eventArgs)
            {
            // A double-click on a member reports it and then sets the hosting form's DialogResult
            // to OK, which closes a form shown modally. A double-click on any other node clears
            // the selection and leaves the form open.
            MemberTreeNode memberNode = eventArgs.Node as MemberTreeNode;
            if (null != memberNode)
                {
                m_gcsSelectionPanel.SetSelectedGCS (memberNode.GCS, this);
                Form form = FindForm();
                if (null != form){
                    form.DialogResult = System.Windows.Forms.DialogResult.OK;
                    }
                }
            else
                {
                m_gcsSelectionPanel.SetSelectedGCS (null, this);
                }
            }
        /// <summary>
        /// Handle the NodeClicked event
        /// </summary>
        private void NodeClicked(object sender, TreeNodeMouseClickEventArgs eventArgs)
            {
            // A right-click selects the clicked node so that MenuPopupEvent and the menu handlers,
            // which all read SelectedNode, act on it.
            if (MouseButtons.Right == eventArgs.Button)
                m_treeView.SelectedNode = eventArgs.Node;
            }
        /// <summary>
        /// Callback for traversing members while setting the initial selection
        /// </summary>
        /// <param name="keyName">key (file) name of the member</param>
        /// <param name="memberNode">Node for the member, if any</param>
        /// <param name="groupNode">node for a subgroup, if any</param>
        /// <param name="userArg">user arg specified with TraverseMembers</param>
        /// <returns>
        /// true to stop traversing
        /// </returns>
        private bool InitialSelectionCallback(string keyName, MemberTreeNode memberNode, GroupTreeNode groupNode, object userArg)
            {
            // Traversal callback used with TraverseMembers. A member whose key equals the initial
            // selection's name is selected and ends the walk by returning true. A group whose key
            // matches is populated and searched recursively. Everything else returns false so the
            // walk continues.
            BaseGeoCoordinateSystem initialSelection = (BaseGeoCoordinateSystem)userArg;

            if (null != keyName && keyName.Equals(initialSelection.Name))
                {
                // With the key matching but no member node, the match is a subgroup. Descending
                // into it requires Populate first, because group children are loaded lazily.
                if (null == memberNode)
                    {
                    if (null == groupNode)
                        return false;

                    groupNode.Populate();
                    // The recursive result is passed up, so a hit deep in a subgroup stops every
                    // enclosing traversal as well.
                    return groupNode.TraverseMembers(new MemberTraverseDelegate (InitialSelectionCallback), initialSelection, true);
                    }

                // EnsureVisible expands the ancestors and scrolls so the found member is on
                // screen.
                memberNode.EnsureVisible();
                // This must happen before SelectedNode is set. Setting SelectedNode raises
                // AfterSelect, and NodeSelected then reports memberNode.GCS, which now carries the
                // caller's vertical datum.
                memberNode.GCS.VerticalDatum = initialSelection.VerticalDatum;        // contains desired vertical datum.
                m_treeView.SelectedNode = memberNode;
                return true;
                }
            return false;
            }
        /// <summary>
        /// Set the selection.
        /// </summary>
        /// <param name="initialSelection">The intial selection, or null for no selection</param>
        private void SetInitialSelection(BaseGeoCoordinateSystem initialSelection)
            {
            // A null initial selection leaves the tree as InitializeComponent left it, with root
            // node 0 selected and expanded.
            if (null == initialSelection)
                return;
            
            // The group name only acts as a gate. An empty group ends the search, and the
            // traversal below matches on the coordinate system's Name instead.
            string keyName = initialSelection.Group;
            if (0 == keyName.Length)
                return;                         // no group (probably horizontal selection)

            TreeView treeView = m_treeView;     // use nulls to avoid null ref warnings.
            if (null == treeView)
                return;

            // Indexing root node 0 assumes the tree has at least one root, as InitializeComponent
            // already does when it selects Nodes[0].
            TreeNode node = treeView.Nodes[0];
            if (null == node)
                return;

            TreeNodeCollection nodes = node.Nodes;
            if (null == nodes)
                return;
            
            System.Collections.IEnumerator enumerator = nodes.GetEnumerator();
            if (null == enumerator)
                return;
    
            // Walks every root FileTreeNode in order and stops after the first file whose
            // traversal made the selection, so a name found in several files is selected in the
            // first one.
            foreach (TreeNode childNode in m_treeView.Nodes)
                {
                FileTreeNode fileNode = childNode as FileTreeNode;
                if (null == fileNode)
                    continue;

                if (fileNode.TraverseMembers(new MemberTraverseDelegate(InitialSelectionCallback), initialSelection, true))
                    break;
                }
            }
    
    
        /// <summary>
        /// Create a favorites file if it doesn't exist.
        /// </summary>
        /// <param name="favoriteFileName">pathname of the favorites file</param>
        /// <returns>
        /// true if the favorites file was created.
        /// </returns>
        private bool CreateFavoritesFile(string favoriteFileName)
            {
            // Builds a new organization instance whose root struct is named with the localized
            // "Favorites" string, and gives it no members or groups.
            IECInstance instance = m_ecObjectModel.OrganizationClass.CreateInstance();
            IECStructValue rootValue = instance["Root"] as IECStructValue;
            rootValue["Name"].StringValue = GeoCoordinateLocalization.GetLocalizedString("Favorites");

            try
                {
                // FileMode.Create replaces any existing file at that path. Failures while opening,
                // writing or serializing are caught below and turned into a false return.
                using (ECInstanceXmlStreamWriter writer = new ECInstanceXmlStreamWriter(new System.IO.FileStream(favoriteFileName, FileMode.Create),System.Text.Encoding.UTF8))
                    {
                    // Writes formatted XML indented by two spaces, so the organization file stays
                    // readable when opened by hand.
                    writer.Unformatted = false;
                    writer.Indent = 2;
                    writer.Serialize(instance);
                    }
                }
            catch (Exception )
                {
                return false;
                }

            return true;
            }
        /// <summary>
        /// Handle the Popup event on the context menu.
        /// </summary>
        private void MenuPopupEvent(object sender, System.EventArgs eventArgs)
            {
            // The item list is rebuilt on every popup from the capability flags of the selected
            // node. If no SelectionPanelTreeNode is selected, the items from the previous popup
            // are left unchanged.
            ContextMenu contextMenu = sender as ContextMenu;
            if (null != contextMenu)
                {
                TreeView treeView = m_treeView;     // use nulls to reduce warnings.
                if (null != treeView)
                    {
                    SelectionPanelTreeNode node = treeView.SelectedNode as SelectionPanelTreeNode;
                    if (null != node)
                        {
                        Menu.MenuItemCollection menuItems = contextMenu.MenuItems;
                        // Clearing first stops the shared MenuItem objects from piling up across
                        // popups. Each item is then added again in a fixed order: cut, copy,
                        // paste, delete, delete from library, add to favorites, new group, edit,
                        // datums and ellipsoids.
                        menuItems.Clear();
                        if (node.CanCopyToClipboard)
                            {
                            // Cut appears only when the node can be both copied and removed from
                            // its group. Copy needs only CanCopyToClipboard.
                            if (node.CanDeleteFromGroup)
                                menuItems.Add(m_cutMenuItem);
                            menuItems.Add(m_copyMenuItem);
                            }

                        if (node.CanPasteFromClipboard)
                            menuItems.Add(m_pasteMenuItem);
                        if (node.CanDeleteFromGroup)
                            {
                            // The same CanDeleteFromGroup flag offers the group or the member
                            // variant of delete, depending on IsGroupNode.
                            if (node.IsGroupNode)
                                menuItems.Add(m_deleteGroupMenuItem);
                            else
                                menuItems.Add(m_deleteMemberMenuItem);
                            }
                        if (node.CanDeleteFromLibrary)
                            menuItems.Add(m_deleteFromLibraryMenuItem);
                        if (node.CanAddToFavorites)
                            menuItems.Add(m_addToFavoritesMenuItem);
                        if (node.CanCreateSubgroupOf)
                            menuItems.Add(m_createSubgroupMenuItem);
                        if (node.CanEdit)
                            menuItems.Add(m_editMenuItem);
                        // Datum and ellipsoid editing are offered together under the single
                        // CanEditDatums flag.
                        if (node.CanEditDatums)
                            {
                            menuItems.Add(m_editDatumsItem);
                            menuItems.Add(m_editEllipsoidsItem);
                            }
                        }
                    }
                }
            }

        /// <summary>
        /// Handle the Delete Group click event
        /// </summary>
        private void DeleteGroupClickEvent(object sender, System.EventArgs eventArgs)
            {
            TreeView treeView = m_treeView;     // use nulls to reduce warnings.
            if (null != treeView)
                {
                // Only a group whose parent is a SelectionPanelTreeNode can be deleted, so a group
                // sitting directly at the root of the tree is left alone.
                GroupTreeNode groupNode = treeView.SelectedNode as GroupTreeNode;
                if (null != groupNode)
                    {
                    SelectionPanelTreeNode parentNode = groupNode.Parent as SelectionPanelTreeNode;
                    if (null != parentNode)
                        {
                        // BeginUpdate and EndUpdate bracket the change so the tree repaints once
                        // after the removal and the reset.
                        m_treeView.BeginUpdate();
                        groupNode.Remove();
                        // parentNode is still attached after groupNode.Remove, so its FileNode can
                        // still be found. The uncategorized node is reset and the file is flagged
                        // as changed.
                        FileTreeNode fileNode = parentNode.FileNode;
                        if (null != fileNode)
                            {
                            fileNode.ResetUncategorizedNode();
                            fileNode.SetOrganizationChanged();
                            }
                        m_treeView.EndUpdate();
                        }
                    }
                }
            }
        /// <summary>
        /// Handle the New Group click event
        /// </summary>
        private void NewGroupClickEvent(object sender, System.EventArgs eventArgs)
            {
            TreeView treeView = m_treeView;     // use nulls to reduce warnings.
            if (null != treeView)
                {
                // New groups are created only under a selected group. The host supplies the form,
                // and GroupPropertiesFormContents fills it and holds the entered name and
                // description.
                GroupTreeNode groupNode = treeView.SelectedNode as GroupTreeNode;
                if (null != groupNode)
                    {
                    Form parentForm = m_gcsSelectionPanel.HostFormProvider.GetGroupPropertiesForm();
                    GroupPropertiesFormContents props = new GroupPropertiesFormContents (parentForm);
                    if (DialogResult.OK == m_gcsSelectionPanel.HostFormProvider.ShowModal (parentForm))
                        {
                        // The new group shares this control's context menu and filter, like every
                        // other node created here.
                        groupNode.InsertGroupNode (new GroupTreeNode(props.Name, props.Description, m_contextMenu, m_gcsFilter));
                        SetOrganizationChanged (groupNode);
                        }
                    // The form is disposed whether the dialog was accepted or cancelled.
                    if (null != parentForm)
                        {
                        parentForm.Dispose();
                        }
                    }
                }
            }
        /// <summary>
        /// Handle the Paste click event
        /// </summary>
        private void PasteClickEvent(object sender, System.EventArgs eventArgs)
            {
            TreeView treeView = m_treeView;     // use nulls to reduce warnings.
            if (null != treeView)
                {
                // Pasting needs a selected group. The clipboard data object is handed to the
                // group's DoPaste unchanged.
                GroupTreeNode groupNode = treeView.SelectedNode as GroupTreeNode;
                if (null != groupNode)
                    groupNode.DoPaste(Clipboard.GetDataObject());
                }
            }
        /// <summary>
        /// Handle the Copy Member click event.
        /// </summary>
        private void CopyMemberClickEvent(object sender, System.EventArgs eventArgs)
            {
            TreeView treeView = m_treeView;
            if (null != treeView)
                {
                // Only the member's key name goes on the clipboard, wrapped in a MemberNodeInfo,
                // so the source node itself is not referenced by the copy.
                MemberTreeNode memberNode = treeView.SelectedNode as MemberTreeNode;
                if (null != memberNode)
                    {
                    Clipboard.SetDataObject (new DataObject (new MemberNodeInfo(memberNode.KeyName)));
                    }
                }
            }
        /// <summary>
        /// Handle the Cut Member click event.
        /// </summary>
        private void CutMemberClickEvent(object sender, System.EventArgs eventArgs)
            {
            TreeView treeView = m_treeView;     // use nulls to reduce warnings.
            if (null != treeView)
                {
                // The key name is placed on the clipboard first. The node is removed only when its
                // parent is a GroupTreeNode, so in any other case the cut leaves a copy on the
                // clipboard and the node in place.
                MemberTreeNode memberNode = treeView.SelectedNode as MemberTreeNode;
                if (null != memberNode)
                    {
                    Clipboard.SetDataObject (new DataObject (new MemberNodeInfo(memberNode.KeyName)));
                    GroupTreeNode parentNode = memberNode.Parent as GroupTreeNode;
                    if (null != parentNode)
                        {
                        memberNode.Remove();
                        SetOrganizationChanged (parentNode);
                        }
                    }
                }
            }
        /// <summary>
        /// Handle the Delete member click event
        /// </summary>
        private void DeleteMemberClickEvent(object sender, System.EventArgs eventArgs)
            {
            TreeView treeView = m_treeView;     // use nulls to reduce warnings.
            if (null != treeView)
                {
                // Removes the member from its group in the tree and flags the file. No library
                // call is made here, unlike DeleteFromLibraryClickEvent.
                MemberTreeNode memberNode = treeView.SelectedNode as MemberTreeNode;
                if (null != memberNode)
                    {
                    GroupTreeNode parentNode = memberNode.Parent as GroupTreeNode;
                    if (null != parentNode)
                        {
                        memberNode.Remove();
                        SetOrganizationChanged (parentNode);
                        }
                    }
                }
            }
        /// <summary>
        /// Handle the Delete from library click event
        /// </summary>
        private void DeleteFromLibraryClickEvent(object sender, System.EventArgs eventArgs)
            {
            TreeView treeView = m_treeView;     // use nulls to reduce warnings.
            if (null != treeView)
                {
                // The tree node is removed only when the file node's DeleteGCS returns 0. Any
                // other return leaves the tree unchanged.
                MemberTreeNode memberNode = treeView.SelectedNode as MemberTreeNode;
                if (null != memberNode)
                    {
                    FileTreeNode fileNode = memberNode.FileNode;
                    if (null != fileNode)
                        {
                        if (0 == fileNode.DeleteGCS(memberNode))
                            {
                            GroupTreeNode parentNode = memberNode.Parent as GroupTreeNode;
                            if (null != parentNode)
                                {
                                memberNode.Remove();
                                SetOrganizationChanged (parentNode);
                                }
                            }
                        }
                    }
                }
            }
        /// <summary>
        /// Handle the Edit Properties click event
        /// </summary>
        private void EditPropertiesClickEvent(object sender, System.EventArgs eventArgs)
            {
            TreeView treeView = m_treeView;
            if (null != treeView)
                {
                // Edits a fresh BaseGeoCoordinateSystem built from the member's name rather than
                // the node's own object, so cancelling or failing validation leaves the node's
                // coordinate system untouched.
                MemberTreeNode memberNode = treeView.SelectedNode as MemberTreeNode;
                if (null != memberNode)
                    {
                    FileTreeNode fileNode = memberNode.FileNode;
                    if (null != fileNode)
                        {
                        string[] parametersInformation = null;
                        BaseGeoCoordinateSystem newGcs = new BaseGeoCoordinateSystem(memberNode.GCS.Name);
                        // CanEdit is true only while the modal properties dialog is open and is
                        // set back to false right after it closes.
                        newGcs.CanEdit = true;
                        Form parentForm = m_gcsSelectionPanel.HostFormProvider.GetEditPropertiesForm();
                        PropertiesFormContents form = new PropertiesFormContents (parentForm, newGcs, true, false, false);
                        // The replacement happens only if all three checks pass, in this order.
                        // The dialog must end with OK, Validate must succeed, and ReplaceInLibrary
                        // must return 0, so the library is never written with a coordinate system
                        // that failed validation.
                        DialogResult result = m_gcsSelectionPanel.HostFormProvider.ShowModal (parentForm);
                        newGcs.CanEdit = false;
                        // Ok clicked - replace.
                        if (DialogResult.OK == result &&
                            newGcs.Validate(out parametersInformation) &&
                             0 == fileNode.ReplaceInLibrary (memberNode, newGcs))
                            {
                            // assign the edited GCS to our node
                            memberNode.GCS = newGcs;

                            // repopulate the property pane
                            ECInstanceListSet instanceLists = new ECInstanceListSet();
                            // The property pane gets a new instance list set built from the
                            // replaced coordinate system. The selection panel is told about it,
                            // and SetName is called on the node after its GCS has been reassigned.
                            instanceLists.Add (m_ecObjectModel.GetCoordinateSystemProperties (memberNode.GCS));
                            m_propertyPane.SetInstanceListSet (instanceLists);
                            m_gcsSelectionPanel.SetSelectedGCS (memberNode.GCS, this);
                            memberNode.SetName();
                            }
                        // The edit form is disposed on every path, including cancel and failed
                        // validation.
                        if (null != parentForm)
                            {
                            parentForm.Dispose();
                            }
                        }
                    }
                }
            }
        /// <summary>
        /// Handle the EditDatums click event
        /// </summary>
        private unsafe void EditDatumsClickEvent(object sender, System.EventArgs eventArgs)
            {
            // Datum editing needs the extended IHostFormProvider2 interface, a selected
            // FileTreeNode and a non-null native user Library pointer. If any of these is missing,
            // the click does nothing.
            IHostFormProvider2 hostFormProvider2 = m_gcsSelectionPanel.HostFormProvider as IHostFormProvider2;
            if (null != hostFormProvider2)
                {
                TreeView treeView = m_treeView; // use nulls to reduce warnings.
                if (null != treeView)
                    {
                    FileTreeNode fileNode = treeView.SelectedNode as FileTreeNode;
                    if (null != fileNode)
                        {
                        Library * userLibrary = fileNode.UserLibrary;
                        if (null != userLibrary)
                            {
                            // The editing panel is added inside SuspendLayout and ResumeLayout so
                            // the host form lays out once, before it is shown modally.
                            Form parentForm = hostFormProvider2.GetEditDatumsForm();
                            DatumEditingPanel p = new DatumEditingPanel (parentForm, hostFormProvider2, null, userLibrary, m_gcsSelectionPanel.UserOrganizationName);
                            parentForm.SuspendLayout();
                            parentForm.Controls.Add (p);
                            parentForm.ResumeLayout();
                            hostFormProvider2.ShowModal (parentForm);
                            // When the panel reports NeedGCSReload, every coordinate system of the
                            // file node is refreshed and the property pane reloads, so displayed
                            // values reflect the changed datums.
                            if (p.NeedGCSReload)
                                {
                                fileNode.RefreshAllGCS();
                                m_propertyPane.ReloadInstanceLists();
                                }
                            if (null != parentForm)
                                {
                                parentForm.Dispose();
                                }
                            }
                        }
                    }
                }
            }
        /// <summary>
        /// Handle the EditEllipsoids click event
        /// </summary>
        private unsafe void EditEllipsoidsClickEvent(object sender, System.EventArgs eventArgs)
            {
            // Mirrors EditDatumsClickEvent, with an EllipsoidEditingPanel in the host's ellipsoid
            // form.
            IHostFormProvider2 hostFormProvider2 = m_gcsSelectionPanel.HostFormProvider as IHostFormProvider2;
            if (null != hostFormProvider2)
                {
                TreeView treeView = m_treeView; // use nulls to reduce warnings.
                if (null != treeView)
                    {
                    FileTreeNode fileNode = treeView.SelectedNode as FileTreeNode;
                    if (null != fileNode)
                        {
                        Library * userLibrary = fileNode.UserLibrary;
                        if (null != userLibrary)
                            {
                            Form parentForm = hostFormProvider2.GetEditEllipsoidsForm();
                            EllipsoidEditingPanel p = new EllipsoidEditingPanel (parentForm, hostFormProvider2, null, userLibrary, m_gcsSelectionPanel.UserOrganizationName);
                            parentForm.SuspendLayout();
                            parentForm.Controls.Add (p);
                            parentForm.ResumeLayout();
                            hostFormProvider2.ShowModal (parentForm);
                            // Refreshes the file's coordinate systems and the pane only when the
                            // ellipsoid panel reports NeedGCSReload.
                            if (p.NeedGCSReload)
                                {
                                fileNode.RefreshAllGCS();
                                m_propertyPane.ReloadInstanceLists();
                                }
                            if (null != parentForm)
                                {
                                parentForm.Dispose();
                                }
                            }
                        }
                    }
                }
            }
        /// <summary>
        /// Handle the AddToFavorites click event
        /// </summary>
        private void AddToFavoritesClickEvent(object sender, System.EventArgs eventArgs)
            {
            // Adds the selected member's coordinate system to the favorites. Group and file
            // selections are ignored.
            TreeView treeView = m_treeView; // use null refs to eliminate warnings.
            if (null != treeView)
                {
                MemberTreeNode memberNode = treeView.SelectedNode as MemberTreeNode;
                if (null != memberNode)
                    {
                    AddGCSToFavorites(memberNode.GCS);
                    }
                }
            }
        /// <summary>
        /// Add the specified GCS to the Favorites if it isn't already in it.
        /// </summary>
        /// <param name="gcsToAdd">The GCS to add.</param>
        internal void AddGCSToFavorites (BaseGeoCoordinateSystem gcsToAdd)
            {
            // Does nothing when root node 0 is not a non-library FileTreeNode, because
            // GetFavoritesNode then returns null.
            FileTreeNode fileNode = GetFavoritesNode();
            // make sure we are showing the favorites folder contents
            if (null != fileNode)
                {
                // Populate loads the favorites children before the duplicate check, so a member
                // already in the file but not yet shown is still found.
                fileNode.Populate();
                // Only direct children are checked, with a case-sensitive match of KeyName against
                // the coordinate system's Name. A copy inside a favorites subgroup does not block
                // the add.
                foreach (TreeNode node in fileNode.Nodes)
                    {
                    MemberTreeNode memberNode = node as MemberTreeNode;
                    if (null != memberNode && (string)null != memberNode.KeyName && memberNode.KeyName.Equals(gcsToAdd.Name))
                        {
                        // already in there
                        return;
                        }
                    }

                // The new member is built from the name alone, so properties set on gcsToAdd, such
                // as its vertical datum, are not carried over. It is appended as the last direct
                // child of the favorites node.
                MemberTreeNode treeNode = new MemberTreeNode (new BaseGeoCoordinateSystem(gcsToAdd.Name), m_contextMenu);
                fileNode.Nodes.Add ((TreeNode)treeNode);
                SetOrganizationChanged (fileNode);
                }
            }
        /// <summary>
        /// Create the menu items for the context menu.
        /// </summary>
        private void CreateMenuItems()
            {
            // Must run before the context menu first pops up, since MenuPopupEvent adds these
            // fields directly. InitializeComponent calls it before the organization files are
            // read.
            m_cutMenuItem = new MenuItem (GeoCoordinateLocalization.GetLocalizedString("Cut"));
            m_cutMenuItem.Click +=new EventHandler(CutMemberClickEvent);

            m_copyMenuItem = new MenuItem (GeoCoordinateLocalization.GetLocalizedString("Copy"));
            m_copyMenuItem.Click += new EventHandler(CopyMemberClickEvent);

            m_pasteMenuItem = new MenuItem (GeoCoordinateLocalization.GetLocalizedString("Paste"));
            m_pasteMenuItem.Click += new EventHandler(PasteClickEvent);

            m_createSubgroupMenuItem = new MenuItem (GeoCoordinateLocalization.GetLocalizedString("NewGroup"));
            m_createSubgroupMenuItem.Click += new EventHandler(NewGroupClickEvent);

            m_deleteGroupMenuItem = new MenuItem (GeoCoordinateLocalization.GetLocalizedString("DeleteGroup"));
            m_deleteGroupMenuItem.Click += new EventHandler(DeleteGroupClickEvent);

            m_deleteMemberMenuItem = new MenuItem (GeoCoordinateLocalization.GetLocalizedString("DeleteMember"));
            m_deleteMemberMenuItem.Click += new EventHandler(DeleteMemberClickEvent);

            m_addToFavoritesMenuItem = new MenuItem (GeoCoordinateLocalization.GetLocalizedString("AddToFavorites"));
            m_addToFavoritesMenuItem.Click += new EventHandler(AddToFavoritesClickEvent);

            m_deleteFromLibraryMenuItem = new MenuItem (GeoCoordinateLocalization.GetLocalizedString("DeleteFromLibrary"));
            m_deleteFromLibraryMenuItem.Click += new EventHandler (DeleteFromLibraryClickEvent);

            m_editMenuItem = new MenuItem (GeoCoordinateLocalization.GetLocalizedString("EditProperties"));
            m_editMenuItem.Click += new EventHandler (EditPropertiesClickEvent);

            m_editDatumsItem = new MenuItem (GeoCoordinateLocalization.GetLocalizedString("EditDatums"));
            m_editDatumsItem.Click += new EventHandler (EditDatumsClickEvent);

            m_editEllipsoidsItem = new MenuItem (GeoCoordinateLocalization.GetLocalizedString("EditEllipsoids"));
            m_editEllipsoidsItem.Click += new EventHandler (EditEllipsoidsClickEvent);
            }
        /// <summary>
        /// Get the favorites node. 
        /// </summary>
        private FileTreeNode GetFavoritesNode()
            {
            // Returns root node 0 only when it is a FileTreeNode that is not a library file.
            // Otherwise it returns null.
            FileTreeNode fileNode = m_treeView.Nodes[0] as FileTreeNode; // may be null.                           
            if (null != fileNode && !fileNode.IsLibraryFile)
                return fileNode;
            return null;
            }        

        /// <summary>
        /// Set the organization changed flag up the tree from a node.
        /// </summary>
        /// <param name="node">The node whose file node is flagged.</param>
        private void SetOrganizationChanged(SelectionPanelTreeNode node)
            {
            // Marks the file that owns the node as changed. A node with no FileNode is ignored.
            FileTreeNode fileNode = node.FileNode;
            if (null != fileNode)
                fileNode.SetOrganizationChanged();
            }
        /// <summary>
        /// Handle the DragOver event.
        /// </summary>
        private void DragOver(object sender, DragEventArgs eventArgs)
            {
            // The effect starts as None, so every early return below refuses the drop.
            eventArgs.Effect = DragDropEffects.None;
            Point srcPoint = new Point (eventArgs.X, eventArgs.Y);
            // DragEventArgs gives screen coordinates, and both the scroll bands and GetNodeAt need
            // tree-client coordinates.
            Point destPoint = m_treeView.PointToClient (srcPoint);

            //     SCROLLREGION
            //        |
            //        X        Top+Height-SCROLLREGION
            //        |                   |
            //        vvvvvvvvvvvvvvvvvvvvvv
            //        |                    |
            int topScroll = m_treeView.Top + SCROLLREGION;
            // The top band is measured from the tree's Top and the bottom band from its Height.
            // With Top 0 and Height 300, Y below 20 scrolls up one line and Y above 280 scrolls
            // down one line on each DragOver event.
            if (destPoint.Y < topScroll)
                {
                IntPtr scrollH = m_treeView.Handle;
                SendMessage (scrollH, WM_VSCROLL, (IntPtr)SB_LINEUP, IntPtr.Zero);
                }
            else        
                {
                int bottomScroll = m_treeView.Height - SCROLLREGION;
                if (destPoint.Y > bottomScroll)
                    {
                    IntPtr scrollH = m_treeView.Handle;
                    SendMessage (scrollH, WM_VSCROLL, (IntPtr)SB_LINEDOWN, IntPtr.Zero);
                    }
                }

            // The drag payload is the node itself, as started in MouseMove. A group is checked
            // before a member, and any other payload leaves the effect at None.
            SelectionPanelTreeNode parentCandidate = null;
            GroupTreeNode draggedGroup = null;
            MemberTreeNode draggedMember = null;
            IDataObject draginfo = eventArgs.Data;
            if (draginfo.GetDataPresent (typeof (GroupTreeNode)))
                {
                draggedGroup = draginfo.GetData (typeof (GroupTreeNode)) as GroupTreeNode;
                parentCandidate = draggedGroup;
                }
            else if (draginfo.GetDataPresent (typeof (MemberTreeNode)))
                {
                draggedMember = draginfo.GetData (typeof (MemberTreeNode)) as MemberTreeNode;
                parentCandidate = draggedMember;
                }
            if (null != parentCandidate)
                {
                // The node under the pointer is the drop target. A member target is replaced by
                // its parent, so dropping onto a member means dropping into that member's group.
                SelectionPanelTreeNode dropTarget = m_treeView.GetNodeAt (destPoint) as SelectionPanelTreeNode;
                    
                if (null != dropTarget)
                    {
                    if (null != (dropTarget as MemberTreeNode))
                        dropTarget = dropTarget.Parent as SelectionPanelTreeNode;
                    
                    if (null != dropTarget)
                        {
                        // Only groups accept drops, and both the target group and the dragged node
                        // must belong to a file.
                        GroupTreeNode groupTarget = dropTarget as GroupTreeNode;
                        if (null != groupTarget)
                            {
                            FileTreeNode fileTarget = groupTarget.FileNode;
                            if (null != fileTarget)
                                {
                                FileTreeNode fileCandidate = parentCandidate.FileNode;
                                if (null != fileCandidate)
                                    {
                                    // parentIsTarget means the node is being dropped back into the
                                    // group that already holds it, so the drop only reorders it.
                                    bool parentIsTarget;
                                    if (null != draggedGroup)
                                        {
                                        // A group is refused when the target file cannot take
                                        // nodes from the source file, when the target already
                                        // contains the group (unless this is a reorder), or when
                                        // it is dropped onto itself.
                                        parentIsTarget = draggedGroup.Parent == dropTarget;
                                        if (fileTarget.CantDragFrom (fileCandidate) ||
                                            (!parentIsTarget && groupTarget.ContainsGroup (draggedGroup)) ||
                                            draggedGroup == groupTarget)
                                            {
                                            return;
                                            }
                                        }
                                    else if (null != draggedMember)
                                        {
                                        // A member is refused when the files disallow the drag, or
                                        // when the target group already contains its coordinate
                                        // system and this is not a reorder.
                                        parentIsTarget = draggedMember.Parent == dropTarget;
                                        if (fileTarget.CantDragFrom (fileCandidate) ||
                                            (!parentIsTarget && groupTarget.ContainsGCS (draggedMember.GCS, false)))
                                            {
                                            return;
                                            }
                                        }
                                    else
                                        return;
                                    
                                    // It's the right type of thing to drag and the target
                                    // is OK too. Check whether organization can be modified.
                                    if (fileTarget.CanModifyOrganization)
                                        {
                                        // A reorder also needs the source file to allow
                                        // modification. A drop into another file is always a Copy,
                                        // whatever keys are held.
                                        if (parentIsTarget)
                                            {
                                            if (!fileCandidate.CanModifyOrganization)
                                                return;
                                            }
                                        else if (fileCandidate != fileTarget)
                                            {
                                            eventArgs.Effect = DragDropEffects.Copy;  // modification is required
                                            return;
                                            }

                                        // Check controls to determine Move or Copy
                                        if (0 != (eventArgs.KeyState & SHIFT_KEY) &&
                                            (int)DragDropEffects.Move == ((int)eventArgs.AllowedEffect & (int)DragDropEffects.Move))
                                            {
                                            // SHIFT key -- move
                                            eventArgs.Effect = DragDropEffects.Move;
                                            return;
                                            }

                                        // CTRL asks for a copy only when the target is not the
                                        // node's current parent, since copying into the same group
                                        // would duplicate it. For example, a CTRL drag of a member
                                        // between two groups of one file gives Copy, and the same
                                        // drag with no keys gives Move.
                                        if (!parentIsTarget &&
                                            0 != (eventArgs.KeyState & CTRL_KEY) &&
                                            (int)DragDropEffects.Copy == ((int)eventArgs.AllowedEffect & (int)DragDropEffects.Copy))
                                            {
                                            // CTRL key (but not into same group) -- copy
                                            eventArgs.Effect = DragDropEffects.Copy;
                                            return;
                                            }

                                        // Move if possible.
                                        if ((int)DragDropEffects.Move == ((int) eventArgs.AllowedEffect & (int)DragDropEffects.Move))
                                            {
                                            eventArgs.Effect = DragDropEffects.Move;
                                            }
                                        else
                                            {
                                            eventArgs.Effect = DragDropEffects.None;
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        /// <summary>
        /// Handle the DragDrop event.
        /// </summary>
        private void DragDrop (object sender, DragEventArgs eventArgs)
            {
            // The effect chosen by the last DragOver is saved before it is reset, and it alone
            // decides below whether the drop copies or moves.
            DragDropEffects effect = eventArgs.Effect;
            eventArgs.Effect = DragDropEffects.None;

            GroupTreeNode draggedGroup = null;
            MemberTreeNode draggedMember = null;
            TreeNode draggedNode = null;
            IDataObject dataObject = eventArgs.Data;
            if (dataObject.GetDataPresent (typeof(GroupTreeNode)))
                {
                draggedGroup = dataObject.GetData (typeof (GroupTreeNode)) as GroupTreeNode;
                draggedNode = draggedGroup;
                }
            else if (dataObject.GetDataPresent (typeof(MemberTreeNode)))
                {
                draggedMember = dataObject.GetData (typeof (MemberTreeNode)) as MemberTreeNode;
                draggedNode = draggedMember;
                }
            
            if (null != draggedNode)
                {
                Point srcPoint = new Point (eventArgs.X, eventArgs.Y);
                Point destPoint = m_treeView.PointToClient (srcPoint);
                SelectionPanelTreeNode dropTarget = m_treeView.GetNodeAt (destPoint) as SelectionPanelTreeNode;
                
                if (null != dropTarget)
                    {
                    // The node actually under the pointer is kept as the insertion position, while
                    // dropTarget becomes the group that will receive the node.
                    SelectionPanelTreeNode originalDropTarget = dropTarget;
                    
                    if (null != (dropTarget as MemberTreeNode))
                        dropTarget = dropTarget.Parent as SelectionPanelTreeNode;
                    
                    // case of copying a group after a group in the same group - copy into the parent group.
                    if (null != draggedGroup)
                        {
                        // When the node under the pointer shares the dragged group's parent, the
                        // target climbs one level. For a sibling group, that makes the shared
                        // parent the target, so the group is placed next to that sibling.
                        if (draggedGroup.Parent == originalDropTarget.Parent)
                            dropTarget = dropTarget.Parent as SelectionPanelTreeNode;
                        }
                    // Dropping a node onto itself does nothing.
                    if (draggedNode != originalDropTarget && null != dropTarget)
                        {
                        GroupTreeNode groupTarget = dropTarget as GroupTreeNode;
                        if (null != groupTarget)
                            {
                            // For a group drop whose position is not a sibling group, the position
                            // becomes the target's FirstMemberNode. When that is null or not among
                            // the target's children, the group is appended.
                            if (null != draggedGroup)
                                {
                                // need to change the drop target to be the same level as the dragged node.
                                if (null == originalDropTarget as GroupTreeNode ||
                                    draggedNode.Parent != (originalDropTarget as GroupTreeNode).Parent)
                                    originalDropTarget = groupTarget.FirstMemberNode;
                                }
                            // Redraw is suspended here and resumed by EndUpdate at the end of this
                            // block.
                            m_treeView.BeginUpdate();
                            TreeNode selectNextNode = null;
                            TreeNode insertedNode = null;
                            // Copy inserts a new node, either a GroupTreeNode copied from the
                            // dragged group with this control's filter or a member rebuilt from
                            // its key name. With ALT held, the dragged original is selected
                            // afterwards instead of the copy.
                            if (DragDropEffects.Copy == effect)
                                {
                                if (0 != ((int)eventArgs.KeyState & ALT_KEY))
                                    selectNextNode = draggedNode;
                                if (null != draggedGroup)
                                    insertedNode = new GroupTreeNode (draggedGroup, m_gcsFilter);
                                else if (null != draggedMember)
                                    insertedNode = new MemberTreeNode (new BaseGeoCoordinateSystem(draggedMember.KeyName), m_contextMenu);
                                }
                            else if (DragDropEffects.Move == effect)
                                {
                                // Move reuses the same node instance. With ALT held, the node that
                                // was visibly after it is selected afterwards.
                                if (0 != ((int)eventArgs.KeyState & ALT_KEY))
                                    selectNextNode = draggedNode.NextVisibleNode;

                                // The selection is cleared before the dragged node is detached.
                                // Its old file is flagged, so a move between files marks both
                                // files as changed.
                                m_treeView.SelectedNode = null;
                                SelectionPanelTreeNode oldParent = draggedNode.Parent as SelectionPanelTreeNode;
                                if (null !=oldParent)
                                    {
                                    oldParent.Nodes.Remove (draggedNode);
                                    SetOrganizationChanged (oldParent);
                                    }
                                insertedNode = draggedNode;
                                }
                                
                            if (null != insertedNode)
                                {
                                // The target is populated and expanded before the insertion, so
                                // the moved or copied node joins the group's loaded children.
                                groupTarget.Populate();
                                if (!dropTarget.IsExpanded)
                                    dropTarget.Expand();
                                
                                TreeNodeCollection siblings = dropTarget.Nodes;
                                bool inserted = false;
                                if (null != originalDropTarget)
                                    {
                                    // The node is inserted before the position node. With children
                                    // A, B, C and a drop on B, IndexOf gives 1 and the result is
                                    // A, new, B, C. Without a usable position, the node is
                                    // appended.
                                    int placeToInsert = siblings.IndexOf (originalDropTarget);
                                    if (-1 != placeToInsert)
                                        {
                                        siblings.Insert (placeToInsert, insertedNode);
                                        inserted = true;
                                        }
                                    }
                                // insert after the last node.
                                if (!inserted)
                                    siblings.Add (insertedNode);

                                SetOrganizationChanged (dropTarget);
                                // Setting SelectedNode raises AfterSelect, so NodeSelected reports
                                // the newly selected member's coordinate system to the selection
                                // panel.
                                if (null != selectNextNode)
                                    {
                                    selectNextNode.EnsureVisible();
                                    m_treeView.SelectedNode = selectNextNode;
                                    }
                                else
                                    {
                                    if (!dropTarget.IsExpanded)
                                        dropTarget.Expand();
                                    insertedNode.EnsureVisible();
                                    m_treeView.SelectedNode = insertedNode;
                                    }
                                }
                            m_treeView.EndUpdate();
                            }
                        }
                    }
                }
            }
        /// <summary>
        /// Handle the MouseDown event.
        /// </summary>
        private void MouseDown(object sender, System.Windows.Forms.MouseEventArgs eventArgs)
            {
            if (sender == m_treeView)
                {
                // A press on a node arms a possible drag. A press on empty space clears any
                // pending drag.
                SelectionPanelTreeNode node = m_treeView.GetNodeAt (eventArgs.X, eventArgs.Y) as SelectionPanelTreeNode;
                if (null != node)
                    {
                    m_dragNode = node;
                    // The dead zone is centred on the press point. A 4x4 DragSize with a press at
                    // (100,50) gives a rectangle at (98,48) that is 4 wide and 4 high.
                    Size dragSize = SystemInformation.DragSize;
                    int halfHeight = dragSize.Height / 2;
                    int halfWidth = dragSize.Width / 2;
                    Point point = new Point (eventArgs.X-halfWidth, eventArgs.Y-halfHeight);
                    Rectangle rect = new Rectangle (point, dragSize);
                    m_dragRectangle = rect;
                    // Under Mono the context menu pops up before NodeMouseClick, so a right press
                    // selects the node here for the menu to act on it.
                    if (MouseButtons.Right == eventArgs.Button)
                        m_treeView.SelectedNode = node;
                    }
                else
                    {
                    m_dragNode = null;
                    m_dragRectangle = Rectangle.Empty;
                    }
                }
            }
        /// <summary>
        /// Handle the MouseUp event.
        /// </summary>
        private void MouseUp (object sender, System.Windows.Forms.MouseEventArgs eventArgs)
            {
            if (sender == m_treeView)
                {
                // Releasing the button cancels a pending drag that never left the dead zone.
                m_dragRectangle = Rectangle.Empty;
                m_dragNode = null;
                }
            }
        /// <summary>
        /// Handle the MouseMove event.
        /// </summary>
        private void MouseMove (object sender, System.Windows.Forms.MouseEventArgs eventArgs)
            {
            // stop the drag unless we moved past the rectangle.
            if (sender == m_treeView && null != m_dragNode && Rectangle.Empty != m_dragRectangle && !m_dragRectangle.Contains (eventArgs.X, eventArgs.Y))
                {
                // The dragged node is selected first, then DoDragDrop runs the whole drag modally
                // with every effect allowed, leaving DragOver to narrow it. The drag state is
                // cleared only after DoDragDrop returns.
                m_treeView.SelectedNode = m_dragNode;
                m_treeView.DoDragDrop (m_dragNode, DragDropEffects.All);
                m_dragNode = null;
                m_dragRectangle = Rectangle.Empty;
                }

            }
        #endregion
        /// <summary>
        /// Initialize the tree control.
        /// </summary>
        private void InitializeComponent(string favoritesFileList, ImageList imageList, 
                                         bool createFavoritesIfNeeded, 
                                         bool allowOrganizationModification, 
                                         bool allowUserLibraryModification)
            {
            m_treeView = new TreeView();
            m_treeView.HideSelection = false;
            m_treeView.ImageList = imageList;
            m_treeView.Dock = DockStyle.Fill;
            m_treeView.BeforeExpand += new TreeViewCancelEventHandler(HandleBeforeExpandEvent);
            m_treeView.AfterSelect += new TreeViewEventHandler(NodeSelected);
            m_treeView.NodeMouseDoubleClick += new TreeNodeMouseClickEventHandler (NodeDoubleClicked);
            m_treeView.NodeMouseClick += new TreeNodeMouseClickEventHandler(NodeClicked);
            m_treeView.AllowDrop = true;
            m_treeView.DragDrop +=new DragEventHandler(DragDrop);
            m_treeView.DragOver += new DragEventHandler (DragOver);
            m_treeView.MouseDown += new MouseEventHandler (MouseDown);
            m_treeView.MouseUp += new MouseEventHandler(MouseUp);
            m_treeView.MouseMove += new MouseEventHandler(MouseMove);
            
            CreateMenuItems();
            ReadOrganizationFiles (favoritesFileList, createFavoritesIfNeeded, allowOrganizationModification, allowUserLibraryModification);
            m_treeView.SelectedNode = m_treeView.Nodes[0];        // make sure something is selected
            m_treeView.Nodes[0].Expand();

            m_propertyPane = new GCSPropertyPane (null, m_ecObjectModel, "GCSLibrary");
            m_propertyPane.LayoutPreset = Bentley.UI.Controls.WinForms.GroupPanel.GroupLayoutPreset.TwoColumns;
            m_propertyPane.Dock = DockStyle.Fill;

            SplitContainer splitContainer = new SplitContainer();
            splitContainer.Panel1.Controls.Add (m_treeView);
            splitContainer.Panel2.Controls.Add (m_propertyPane);
            splitContainer.Dock = DockStyle.Fill;
            splitContainer.Size = new Size (750, 500);
            splitContainer.Panel1MinSize = 150;
            splitContainer.Panel2MinSize = 150;
            SuspendLayout();
            Controls.Add (splitContainer);
            ResumeLayout();
            }
        /// <summary>
        /// Write organization files as necessary.
        /// </summary>
        public void WriteOrganizationFiles()
            {
            // Each root FileTreeNode writes its own organization file using the model's
            // OrganizationClass. Root nodes of any other type are skipped.
            foreach (TreeNode node in m_treeView.Nodes)
                {
                FileTreeNode fileNode = node as FileTreeNode;
                if (null != fileNode)
                    fileNode.WriteOrganizationFile (m_ecObjectModel.OrganizationClass);
                }
            }
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed</param>
        protected override void Dispose(bool disposing)
            {
            // When disposing, the group nodes are released first, and the finally block makes sure
            // the base panel is disposed even if that throws. Finalizer-style calls only reach the
            // base class.
            if (disposing)
                {
                try
                    {
                    DisposeExistingTreeNodes ();
                    }
                finally
                    {
                    base.Dispose (true);
                    }
                }
            else
                base.Dispose (false);
            }
        }
    }
