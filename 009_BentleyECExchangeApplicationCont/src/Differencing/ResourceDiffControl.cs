/*
 * Shows the details of the compared file or folder behind the diff tree node that is currently
 * selected. Setting SelectedNode turns the node's tag into a key, asks the manager's comparer for
 * the matching ComparedPair, and puts either the file or the folder detail control into the inner
 * panel. The two detail controls are created once and reused, and they get their DiffManager
 * through this control's DiffManager property. An exception thrown while showing a pair goes to
 * UIHelper.ShowError and is not passed on to the caller.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

using Bentley.ECExchangeApplication;
using Bentley.ECExchange.Differencing;
using Bentley.UI.Controls.WinForms;
using Bentley.ECObjects.Instance;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    internal class ResourceDiffControl : UserControl
        {
        /// <summary>
        /// Initial manager. The file and folder controls receive a manager only when the
        /// DiffManager property is set, not from this initializer.
        /// </summary>
        private DiffManager _manager = new DiffManager ();
        private DiffNode _node;
        private FileResourceControl _fileControl;
        private FolderResourceControl _folderControl;

        private IContainer components;
        private BorderedPanel border;
        private FileResourceControl fileResourceControl;
        private Panel panel;

        public ResourceDiffControl ()
            {
            InitializeComponent ();

            // Both detail controls live as long as this control. They are swapped into and out of
            // the panel, not recreated for each selection.
            _fileControl = new FileResourceControl ();
            _folderControl = new FolderResourceControl ();
            }

        public DiffManager DiffManager
            {
            get { return _manager; }
            set 
                { 
                _manager = value; 

                _fileControl.DiffManager = value;
                _folderControl.DiffManager = value;
                }
            }

        public DiffNode SelectedNode
            {
            get { return _node; }
            set 
                { 
                // Selecting the same node again rebuilds nothing. A null node, a node that is not
                // resource-backed, or a node with no resolvable pair leaves the current detail
                // control on screen.
                if (_node != value)
                    {
                    _node = value;
                    if (_node != null && _node.IsResourceBacked)
                        {
                        ComparedPair pair = GetPair ();

                        if (pair != null)
                            {
                            // Layout is suspended while one child is removed and another added, so
                            // the panel lays out only once. The finally block resumes layout even
                            // when showing the pair throws.
                            SuspendLayout ();

                            try
                                {
                                // A pair that is neither file-backed nor folder-backed leaves the
                                // panel as it is.
                                if (pair.IsFileBacked)
                                    ShowFileInfo (pair);
                                else if (pair.IsFolderBacked)
                                    ShowFolderInfo (pair);
                                }
                            catch (Exception exception)
                                {
                                UIHelper.ShowError(exception.Message);
                                }
                            finally 
                                {
                                ResumeLayout ();
                                }
                            }
                        }
                    }
                }
            }

        private void ShowFileInfo (ComparedPair pair)
            {
            // Only the first child is checked. The panel is meant to hold a single detail control,
            // so on first use the designer placeholder is removed, and after that the folder
            // control is removed whenever a file is shown.
            if (LastControl != null && LastControl != _fileControl)
                panel.Controls.Remove (LastControl);
            
            panel.Controls.Add (_fileControl);

            _fileControl.Dock = DockStyle.Fill;
            // The pair is set after docking, so the detail control fills the panel when it renders
            // the pair.
            _fileControl.Pair = pair;
            }

        private void ShowFolderInfo (ComparedPair pair)
            {
            if (LastControl != null && LastControl != _folderControl)
                panel.Controls.Remove (LastControl);

            panel.Controls.Add (_folderControl);

            _folderControl.Dock = DockStyle.Fill;
            _folderControl.Pair = pair;
            }

        /// <summary>
        /// A tag of type ECKeyContext supplies the key directly. A tag of type NodePairContext
        /// derives it from the source instance, or from the target instance when the source is
        /// null. Any other tag, or a null key, returns null.
        /// </summary>
        private ComparedPair GetPair ()
            {
            ECKey key = null;

            if (_node.Tag is ECKeyContext)
                key = ((ECKeyContext) _node.Tag).Key;
            else if (_node.Tag is NodePairContext)
                {
                Pair<InstanceNode> pair = ((NodePairContext) _node.Tag).Pair;

                key = _manager.Comparer.GetSyncKey
                            (pair.Source != null ? pair.Source.Instance : pair.Target.Instance);
                }

            if (key != null)
                return _manager.Comparer.GetPair (key);

            return null;
            }

        private Control LastControl
            {
            get 
                {
                // Returns null for an empty panel, otherwise the first child, which callers treat
                // as the detail control currently shown.
                if (panel.Controls.Count <= 0)
                    return null;

                return panel.Controls[0]; 
                }
            }

        protected override void Dispose (bool disposing)
            {
            // Disposed explicitly because either detail control may be outside the panel at this
            // point, and then it is not reached when the child controls are disposed.
            _fileControl.Dispose ();
            _folderControl.Dispose ();

            if (disposing && (components != null))
                components.Dispose ();
            
            base.Dispose (disposing);
            }

        private void InitializeComponent ()
            {
            // Designer layout: a bordered panel with a one-pixel border on every side holds the
            // inner panel, which starts out with a placeholder FileResourceControl.
            ComponentResourceManager resources = new ComponentResourceManager (typeof (ResourceDiffControl));
            border = new BorderedPanel ();
            panel = new Panel ();
            fileResourceControl = new FileResourceControl ();
            border.SuspendLayout ();
            panel.SuspendLayout ();
            SuspendLayout ();

            border.BackColor = System.Drawing.SystemColors.ControlLight;
            border.BorderBottomColor = System.Drawing.Color.FromArgb (127, 157, 185);
            border.BorderBottomWidth = 1;
            border.BorderLeftColor = System.Drawing.Color.FromArgb (127, 157, 185);
            border.BorderLeftWidth = 1;
            border.BorderRightColor = System.Drawing.Color.FromArgb (127, 157, 185);
            border.BorderRightWidth = 1;
            border.BorderTopColor = System.Drawing.Color.FromArgb (127, 157, 185);
            border.BorderTopWidth = 1;
            border.Controls.Add (panel);
            resources.ApplyResources (border, "border");
            border.Name = "border";

            resources.ApplyResources (panel, "panel");
            panel.Controls.Add (fileResourceControl);
            panel.Name = "panel";

            fileResourceControl.DiffManager = null;
            resources.ApplyResources (fileResourceControl, "fileResourceControl");
            fileResourceControl.Name = "fileResourceControl";
            fileResourceControl.Pair = null;

            resources.ApplyResources (this, "$this");
            AutoScaleMode = AutoScaleMode.Font;
            Controls.Add (border);
            Name = "ResourceDiffControl";
            border.ResumeLayout (false);
            panel.ResumeLayout (false);
            ResumeLayout (false);
            }
        }
    }
