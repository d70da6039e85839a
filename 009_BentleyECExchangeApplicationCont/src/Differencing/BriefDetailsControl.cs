/*
 * Shows a short, read-only rich-text summary of the diff tree node assigned to SelectedNode.
 * Assigning a different node clears the text box and picks a writer based on the node's Tag. A
 * SchemaContext prints the schema name. A ClassContext prints the class or relationship name and
 * counts its child nodes by added, modified and missing status. An ECKeyContext or NodePairContext
 * prints the instance's identity, status, changed-property count and resource backing. DiffManager
 * must be assigned before a class or instance node is selected, because those writers read its
 * Comparer and NamingProvider without a null check.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECExchange.Differencing;
using Bentley.UI.Controls.WinForms;
using System.Globalization;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    /// <summary>
    /// Summary panel for one diff node; any other Tag type leaves the box empty.
    /// </summary>
    internal class BriefDetailsControl : UserControl
        {
        /// <summary>
        /// Changed only through the SelectedNode setter, so every change of node redraws the view.
        /// </summary>
        private DiffNode _selectedNode;
        /// <summary>
        /// Provides the comparer that resolves keys to instance pairs and the provider that names
        /// classes.
        /// </summary>
        private DiffManager _manager;
        private IContainer components;
        private BorderedPanel detailsBorder;
        private RichTextBox rtf;

        public BriefDetailsControl ()
            {
            InitializeComponent();
            }

        /// <summary>
        /// The setter does not redraw, so a newly assigned manager is used only from the next
        /// UpdateView.
        /// </summary>
        public DiffManager DiffManager
            {
            get { return _manager; }
            set { _manager = value; }
            }

        public DiffNode SelectedNode
            {
            get { return _selectedNode; }
            set
                {
                // Assigning the node that is already selected is ignored; call UpdateView directly
                // to redraw the same node.
                if (value != _selectedNode)
                    {
                    _selectedNode = value;
                    this.UpdateView();
                    }
                }
            }
        /// <summary>
        /// Clears the box first, so a null node or an unrecognised Tag leaves it empty.
        /// ECKeyContext and NodePairContext both lead to the instance summary.
        /// </summary>
        public void UpdateView ()
            {
            rtf.Text = "";

            if (_selectedNode == null)
                {
                return;
                }
            if (this.SelectedNode.Tag is SchemaContext)
                {
                this.ShowSchemaDetails();
                }
            else if (this.SelectedNode.Tag is ClassContext)
                {
                this.ShowClassDetails();
                }
            else if (this.SelectedNode.Tag is ECKeyContext || this.SelectedNode.Tag is NodePairContext)
                {
                this.ShowInstanceDetails();
                }
            }
        private void ShowSchemaDetails ()
            {
            // The cast holds because UpdateView checked the Tag type before calling.
            SchemaContext scheme = (SchemaContext) this.SelectedNode.Tag;
            RtfStyles.Normal.WriteLine(rtf, "");
            RtfStyles.Normal.Write(rtf, LocalizedStrings.SchemaTab);
            RtfStyles.Bold.Write(rtf, scheme.Schema);
            }
        private void ShowClassDetails ()
            {
            RtfStyles.Normal.WriteLine(rtf, "");
            ClassContext cc = (ClassContext) this.SelectedNode.Tag;
            // Any Type other than the localized class string is shown as a relationship.
            if (cc.Type == LocalizedStrings.Class)
                {
                RtfStyles.Normal.Write(rtf, LocalizedStrings.ClassTab);
                }
            else
                {
                RtfStyles.Normal.Write(rtf, LocalizedStrings.RelationshipTab);
                }
            // The class name comes from the first child's key, so the node needs at least one
            // child whose Tag is an ECKeyContext.
            ECKey key = ((ECKeyContext)SelectedNode.Nodes[0].Tag).Key;
            Pair<IECInstance> pair = this._manager.Comparer.GetInstancePair(key);
            // Prefers the source instance and falls back to the target when the instance exists on
            // only one side.
            IECInstance source = pair.Source != null ? pair.Source : pair.Target;
            RtfStyles.Bold.WriteLine(rtf, _manager.NamingProvider.GetName(source.ClassDefinition));
            RtfStyles.Normal.WriteLine(rtf, LocalizedStrings.SchemaTab + cc.Schema);
            RtfStyles.Normal.WriteLine(rtf, "");

            int countNew = 0;
            int countModified = 0;
            int countDeleted = 0;
            // Each child is counted at most once, tested in the order Added, Modified, Missing. A
            // child flagged both Added and Modified counts as new. Children with none of these
            // flags count only toward the total. Example: 5 children with 2 added, 1 modified, 1
            // missing and 1 unflagged give All 5, New 2, Modified 1, Deleted 1.
            foreach (DiffNode node in SelectedNode.Nodes)
                {
                if ((node.Status & DiffNodeStatus.Added) > 0)
                    {
                    countNew++;
                    }
                else if ((node.Status & DiffNodeStatus.Modified) > 0)
                    {
                    countModified++;
                    }
                else if ((node.Status & DiffNodeStatus.Missing) > 0)
                    {
                    countDeleted++;
                    }
                }

            // The total is the child count, not the sum of the three counters.
            StatusRtfStyles.Normal.WriteLine(rtf, LocalizedStrings.AllTab + this.SelectedNode.Nodes.Count);

            StatusRtfStyles.New.Write(rtf, LocalizedStrings.NewTab);
            StatusRtfStyles.Normal.WriteLine(rtf, countNew.ToString(CultureInfo.InvariantCulture));

            StatusRtfStyles.Modified.Write(rtf, LocalizedStrings.ModifiedTab);
            StatusRtfStyles.Normal.WriteLine(rtf, countModified.ToString(CultureInfo.InvariantCulture));

            StatusRtfStyles.DeletedStatus.Write(rtf, LocalizedStrings.Deleted);
            // The deleted count is preceded by the AfterDeletedTabs text, not by a localized tab
            // label.
            StatusRtfStyles.Normal.WriteLine(rtf, LocalizedStrings.AfterDeletedTabs + countDeleted);
            }
        private void ShowInstanceDetails ()
            {
            ECKey key;
            string name;
            // Both paths yield a key and a display name. For a NodePairContext the key comes from
            // the source instance when present, otherwise from the target.
            if (this.SelectedNode.Tag is ECKeyContext)
                {
                key = ((ECKeyContext) this.SelectedNode.Tag).Key;
                name = ((ECKeyContext) this.SelectedNode.Tag).Name;
                }
            else if (this.SelectedNode.Tag is NodePairContext)
                {
                Pair<InstanceNode> pair = ((NodePairContext) this.SelectedNode.Tag).Pair;
                key = pair.Source != null ? this._manager.Comparer.GetSyncKey(pair.Source.Instance) : this._manager.Comparer.GetSyncKey(pair.Target.Instance);
                name = ((NodePairContext) this.SelectedNode.Tag).Name;
                }
            else
                {
                // UpdateView only calls this for the two Tag types above; any other type writes
                // nothing.
                return;
                }
            RtfStyles.Normal.WriteLine(rtf, "");
            // Looked up again by key to get the instance status and resource backing for the pair.
            ComparedPair pair2 = this._manager.Comparer.GetPair(key);
            // Same source-first fallback as the class summary; relationship instances get their
            // own label.
            IECInstance instance = pair2.Source != null ? pair2.Source.Instance : pair2.Target.Instance;
            if (instance is IECRelationshipInstance)
                {
                RtfStyles.Normal.Write(rtf, LocalizedStrings.RelationshipInstanceTab);
                }
            else
                {
                RtfStyles.Normal.Write(rtf, LocalizedStrings.InstanceTab);
                }
            RtfStyles.Bold.WriteLine(rtf, name);
            RtfStyles.Normal.WriteLine(rtf, LocalizedStrings.IDTab + key.InstanceId);
            RtfStyles.Normal.WriteLine(rtf, LocalizedStrings.ClassTab + this._manager.NamingProvider.GetName(instance.ClassDefinition));
            RtfStyles.Normal.WriteLine(rtf, LocalizedStrings.SchemaTab + key.SchemaName);
            RtfStyles.Normal.WriteLine(rtf, "");
            RtfStyles.Normal.Write(rtf, LocalizedStrings.StatusTab);
            // The status line uses the node's own status for both its style and its text.
            StatusRtfStyles.Get(this.SelectedNode.Status, true).WriteLine(rtf, Utility.GetStatusString(this.SelectedNode.Status));

            // Only a modified pair is diffed, since both sides must exist. The count walks the
            // shown instance's class properties and counts those named in the difference list.
            // Example: a class with properties A, B, C and differences on A and C shows 2.
            if (pair2.InstanceStatus == DiffStatus.Modified)
                {
                ECInstanceDifferences.DifferenceList list = ECInstanceDifferences.GetInstanceDifferences(pair2.Source.Instance, pair2.Target.Instance);

                int count = 0;
                foreach (IECProperty property in instance.ClassDefinition)
                    {
                    if (list.Includes(property.Name))
                        {
                        count++;
                        }
                    }
                RtfStyles.Normal.WriteLine(rtf, LocalizedStrings.UpdatedPropertiesTab + count);
                }

            // File backing is checked before folder backing. If the pair is neither, only the
            // resource label is written.
            if (this.SelectedNode.IsResourceBacked)
                {
                RtfStyles.Normal.Write(rtf, LocalizedStrings.ResourceTab);
                if (pair2.IsFileBacked)
                    {
                    StatusRtfStyles.Get(pair2.BackedFileStatus).Write(rtf, LocalizedStrings.File);
                    }
                else if (pair2.IsFolderBacked)
                    {
                    StatusRtfStyles.Get(pair2.BackedFolderStatus).Write(rtf, LocalizedStrings.Folder);
                    }
                }
            }

        protected override void Dispose (bool disposing)
            {
            // Releases designer components only when disposing managed resources.
            if (disposing && components != null)
                {
                components.Dispose();
                }
            base.Dispose(disposing);
            }

        /// <summary>
        /// Builds the read-only rich text box, with URL detection off, inside a panel with a
        /// one-pixel border on every side. Size and position come from the resources.
        /// </summary>
        private void InitializeComponent ()
            {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(BriefDetailsControl));
            this.detailsBorder = new BorderedPanel();
            this.rtf = new RichTextBox();
            // Layout is suspended so that all property changes are applied in one pass.
            this.detailsBorder.SuspendLayout();
            this.SuspendLayout();
            // 
            // detailsBorder
            // 
            this.detailsBorder.BorderBottomColor = Color.FromArgb(127, 157, 185);
            this.detailsBorder.BorderBottomWidth = 1;
            this.detailsBorder.BorderLeftColor = Color.FromArgb(127, 157, 185);
            this.detailsBorder.BorderLeftWidth = 1;
            this.detailsBorder.BorderRightColor = Color.FromArgb(127, 157, 185);
            this.detailsBorder.BorderRightWidth = 1;
            this.detailsBorder.BorderTopColor = Color.FromArgb(127, 157, 185);
            this.detailsBorder.BorderTopWidth = 1;
            this.detailsBorder.Controls.Add(this.rtf);
            resources.ApplyResources(this.detailsBorder, "detailsBorder");
            this.detailsBorder.Name = "detailsBorder";
            // 
            // rtf
            // 
            this.rtf.BorderStyle = BorderStyle.None;
            this.rtf.DetectUrls = false;
            resources.ApplyResources(this.rtf, "rtf");
            this.rtf.Name = "rtf";
            this.rtf.ReadOnly = true;
            // 
            // BriefDetailsControl
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Controls.Add(this.detailsBorder);
            this.Name = "BriefDetailsControl";
            this.detailsBorder.ResumeLayout(false);
            this.ResumeLayout(false);
            }
        }
    }
