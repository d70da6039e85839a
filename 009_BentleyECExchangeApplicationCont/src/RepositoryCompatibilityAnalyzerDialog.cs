using System.Windows.Forms;
using Bentley.ECExchange;

namespace Bentley.ECExchangeApplication.Controls
    {
    /// <summary>Shows the compatibility of a definition's two repositories (RepositoryCompatibilityAnalyzerControl).</summary>
    internal class RepositoryCompatibilityAnalyzerDialog : Form
        {
        private RepositoryCompatibilityAnalyzerControl analyzerControl;
        private Button buttonClose;

        public RepositoryCompatibilityAnalyzerDialog ()
            {
            analyzerControl = new RepositoryCompatibilityAnalyzerControl ();
            buttonClose = new Button ();
            SuspendLayout ();
            analyzerControl.SetBounds (8, 8, 676, 420);
            analyzerControl.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            buttonClose.SetBounds (609, 436, 75, 25);
            buttonClose.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            buttonClose.Text = "Close";
            buttonClose.DialogResult = DialogResult.OK;
            ClientSize = new System.Drawing.Size (692, 469);
            Controls.Add (analyzerControl);
            Controls.Add (buttonClose);
            AcceptButton = CancelButton = buttonClose;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Name = "RepositoryCompatibilityAnalyzerDialog";
            ResumeLayout (false);
            }

        /// <summary>Analyzes the definition; the dialog opens only when the analysis succeeded.</summary>
        public void Analyze (Definition definition)
            {
            Text = definition.Name;
            if (analyzerControl.Analyze (definition))
                ShowDialog ();
            }
        }
    }
