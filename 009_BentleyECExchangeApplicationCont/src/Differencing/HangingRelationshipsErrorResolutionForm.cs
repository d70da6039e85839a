using System;
using System.Windows.Forms;
using Bentley.ECExchange.Differencing;
using Bentley.ECObjects.Instance;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    /// <summary>
    /// Lists the chosen relationships whose related instances are neither chosen nor in the target,
    /// and asks whether to keep the selection, deselect those relationships, or ignore the errors (commit all).
    /// </summary>
    internal class HangingRelationshipsErrorResolutionForm : Form
        {
        private ListBox listRelationships;
        private ComboBox comboBox;

        public HangingRelationshipsErrorResolutionForm ()
            {
            Label label = new Label { Text = LocalizedStrings.RelationshipStrengthWarning };
            label.SetBounds (12, 12, 400, 34);
            listRelationships = new ListBox ();
            listRelationships.SetBounds (12, 50, 400, 150);
            comboBox = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList };
            comboBox.SetBounds (12, 208, 238, 21);
            comboBox.Items.AddRange (new object[] { LocalizedStrings.AcceptSelection, "Deselect relationships", "Ignore errors" });
            comboBox.SelectedIndex = 0;
            Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
            ok.SetBounds (256, 206, 75, 25);
            Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            cancel.SetBounds (337, 206, 75, 25);
            ClientSize = new System.Drawing.Size (424, 243);
            Controls.AddRange (new Control[] { label, listRelationships, comboBox, ok, cancel });
            AcceptButton = ok;
            CancelButton = cancel;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Text = LocalizedStrings.Validating;
            }

        public DiffManager DiffManager { get; set; }
        public HangingRelationshipsValidationResults ValidationResults { get; set; }

        /// <summary>The combo's entries in the order of HangingRelationshipErrorResolution.</summary>
        public HangingRelationshipErrorResolution HangingRelationshipErrorResolution
            {
            get { return (HangingRelationshipErrorResolution)comboBox.SelectedIndex; }
            set { comboBox.SelectedIndex = (int)value; }
            }

        protected override void OnLoad (EventArgs e)
            {
            base.OnLoad (e);
            listRelationships.Items.Clear ();
            foreach (ECKey key in ValidationResults.HangingRelationshipKeys)
                listRelationships.Items.Add (key.ClassName + " " + key.InstanceId);
            }
        }
    }
