namespace Bentley.GeoCoordinates
    {
    using System;
    using System.Windows.Forms;
    using System.Text;
    using System.IO;
     
    using Bentley.GeoCoordinates;
    using Bentley.GeoCoordinates.Cartographic;
    using Bentley.ECObjects;
    using Bentley.ECObjects.Schema;
    using Bentley.ECObjects.XML;
    using Bentley.ECObjects.Instance;


    /// <summary>
    /// FileTreeNode is the top level node for an entire file.
    /// </summary>
    internal partial class FileTreeNode : GroupTreeNode
        {
        private string m_orgFileName;                   // if not null, the file that should contain the organizational structure (the name we read).
        private bool m_organizationChanged;             // set the flag if the group organization changed and we should write it.

        /// <summary>
        /// Null marks the Favorites node; IsLibraryFile, IsFavorites, CantDragFrom and the image
        /// key all branch on this pointer.
        /// </summary>
        unsafe Library*         m_library;              // NULL if the special Favorites node, not null if a library.
        bool                    m_canModifyOrganization;// if so, the right click menu will contain Add Group and Delete Group methods
        bool                    m_canModifyLibrary;     // if so, the right click menu will contain 'Delete GCS' methods

        private UncategorizedTreeNode m_uncategorizedNode;

        /// <summary>
        /// Only library nodes get an Uncategorized child. The empty placeholder child makes the
        /// tree show an expand box before the real children are loaded.
        /// </summary>
        internal unsafe void InitializeUncategorizedNode ()
            {
            if (null != m_library)
                {
                m_uncategorizedNode = new UncategorizedTreeNode (m_library, GeoCoordinateLocalization.GetLocalizedString ("Uncategorized"), ContextMenu, m_gcsFilter);
                m_uncategorizedNode.Nodes.Add (new TreeNode (""));
                Nodes.Add (m_uncategorizedNode);
                }
            }

        // The uncategorized node can be replaced during the expand, so instead of searching the list of nodes for it, just start over.
        internal void  ResetUncategorizedNode ()
            {
            // The field is copied to a local first because InitializeUncategorizedNode replaces
            // m_uncategorizedNode. The old node's expanded state must be read before it is
            // removed.
            UncategorizedTreeNode un = m_uncategorizedNode;

            if (null != un)
                {
                bool wasExpanded = un.IsExpanded;

                m_uncategorizedNode.Remove();
                // This puts the fresh node at the end of Nodes, not at the removed node's old
                // position.
                InitializeUncategorizedNode ();

                if (wasExpanded)
                    m_uncategorizedNode.Expand();
                }
            }

        /// <summary>
        /// A library node refuses drops from any node of a different library. Favorites, with a
        /// null library, accepts drops from anywhere.
        /// </summary>
        internal unsafe bool     CantDragFrom (FileTreeNode sourceNode)
            {
            return ((null != m_library) && (m_library != sourceNode.m_library));
            }
        
        // NOTE: called to set the flag that indicates that organization has changed and should be saved to disk.
        internal void             SetOrganizationChanged ()
            {
            m_organizationChanged = true;
            }

        // See the comment in Library::_CanUpdateOrganization.
        internal bool CanModifyOrganization
            {
            get{return m_canModifyOrganization;}
            }

        internal bool CanModifyLibrary
            {
            get{return m_canModifyLibrary;}
            }

        internal unsafe bool        IsLibraryFile
            {
            get{return (null != m_library);}
            }

        /// <summary>
        /// Favorites needs both a null library and an organization file name. A node with a null
        /// library and no file name is neither a library nor Favorites.
        /// </summary>
        internal unsafe bool    IsFavorites
            {
            get{return ((null == m_library) && (null != m_orgFileName));}
            }

        internal void WriteOrganizationFile (IECClass organizationClass)
            {
            // Nothing is written unless something called SetOrganizationChanged and there is a
            // file name. The flag is not cleared afterwards, so a later call writes the file
            // again.
            if (m_organizationChanged && (null != m_orgFileName))
                {
                // Any failure here is passed on to the caller.
                try
                    {                    
                    IECInstance instance = organizationClass.CreateInstance();
            
                    IECStructValue rootStruct = instance["Root"] as IECStructValue;

                    this.CreateGroupStruct (rootStruct);

                    // FileMode.Create truncates an existing file. If Serialize throws after this
                    // point, the file may be left empty or partial.
                    using (ECInstanceXmlStreamWriter writer = new ECInstanceXmlStreamWriter (new FileStream (m_orgFileName, FileMode.Create), Encoding.UTF8))
                        {
                        writer.Unformatted = false;
                        writer.Indent = 2;
                        writer.Serialize (instance);
                        }
                    }
                catch (System.Exception)
                    {
                    throw;
                    }
                }
            }
            
        /*---------------------------------------------------------------------------------**//**
        * Returns whether or not the user can edit the datum objects. Overridden version for
        * FileTreeNode - user can edit the library, but not org files.
        +---------------+---------------+---------------+---------------+---------------+------*/
        internal override bool CanEditDatums
            {
            get{return m_canModifyLibrary;}
            }

        internal override unsafe void InitializeImageKeys ()
            {
            string imageKey;
            
            // Favorites nodes have a null library; every other file node shows the library image.
            if (null == m_library)
                imageKey = GCSSelectionPanel.FavoritesImageKey;
            else
                imageKey = GCSSelectionPanel.LibraryImageKey;
                
            ImageKey = imageKey;
            SelectedImageKey = imageKey;
            }
       }
}
