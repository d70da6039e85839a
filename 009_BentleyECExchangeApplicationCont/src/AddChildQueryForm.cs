using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Bentley.EC.Persistence.Query;

namespace Bentley.ECExchangeApplication.Controls
    {
    /// <summary>
    /// Picks the entry point (a relationship from the selected query's classes) of a child query or
    /// of a recursion; entry points already used by child queries are not offered.
    /// </summary>
    internal class AddChildQueryForm : Form
        {
        private Label labelPrompt;
        private ListBox listEntryPoints;
        private Button buttonOK;
        private Button buttonCancel;

        public AddChildQueryForm ()
            {
            labelPrompt = new Label ();
            listEntryPoints = new ListBox ();
            buttonOK = new Button { Text = "OK", DialogResult = DialogResult.OK };
            buttonCancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            labelPrompt.SetBounds (12, 12, 360, 20);
            listEntryPoints.SetBounds (12, 36, 360, 180);
            listEntryPoints.DoubleClick += delegate { if (null != SelectedEntryPoint) { DialogResult = DialogResult.OK; } };
            buttonOK.SetBounds (216, 226, 75, 25);
            buttonCancel.SetBounds (297, 226, 75, 25);
            ClientSize = new System.Drawing.Size (384, 263);
            Controls.AddRange (new Control[] { labelPrompt, listEntryPoints, buttonOK, buttonCancel });
            AcceptButton = buttonOK;
            CancelButton = buttonCancel;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            }

        public bool AddRecursion { get; set; }
        public List<RelatedInstanceSelectCriteria> EntryPoints { get; set; }
        public List<RelatedInstanceSelectCriteria> UsedEntryPoints { get; set; }

        public RelatedInstanceSelectCriteria SelectedEntryPoint
            {
            get { return null == listEntryPoints.SelectedItem ? null : ((EntryPointItem)listEntryPoints.SelectedItem).EntryPoint; }
            }

        /// <summary>The entry points offered: all of them but the used ones.</summary>
        internal List<RelatedInstanceSelectCriteria> FreeEntryPoints
            {
            get
                {
                List<RelatedInstanceSelectCriteria> free = new List<RelatedInstanceSelectCriteria> ();
                if (null != EntryPoints)
                    foreach (RelatedInstanceSelectCriteria entryPoint in EntryPoints)
                        if (null == UsedEntryPoints || !UsedEntryPoints.Contains (entryPoint))
                            free.Add (entryPoint);
                return free;
                }
            }

        protected override void OnLoad (EventArgs e)
            {
            base.OnLoad (e);
            Text = AddRecursion ? LocalizedStrings.AddRecursion : LocalizedStrings.AddChildQuery;
            labelPrompt.Text = AddRecursion ? LocalizedStrings.SelectRecursionEntryPoint : LocalizedStrings.SelectChildQueryEntryPoint;
            string error = null;
            if (null == EntryPoints || 0 == EntryPoints.Count)
                error = AddRecursion ? LocalizedStrings.ThereIsNoEntryPointsToAddRecursion : LocalizedStrings.ThereIsNoEntryPointsToConnectChildQuery;
            else if (0 == FreeEntryPoints.Count)
                error = AddRecursion ? LocalizedStrings.ThereIsNoFreeEntryPointsToAddRecursion : LocalizedStrings.ThereIsNoFreeEntryPointsToConnectChildQuery;
            if (null != error)
                {
                UIHelper.ShowError (error);
                DialogResult = DialogResult.Cancel;
                Close ();
                return;
                }
            foreach (RelatedInstanceSelectCriteria entryPoint in FreeEntryPoints)
                listEntryPoints.Items.Add (new EntryPointItem (entryPoint));
            listEntryPoints.SelectedIndex = 0;
            }

        private class EntryPointItem
            {
            public EntryPointItem (RelatedInstanceSelectCriteria entryPoint) { EntryPoint = entryPoint; }
            public RelatedInstanceSelectCriteria EntryPoint { get; private set; }
            public override string ToString ()
                {
                QueryRelatedClassSpecifier s = EntryPoint.RelatedClassSpecifier;
                return s.RelationshipClass.Name + " (" + s.RelatedDirection + ") " + s.RelatedClass.Name;
                }
            }
        }
    }
