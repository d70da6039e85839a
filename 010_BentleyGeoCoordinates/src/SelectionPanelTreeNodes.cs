using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using Bentley.ECObjects.Instance;
using Bentley.GeoCoordinates.Cartographic;

namespace Bentley.GeoCoordinates
    {
    /// <summary>
    /// The base of the nodes of the library tree: what the context menu may offer for the node.
    /// </summary>
    internal class SelectionPanelTreeNode : TreeNode
        {
        internal SelectionPanelTreeNode (ContextMenu contextMenu)
            {
            ContextMenu = contextMenu;
            }

        internal virtual bool CanDeleteFromGroup     { get { return false; } }
        internal virtual bool CanDeleteFromLibrary   { get { return false; } }
        internal virtual bool CanCopyToClipboard     { get { return false; } }
        internal virtual bool CanPasteFromClipboard  { get { return false; } }
        internal virtual bool CanEdit                { get { return false; } }
        internal virtual bool CanAddToFavorites      { get { return false; } }
        internal virtual bool CanCreateSubgroupOf    { get { return false; } }
        internal virtual bool CanEditDatums          { get { return false; } }
        internal virtual bool IsGroupNode            { get { return false; } }

        /// <summary>The file node this node belongs to (itself for a file node), or null.</summary>
        internal FileTreeNode FileNode
            {
            get
                {
                for (TreeNode node = this; null != node; node = node.Parent)
                    {
                    FileTreeNode fileNode = node as FileTreeNode;
                    if (null != fileNode)
                        return fileNode;
                    }
                return null;
                }
            }
        }

    /// <summary>
    /// A group of an organization: member key names and subgroups, turned into child nodes on first expand.
    /// </summary>
    internal class GroupTreeNode : SelectionPanelTreeNode, IDisposable
        {
        protected GCSFilterDelegate     m_gcsFilter;
        private string                  m_description;
        private List<string>            m_keys = new List<string>();
        private List<GroupTreeNode>     m_groups = new List<GroupTreeNode>();
        private bool                    m_populated;

        internal GroupTreeNode (string name, string description, ContextMenu contextMenu, GCSFilterDelegate gcsFilter) : base (contextMenu)
            {
            Text = name;
            m_description = description;
            m_gcsFilter = gcsFilter;
            InitializeImageKeys();
            }

        /// <summary>A copy of another group with its whole organization.</summary>
        internal GroupTreeNode (GroupTreeNode other, GCSFilterDelegate gcsFilter) : this (other.Text, other.m_description, other.ContextMenu, gcsFilter)
            {
            AddContent (other.MemberKeys, other.SubGroups.Select (g => new GroupTreeNode (g, gcsFilter)));
            }

        internal string Description { get { return m_description; } }

        internal void AddContent (IEnumerable<string> keys, IEnumerable<GroupTreeNode> groups)
            {
            m_keys.AddRange (keys);
            m_groups.AddRange (groups);
            if (!m_populated && 0 == Nodes.Count && (m_keys.Count > 0 || m_groups.Count > 0))
                Nodes.Add (new TreeNode (""));      // shows the expand box until populated
            }

        internal IEnumerable<string> MemberKeys
            {
            get { return m_populated ? Nodes.OfType<MemberTreeNode>().Select (m => m.KeyName) : m_keys; }
            }

        internal IEnumerable<GroupTreeNode> SubGroups
            {
            get { return m_populated ? Nodes.OfType<GroupTreeNode>() : m_groups; }
            }

        internal virtual void InitializeImageKeys ()
            {
            ImageKey = GCSSelectionPanel.GroupImageKey;
            SelectedImageKey = GCSSelectionPanel.GroupImageKey;
            }

        /// <summary>Makes the child nodes from the organization, once.</summary>
        internal void Populate ()
            {
            if (m_populated)
                return;
            m_populated = true;
            foreach (TreeNode placeholder in Nodes.Cast<TreeNode>().Where (n => !(n is SelectionPanelTreeNode)).ToList())
                placeholder.Remove();

            int index = 0;
            foreach (GroupTreeNode group in m_groups)
                Nodes.Insert (index++, group);
            foreach (string key in m_keys)
                {
                BaseGeoCoordinateSystem gcs;
                try
                    {
                    gcs = new BaseGeoCoordinateSystem (key);
                    }
                catch (ArgumentException)
                    {
                    continue;           // no longer in the library
                    }
                if (null != m_gcsFilter && !m_gcsFilter (gcs))
                    {
                    gcs.Dispose();
                    continue;
                    }
                Nodes.Insert (index++, new MemberTreeNode (gcs, ContextMenu));
                }
            m_keys.Clear();
            m_groups.Clear();
            }

        /// <summary>
        /// Calls traverser for each member: with its node once populated, else with this group.
        /// Returns true as soon as traverser does.
        /// </summary>
        internal bool TraverseMembers (MemberTraverseDelegate traverser, object userArg, bool recurse)
            {
            foreach (string key in MemberKeys.ToList())
                {
                MemberTreeNode memberNode = m_populated ? Nodes.OfType<MemberTreeNode>().FirstOrDefault (m => m.KeyName == key) : null;
                if (traverser (key, memberNode, m_populated ? null : this, userArg))
                    return true;
                }
            if (recurse)
                {
                Populate();         // the subgroups searched are then nodes of the tree
                foreach (GroupTreeNode group in SubGroups.ToList())
                    if (group.TraverseMembers (traverser, userArg, true))
                        return true;
                }
            return false;
            }

        internal MemberTreeNode FirstMemberNode
            {
            get { return Nodes.OfType<MemberTreeNode>().FirstOrDefault(); }
            }

        internal void InsertGroupNode (GroupTreeNode groupNode)
            {
            Populate();
            MemberTreeNode first = FirstMemberNode;
            if (null == first)
                Nodes.Add (groupNode);
            else
                Nodes.Insert (first.Index, groupNode);
            Expand();
            }

        internal bool ContainsGroup (GroupTreeNode groupNode)
            {
            return SubGroups.Any (g => g == groupNode || g.Text == groupNode.Text);
            }

        internal bool ContainsGCS (BaseGeoCoordinateSystem gcs, bool recurse)
            {
            return ContainsKey (gcs.Name, recurse);
            }

        internal bool ContainsKey (string keyName, bool recurse)
            {
            return MemberKeys.Contains (keyName) || (recurse && SubGroups.Any (g => g.ContainsKey (keyName, true)));
            }

        /// <summary>Pastes the member put on the clipboard by Copy or Cut.</summary>
        internal void DoPaste (IDataObject dataObject)
            {
            MemberNodeInfo info = null == dataObject ? null : dataObject.GetData (typeof (MemberNodeInfo)) as MemberNodeInfo;
            if (null == info || ContainsKey (info.KeyName, false))
                return;
            Populate();
            try
                {
                Nodes.Add (new MemberTreeNode (new BaseGeoCoordinateSystem (info.KeyName), ContextMenu));
                }
            catch (ArgumentException)
                {
                return;
                }
            FileTreeNode fileNode = FileNode;
            if (null != fileNode)
                fileNode.SetOrganizationChanged();
            }

        /// <summary>Writes the group's name, description, members and subgroups into the struct.</summary>
        internal void CreateGroupStruct (IECStructValue groupStruct)
            {
            groupStruct["Name"].StringValue = Text;
            groupStruct["Description"].StringValue = m_description ?? "";
            IECArrayValue members = (IECArrayValue)groupStruct["Members"];
            int index = 0;
            foreach (string key in MemberKeys)
                members[index++].StringValue = key;
            IECArrayValue groups = (IECArrayValue)groupStruct["Groups"];
            index = 0;
            foreach (GroupTreeNode group in SubGroups)
                group.CreateGroupStruct ((IECStructValue)groups[index++]);
            }

        /// <summary>Reads a group written by CreateGroupStruct.</summary>
        internal static GroupTreeNode FromXml (XmlElement element, ContextMenu contextMenu, GCSFilterDelegate gcsFilter)
            {
            GroupTreeNode group = new GroupTreeNode (ChildText (element, "Name"), ChildText (element, "Description"), contextMenu, gcsFilter);
            group.ReadXmlContent (element);
            return group;
            }

        protected void ReadXmlContent (XmlElement element)
            {
            List<XmlElement> children = element.ChildNodes.OfType<XmlElement>().ToList();
            AddContent (children.Where (e => e.LocalName == "Members").Select (e => e.InnerText),
                        children.Where (e => e.LocalName == "Groups").Select (e => FromXml (e, ContextMenu, m_gcsFilter)).ToList());
            }

        protected static string ChildText (XmlElement element, string name)
            {
            XmlElement child = element.ChildNodes.OfType<XmlElement>().FirstOrDefault (e => e.LocalName == name);
            return null == child ? "" : child.InnerText;
            }

        internal override bool IsGroupNode            { get { return true; } }
        internal override bool CanPasteFromClipboard  { get { FileTreeNode fileNode = FileNode; return null != fileNode && fileNode.CanModifyOrganization; } }
        internal override bool CanCreateSubgroupOf    { get { return CanPasteFromClipboard; } }
        internal override bool CanDeleteFromGroup     { get { return Parent is GroupTreeNode && CanPasteFromClipboard; } }

        public void Dispose ()
            {
            foreach (TreeNode node in Nodes)
                {
                IDisposable disposable = node as IDisposable;
                if (null != disposable)
                    disposable.Dispose();
                }
            }
        }

    /// <summary>The members of a library that are in none of its file's groups.</summary>
    internal class UncategorizedTreeNode : SelectionPanelTreeNode
        {
        unsafe Library*         m_library;
        GCSFilterDelegate       m_gcsFilter;
        bool                    m_populated;

        internal unsafe UncategorizedTreeNode (Library* library, string name, ContextMenu contextMenu, GCSFilterDelegate gcsFilter) : base (contextMenu)
            {
            m_library = library;
            m_gcsFilter = gcsFilter;
            Text = name;
            ImageKey = SelectedImageKey = GCSSelectionPanel.GroupImageKey;
            }

        internal unsafe void Populate ()
            {
            if (m_populated)
                return;
            m_populated = true;
            Nodes.Clear();
            FileTreeNode fileNode = FileNode;
            foreach (string key in Library.GetMemberNames (m_library))
                {
                if (null != fileNode && fileNode.ContainsKey (key, true))
                    continue;
                BaseGeoCoordinateSystem gcs = new BaseGeoCoordinateSystem (key);
                if (null != m_gcsFilter && !m_gcsFilter (gcs))
                    continue;
                Nodes.Add (new MemberTreeNode (gcs, ContextMenu));
                }
            }
        }

    /// <summary>What Copy and Cut put on the clipboard: the key name of a member.</summary>
    [Serializable]
    public class MemberNodeInfo
        {
        private string m_keyName;

        public MemberNodeInfo (string keyName)
            {
            m_keyName = keyName;
            }

        public string KeyName { get { return m_keyName; } }
        }

    internal partial class FileTreeNode
        {
        internal unsafe FileTreeNode (string name, string description, string orgFileName, Library* library, bool canModifyOrganization, bool canModifyLibrary, ContextMenu contextMenu, GCSFilterDelegate gcsFilter)
            : base (name, description, contextMenu, gcsFilter)
            {
            m_orgFileName = orgFileName;
            m_library = library;
            m_canModifyOrganization = canModifyOrganization;
            m_canModifyLibrary = canModifyLibrary;
            InitializeImageKeys();
            }

        /// <summary>The node of a library, organized by the library's own groups.</summary>
        internal static unsafe FileTreeNode FromLibrary (Library* library, bool canModifyOrganization, bool canModifyLibrary, ContextMenu contextMenu, GCSFilterDelegate gcsFilter)
            {
            FileTreeNode node = new FileTreeNode (Library.GetName (library), "", null, library, canModifyOrganization, canModifyLibrary && !Library.IsReadOnly (library), contextMenu, gcsFilter);
            List<GroupTreeNode> groups = new List<GroupTreeNode>();
            foreach (KeyValuePair<string, string> group in Library.GetGroups (library))
                {
                GroupTreeNode groupNode = new GroupTreeNode (group.Key, group.Value, contextMenu, gcsFilter);
                groupNode.AddContent (Library.GetMemberNames (library, group.Key), new GroupTreeNode[0]);
                groups.Add (groupNode);
                }
            node.AddContent (new string[0], groups);
            node.InitializeUncategorizedNode();
            return node;
            }

        /// <summary>The node of an organization (favorites) file; null if it can't be read.</summary>
        internal static unsafe FileTreeNode FromOrganizationFile (string fileName, bool canModifyOrganization, ContextMenu contextMenu, GCSFilterDelegate gcsFilter)
            {
            XmlDocument document = new XmlDocument();
            try
                {
                document.Load (fileName);
                }
            catch (Exception)
                {
                return null;
                }
            XmlElement root = document.DocumentElement.ChildNodes.OfType<XmlElement>().FirstOrDefault (e => e.LocalName == "Root");
            if (null == root)
                return null;
            FileTreeNode node = new FileTreeNode (ChildText (root, "Name"), ChildText (root, "Description"), fileName, null, canModifyOrganization, false, contextMenu, gcsFilter);
            node.ReadXmlContent (root);
            return node;
            }

        /// <summary>The library the user may change through this node, or null.</summary>
        internal unsafe Library* UserLibrary
            {
            get { return m_canModifyLibrary ? m_library : null; }
            }

        internal unsafe int DeleteGCS (MemberTreeNode memberNode)
            {
            if (null == m_library)
                return Library.STATUS_LibraryReadOnly;
            return Library.DeleteCoordinateSystem (m_library, memberNode.KeyName);
            }

        internal unsafe int ReplaceInLibrary (MemberTreeNode memberNode, BaseGeoCoordinateSystem newGcs)
            {
            if (null == m_library)
                return Library.STATUS_LibraryReadOnly;
            return Library.ReplaceCoordinateSystem (m_library, memberNode.KeyName, newGcs);
            }

        /// <summary>Rebuilds every member's coordinate system from the library (after datum or ellipsoid edits).</summary>
        internal void RefreshAllGCS ()
            {
            RefreshMembers (Nodes);
            }

        static void RefreshMembers (TreeNodeCollection nodes)
            {
            foreach (TreeNode node in nodes)
                {
                MemberTreeNode memberNode = node as MemberTreeNode;
                if (null != memberNode)
                    {
                    try
                        {
                        memberNode.GCS = new BaseGeoCoordinateSystem (memberNode.KeyName);
                        memberNode.SetName();
                        }
                    catch (ArgumentException)
                        {
                        }
                    }
                RefreshMembers (node.Nodes);
                }
            }
        }

    /// <summary>The base of the nodes of the ellipsoid tree.</summary>
    public abstract class EllipsoidTreeNode : TreeNode
        {
        internal EllipsoidTreeNode (string name, ContextMenu contextMenu)
            {
            Text = name;
            ContextMenu = contextMenu;
            InitializeImageKeys();
            }

        internal virtual bool CanRename                { get { return false; } }
        internal virtual bool CanDeleteFromLibrary     { get { return false; } }
        internal virtual bool CanPasteFromClipboard    { get { return false; } }
        internal virtual bool CanCopyToClipboard       { get { return false; } }
        internal virtual bool CanEdit                  { get { return false; } }
        internal abstract void InitializeImageKeys ();
        }

    public partial class EllipsoidLibraryNode
        {
        internal unsafe EllipsoidLibraryNode (string name, ContextMenu contextMenu, Library* library) : base (name, contextMenu)
            {
            m_library = library;
            m_isUserLib = !Library.IsReadOnly (library);
            foreach (GeoEllipsoid ellipsoid in Library.GetEllipsoids (library))
                Nodes.Add (new EllipsoidNode (ellipsoid.Name, contextMenu, ellipsoid, m_isUserLib));
            }

        internal bool IsUserLibrary { get { return m_isUserLib; } }

        /// <summary>Deletes the ellipsoid from the library and, when that succeeds, its node.</summary>
        internal unsafe void DeleteMember (EllipsoidNode node, Form hostForm)
            {
            int status = Library.DeleteEllipsoid (m_library, node.KeyName);
            if (Library.STATUS_Success == status)
                node.Remove();
            else
                MessageBox.Show (hostForm, GeoCoordinateLocalization.GetLocalizedString ("LibraryReadOnly"), GeoCoordinateLocalization.GetLocalizedString ("CannotReplaceEllipsoidTitle"), MessageBoxButtons.OK);
            }

        /// <summary>Adds a new ellipsoid, a copy of template, to the library and the tree.</summary>
        internal unsafe EllipsoidNode AddNew (GeoEllipsoid template)
            {
            for (int i = 1; ; i++)
                {
                string name = "NEW-ELLIPSOID-" + i;
                if (Nodes.OfType<EllipsoidNode>().Any (n => n.KeyName == name))
                    continue;
                GeoEllipsoid ellipsoid = Library.AddEllipsoid (m_library, name, template);
                if (null == ellipsoid)
                    return null;
                EllipsoidNode node = new EllipsoidNode (name, ContextMenu, ellipsoid, true);
                Nodes.Add (node);
                return node;
                }
            }
        }
    }
