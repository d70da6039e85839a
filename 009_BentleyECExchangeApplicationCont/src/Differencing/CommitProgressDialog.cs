using System;
using System.Windows.Forms;
using Bentley.ECExchange.Differencing;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    /// <summary>Commits the chosen differences into the target and lists each instance written or failed.</summary>
    internal class CommitProgressDialog : Form
        {
        private ListBox listLog;
        private Button buttonClose;
        private bool _cancel;

        public CommitProgressDialog ()
            {
            listLog = new ListBox { HorizontalScrollbar = true };
            listLog.SetBounds (12, 12, 420, 200);
            buttonClose = new Button { Text = "Cancel" };
            buttonClose.SetBounds (357, 222, 75, 25);
            buttonClose.Click += delegate { if (Committing) _cancel = true; else Close (); };
            ClientSize = new System.Drawing.Size (444, 259);
            Controls.Add (listLog);
            Controls.Add (buttonClose);
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Text = LocalizedStrings.Update;
            Shown += delegate { Commit (); };
            }

        public DiffManager DiffManager { get; set; }
        public CommitSequences CommitSequences { get; set; }
        public bool Committing { get; private set; }

        internal void Commit ()
            {
            Committing = true;
            try
                {
                DiffManager.CommitSequences (CommitSequences, Text, OnCommitInstance);
                }
            catch (Exception e)
                {
                listLog.Items.Add (e.Message);
                }
            finally
                {
                Committing = false;
                buttonClose.Text = "Close";
                }
            }

        private void OnCommitInstance (CommitInstanceArgs args)
            {
            string text = args.Operation + ": " + args.Instance.ClassDefinition.Name + " " + args.Instance.InstanceId;
            if (!String.IsNullOrEmpty (args.Error))
                text += " - " + args.Error;
            listLog.Items.Add (text);
            Application.DoEvents ();
            args.Cancel = _cancel;
            }
        }
    }
