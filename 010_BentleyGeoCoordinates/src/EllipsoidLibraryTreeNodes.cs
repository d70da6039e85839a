/*
 * Tree nodes for the ellipsoid editing panel. EllipsoidNode holds a GeoEllipsoid and a flag saying
 * whether it came from the user library. Rename, delete and edit are allowed only when that flag
 * is set, while copy and paste always are. The panel reads these flags to build its context menu,
 * and it updates the node's ellipsoid after a successful edit. EllipsoidLibraryNode displays the
 * library icon.
 */
using System;
using System.Windows.Forms;

namespace Bentley.GeoCoordinates
    {
    /// <summary>
    /// A TreeNode that represents an ellipsoid in the <see cref="EllipsoidEditingPanel"/> tree control.
    /// </summary>
    public class EllipsoidNode : EllipsoidTreeNode
        {
        GeoEllipsoid m_ellipsoid;
        /// <summary>
        /// Fixed at construction; gates CanRename, CanDeleteFromLibrary and CanEdit.
        /// </summary>
        bool        m_fromUserLib;
        
        internal EllipsoidNode (String name, ContextMenu contextMenu, GeoEllipsoid ellipsoid, bool fromUserLib) : base (name, contextMenu)
            {
            m_fromUserLib   = fromUserLib;
            m_ellipsoid     = ellipsoid;
            }

        /// <summary>
        /// The panel's setter swaps in the edited copy after a successful replace, so the node then
        /// refers to that new object.
        /// </summary>
        internal GeoEllipsoid Ellipsoid
            {
            get {return  m_ellipsoid;}
            set {m_ellipsoid = value;}
            }

        internal override bool CanRename
            {
            get 
                {
                return m_fromUserLib;
                }
            }

        internal override bool CanDeleteFromLibrary
            {
            get 
                {
                return m_fromUserLib;
                }
            }

        internal override bool CanPasteFromClipboard
            {
            get 
                {
                // True even on an ellipsoid node; the panel's paste handler accepts an ellipsoid
                // whose parent is a library node.
                return true;
                }
            }
    
        internal override bool CanCopyToClipboard
            {
            get {return  true;}
            }
    
        internal override bool CanEdit
            {
            get 
                    {
                return m_fromUserLib;
                }
            }
    
        internal override void InitializeImageKeys()
            {
            // Both keys are the same, so the icon does not change when the node is selected.
            ImageKey = EllipsoidEditingPanel.EllipsoidImageKey;
            SelectedImageKey = EllipsoidEditingPanel.EllipsoidImageKey;
            }

        internal String KeyName
            {
            // Read from the current ellipsoid each time, so after a rename it returns the new
            // name.
            get {return m_ellipsoid.Name;}
            }
        }
        
        
    /////////////////////////////////////////////
    // Ellipsoid Library Node
    /////////////////////////////////////////////
    /// <summary>
    /// A TreeNode that represents an ellipsoid-library in the <see cref="EllipsoidEditingPanel"/> tree control.
    /// </summary>
    public partial class EllipsoidLibraryNode : EllipsoidTreeNode
        {
        bool                            m_isUserLib;
        unsafe Cartographic.Library     *m_library;

        internal override void InitializeImageKeys()
            {
            // Uses the same key the default image list stores the folder icon under.
            String      libraryImage = GCSSelectionPanel.LibraryImageKey;
            ImageKey        = libraryImage;
            SelectedImageKey = libraryImage;
            }

        internal void DoPaste (IDataObject dataObject)
            {
            }
        }
    }
