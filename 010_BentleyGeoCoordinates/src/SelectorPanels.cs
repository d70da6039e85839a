using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Bentley.GeoCoordinates.Cartographic;

namespace Bentley.GeoCoordinates
    {
    public partial class LibrarySelectionControl
        {
        /// <summary>
        /// Fills the tree: a node per favorites file of the list (made when missing and
        /// createFavoritesIfNeeded), then the system library and the user library.
        /// </summary>
        private unsafe void ReadOrganizationFiles (string favoritesFileList, bool createFavoritesIfNeeded, bool allowOrganizationModification, bool allowUserLibraryModification)
            {
            m_contextMenu = new ContextMenu();
            m_contextMenu.Popup += new EventHandler (MenuPopupEvent);

            DisposeExistingTreeNodes();
            m_treeView.Nodes.Clear();
            if (null != favoritesFileList)
                {
                foreach (string entry in favoritesFileList.Split (';', '|'))
                    {
                    string fileName = entry.Trim();
                    if (0 == fileName.Length)
                        continue;
                    if (!File.Exists (fileName) && !(createFavoritesIfNeeded && CreateFavoritesFile (fileName)))
                        continue;
                    FileTreeNode fileNode = FileTreeNode.FromOrganizationFile (fileName, allowOrganizationModification, m_contextMenu, m_gcsFilter);
                    if (null != fileNode)
                        m_treeView.Nodes.Add (fileNode);
                    }
                }
            m_treeView.Nodes.Add (FileTreeNode.FromLibrary (Library.SystemLibrary, allowOrganizationModification, false, m_contextMenu, m_gcsFilter));
            m_treeView.Nodes.Add (FileTreeNode.FromLibrary (Library.UserLibrary, allowOrganizationModification, allowUserLibraryModification, m_contextMenu, m_gcsFilter));
            }
        }

    public partial class EllipsoidEditingPanel
        {
        /// <summary>Fills the tree with the library's ellipsoids and those of the system library.</summary>
        private unsafe void PopulateLibraryNode ()
            {
            m_contextMenu = new ContextMenu();
            m_contextMenu.Popup += new EventHandler (MenuPopupEvent);
            CreateMenuItems();

            m_treeView.Nodes.Add (new EllipsoidLibraryNode (Library.GetName (m_library), m_contextMenu, m_library));
            if (Library.SystemLibrary != m_library)
                m_treeView.Nodes.Add (new EllipsoidLibraryNode (Library.GetName (Library.SystemLibrary), m_contextMenu, Library.SystemLibrary));
            }

        private void NodeSelected (object sender, TreeViewEventArgs eventArgs)
            {
            EllipsoidNode ellipsoidNode = eventArgs.Node as EllipsoidNode;
            SetSelectedEllipsoid (null == ellipsoidNode ? null : ellipsoidNode.Ellipsoid);
            m_editButton.Enabled = null != ellipsoidNode && ellipsoidNode.CanEdit;
            m_deleteButton.Enabled = null != ellipsoidNode && ellipsoidNode.CanDeleteFromLibrary;
            }

        /// <summary>Adds a copy of the selected ellipsoid (or of the first one) to the library, and edits it.</summary>
        private void NewButtonClicked (object sender, EventArgs eventArgs)
            {
            EllipsoidLibraryNode libraryNode = m_treeView.Nodes[0] as EllipsoidLibraryNode;
            if (null == libraryNode || !libraryNode.IsUserLibrary)
                {
                MessageBox.Show (m_hostForm, GeoCoordinateLocalization.GetLocalizedString ("LibraryReadOnly"), GeoCoordinateLocalization.GetLocalizedString ("CannotReplaceEllipsoidTitle"), MessageBoxButtons.OK);
                return;
                }
            EllipsoidNode template = m_treeView.SelectedNode as EllipsoidNode;
            if (null == template)
                template = m_treeView.Nodes.Cast<TreeNode>().SelectMany (n => n.Nodes.OfType<EllipsoidNode>()).FirstOrDefault();
            if (null == template)
                return;
            EllipsoidNode node = libraryNode.AddNew (template.Ellipsoid);
            if (null == node)
                return;
            libraryNode.Expand();
            m_treeView.SelectedNode = node;
            EditPropertiesClickEvent (sender, eventArgs);
            }
        }

    public partial class ListViewSorter
        {
        const string AscendingMark = " \u25B2", DescendingMark = " \u25BC";

        /// <summary>Marks the column header with the sort direction (none clears the mark).</summary>
        private void ShowHeaderIcon (int column, SortOrder order)
            {
            if (column < 0 || column >= m_list.Columns.Count)
                return;
            ColumnHeader header = m_list.Columns[column];
            string text = header.Text;
            if (text.EndsWith (AscendingMark) || text.EndsWith (DescendingMark))
                text = text.Substring (0, text.Length - AscendingMark.Length);
            if (SortOrder.Ascending == order)
                text += AscendingMark;
            else if (SortOrder.Descending == order)
                text += DescendingMark;
            header.Text = text;
            }
        }
    }
