using System;
using System.Windows.Forms;
using System.Xml.Serialization;

namespace Bentley.GeoCoordinates
{
    internal class MemberTreeNode : SelectionPanelTreeNode, IDisposable
        {
        private BaseGeoCoordinateSystem      m_gcs;

        //==============================================================
        //internal methods

        internal MemberTreeNode (BaseGeoCoordinateSystem gcs, ContextMenu contextMenu)
            : base (contextMenu)
            {
            m_gcs = gcs;
            SetName();
            InitializeImageKeys();
            }   // MemberTreeNode

        internal void SetName()
            {
            // Needs m_gcs to be set, which is why the constructor assigns it before calling this.
            // A system named A with description B shows as "A - B"; an empty description shows
            // just "A".
            if (m_gcs.Description.Length > 0)
                Text = String.Format ("{0} - {1}", m_gcs.Name, m_gcs.Description);
            else
                Text = m_gcs.Name;
            }   // SetName

        internal string KeyName
            {
            get
                {
                // Returns null once Dispose has cleared m_gcs.
                if (null != m_gcs)
                    return m_gcs.Name;
                else
                    return null;
                }   // get
            }   // KeyName

        internal BaseGeoCoordinateSystem GCS
            {
            get
                {
                return m_gcs;
                }   // get

            // The node owns its coordinate system, so the outgoing one is disposed here; callers
            // must not keep using it after assigning a new one.
            set
                {
                if (null != m_gcs)
                    m_gcs.Dispose();
                m_gcs = value;
                }   // set
            }   // GCS

        //================================================================
        //internal properties

        internal override bool CanDeleteFromGroup { get { FileTreeNode fileNode = FileNode; return (null != fileNode) && fileNode.CanModifyOrganization; } }

        /// <summary>
        /// Editing and removing from the library both depend on library rights. A node with no
        /// containing file node can do neither.
        /// </summary>
        internal override bool CanDeleteFromLibrary { get { FileTreeNode fileNode = FileNode; return (null != fileNode) && fileNode.CanModifyLibrary; } }

        internal override bool CanCopyToClipboard { get { return true; } }

        internal override bool CanEdit { get { FileTreeNode fileNode = FileNode; return (null != fileNode) && fileNode.CanModifyLibrary; } }

        internal override bool CanAddToFavorites { get { return true; } }

        //================================================================
        /// <summary>
        /// Initializes image keys.
        /// </summary>
        private void InitializeImageKeys ()
            {
            this.ImageKey = GCSSelectionPanel.GCSImageKey;
            this.SelectedImageKey = GCSSelectionPanel.GCSImageKey;
            }   // InitializeImageKeys

        //****************************************************************
        //IDisposable implementation

        #region IDispose implementation
        /// <summary>
        /// IDispose pattern.
        /// </summary>
        protected virtual void Dispose (bool fDisposing)
            {
            // Only a true argument releases anything, because the coordinate system is managed.
            if (fDisposing)
                DisposeManagedObjects();
            }   // Dispose

        /// <summary>
        /// IDispose pattern. Releases the coordinate system held by this node.
        /// </summary>
        private void DisposeManagedObjects()
            {
            //  Referenced objects may have already been set to null by Dispose().
            //  Must test for this before issuing a delete to prevent a double delete.
            if (null != m_gcs)                          //  can be null if Dispose is called more than once.
                {
                m_gcs.Dispose();
                // Clearing the field makes a repeated Dispose a no-op.
                m_gcs = null;
                }
            }   // DisposeManagedObjects

        /// <summary>
        /// Client accessible IDispose pattern.
        /// </summary>
        public void Dispose ()
            {
            Dispose (true);
            GC.SuppressFinalize(this);
            }   // Dispose
        #endregion  IDispose implementation
        }   // MemberTreeNode
    }   // Bentley.GeoCoordinates
