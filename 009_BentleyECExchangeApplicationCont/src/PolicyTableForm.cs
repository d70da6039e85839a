using System;
using System.Windows.Forms;
using Bentley.EC.Persistence;

namespace Bentley.ECExchangeApplication.Controls
    {
    /// <summary>The policy assertions of a repository: plug-in, repository and connection columns.</summary>
    internal class PolicyTableForm : Form
        {
        private ListView listView;

        public PolicyTableForm ()
            {
            listView = new ListView { View = View.Details, FullRowSelect = true, Dock = DockStyle.Fill, Name = "listView" };
            listView.Columns.Add (LocalizedStrings.Query, 180);
            listView.Columns.Add ("ECPlugin", 90);
            listView.Columns.Add ("Repository", 90);
            listView.Columns.Add (LocalizedStrings.ConnectionInfo, 90);
            ClientSize = new System.Drawing.Size (470, 300);
            Controls.Add (listView);
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Name = "PolicyTableForm";
            }

        public string Repository
            {
            get { return Text; }
            set { Text = value; }
            }

        public void Fill (PersistenceServicePolicy pluginPolicy, PersistenceServicePolicy repositoryPolicy, PersistenceServicePolicy connectionPolicy)
            {
            listView.Items.Clear ();
            foreach (string assertion in ECPolicy.GetAllPolicyAssertionNames<PersistenceServicePolicy> ())
                listView.Items.Add (new ListViewItem (new string[] { assertion, CellText (pluginPolicy, assertion), CellText (repositoryPolicy, assertion), CellText (connectionPolicy, assertion) }));
            }

        private static string CellText (PersistenceServicePolicy policy, string assertion)
            {
            if (null == policy)
                return String.Empty;
            return policy[assertion].Supported ? LocalizedStrings.Yes : LocalizedStrings.No;
            }
        }
    }
