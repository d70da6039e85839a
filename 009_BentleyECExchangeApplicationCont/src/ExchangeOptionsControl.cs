using System;
using System.Windows.Forms;
using Bentley.ECExchange;
using Bentley.EC.Persistence;

namespace Bentley.ECExchangeApplication.Controls
    {
    /// <summary>
    /// The exchange options of a definition (DefinitionPropertiesControl shows it beside the
    /// queries). Passing files and folders needs both repositories to back them: when the
    /// source and target policies say otherwise, those options are turned off and disabled.
    /// </summary>
    internal class ExchangeOptionsControl : UserControl
        {
        private Definition m_definition;
        private bool m_updating;
        private readonly CheckBox checkBoxFailOnError = new CheckBox { Text = "Stop on the first error" };
        private readonly CheckBox checkBoxEnforceInsert = new CheckBox { Text = "Insert only (no updates)" };
        private readonly CheckBox checkBoxTransferOwnership = new CheckBox { Text = "Transfer ownership" };
        private readonly CheckBox checkBoxApplySyncID = new CheckBox { Text = "Apply synchronization ids" };
        private readonly CheckBox checkBoxPassFiles = new CheckBox { Text = "Pass files" };
        private readonly CheckBox checkBoxPassFolders = new CheckBox { Text = "Pass folders" };

        public event EventHandler OptionsUpdated;
        public event EventHandler ResourceOptionsUpdated;

        public ExchangeOptionsControl ()
            {
            CheckBox[] boxes = { checkBoxFailOnError, checkBoxEnforceInsert, checkBoxTransferOwnership, checkBoxApplySyncID, checkBoxPassFiles, checkBoxPassFolders };
            for (int ii = 0; ii < boxes.Length; ii++)
                {
                boxes[ii].SetBounds (4, 4 + 24 * ii, 250, 22);
                boxes[ii].CheckedChanged += checkBox_CheckedChanged;
                Controls.Add (boxes[ii]);
                }
            Definition = null;
            }

        public Definition Definition
            {
            get { return m_definition; }
            set
                {
                m_definition = value;
                m_updating = true;
                try
                    {
                    DefinitionOptions options = null == value ? new DefinitionOptions () : value.Options;
                    checkBoxFailOnError.Checked = options.FailOnError;
                    checkBoxEnforceInsert.Checked = options.EnforceInsert;
                    checkBoxTransferOwnership.Checked = options.TransferOwnership;
                    checkBoxApplySyncID.Checked = options.ApplySyncID;
                    checkBoxPassFiles.Checked = options.PassFiles;
                    checkBoxPassFolders.Checked = options.PassFolders;
                    Enabled = null != value;
                    }
                finally
                    {
                    m_updating = false;
                    }
                }
            }

        /// <summary>Allows passing files (folders) only when both repositories back them.</summary>
        public void HandlePolicies (PersistenceServicePolicy sourcePolicy, PersistenceServicePolicy targetPolicy)
            {
            bool files = null != sourcePolicy && null != targetPolicy && sourcePolicy.FileBackable.Supported && targetPolicy.FileBackable.Supported;
            bool folders = null != sourcePolicy && null != targetPolicy && sourcePolicy.FolderBackable.Supported && targetPolicy.FolderBackable.Supported;
            checkBoxPassFiles.Enabled = files;
            checkBoxPassFolders.Enabled = folders;
            if (null == sourcePolicy || null == targetPolicy)
                return;
            bool changed = (!files && checkBoxPassFiles.Checked) || (!folders && checkBoxPassFolders.Checked);
            if (!changed)
                return;
            m_updating = true;
            try
                {
                checkBoxPassFiles.Checked &= files;
                checkBoxPassFolders.Checked &= folders;
                Store ();
                }
            finally
                {
                m_updating = false;
                }
            if (null != ResourceOptionsUpdated)
                ResourceOptionsUpdated (this, EventArgs.Empty);
            }

        private void Store ()
            {
            if (null == m_definition)
                return;
            DefinitionOptions options = m_definition.Options;
            options.FailOnError = checkBoxFailOnError.Checked;
            options.EnforceInsert = checkBoxEnforceInsert.Checked;
            options.TransferOwnership = checkBoxTransferOwnership.Checked;
            options.ApplySyncID = checkBoxApplySyncID.Checked;
            options.PassFiles = checkBoxPassFiles.Checked;
            options.PassFolders = checkBoxPassFolders.Checked;
            }

        private void checkBox_CheckedChanged (object sender, EventArgs e)
            {
            if (m_updating || null == m_definition)
                return;
            Store ();
            if (null != OptionsUpdated)
                OptionsUpdated (this, EventArgs.Empty);
            }
        }
    }
