/*
 * Extends the tree node with two flags, checkbox visibility and enablement, that the owning tree
 * view reads when it repaints a node's checkbox area itself. NodeLineType tells that view which
 * dotted connector, if any, to draw in place of the checkbox.
 */
using System.Windows.Forms;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    internal class TreeNodeEx : TreeNode
        {
        /// <summary>
        /// Both flags default to true, and in that state the tree view leaves checkbox drawing to
        /// the native control.
        /// </summary>
        private bool _checkboxVisible = true;
        private bool _checkboxEnabled = true;

        public TreeNodeEx () : base()
            {
            }

        public TreeNodeEx (string text) : base(text)
            {
            }

        public TreeNodeEx (string text, int imageIndex, int selectedImageIndex) : base(text, imageIndex, selectedImageIndex)
            {
            }

        public TreeNodeEx (string text, int imageIndex, int selectedImageIndex, TreeNodeEx[] children) 
            : base(text, imageIndex, selectedImageIndex, children)
            {
            }

        public TreeNodeEx (string text, TreeNodeEx[] children) : base(text, children)
            {
            }

        public bool CheckboxVisible
            {
            get { return _checkboxVisible; }
            set { _checkboxVisible = value; }
            }

        public bool CheckboxEnabled
            {
            get { return _checkboxEnabled; }
            set { _checkboxEnabled = value; }
            }

        /// <summary>
        /// Identifies required type of node line 
        /// </summary>
        internal NodeLineType NodeLineType
            {
            get
                {
                if (TreeView != null)
                    {
                    if (!TreeView.ShowLines)
                        return NodeLineType.None;

                    // A visible checkbox takes the connector's place, so no line is drawn for it.
                    // Otherwise a node with children gets the longer connector, to which the view
                    // adds a vertical stub when the node is expanded.
                    if (CheckboxVisible)
                        return NodeLineType.None;

                    if (Nodes.Count > 0)
                        return NodeLineType.WithChildren;

                    return NodeLineType.Straight;
                    }

                return NodeLineType.None;
                }
            }
        }
    }
