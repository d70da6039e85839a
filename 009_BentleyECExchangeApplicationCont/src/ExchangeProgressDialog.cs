using System;
using System.Globalization;
using System.Threading;
using System.Windows.Forms;
using Bentley.ECExchange;

namespace Bentley.ECExchangeApplication.Controls
    {
    /// <summary>
    /// Runs an exchange on a worker thread and shows its steps and progress; Abort asks first and
    /// stops the engine after the instance being written. The dialog stays open with the outcome.
    /// </summary>
    internal class ExchangeProgressDialog : Form
        {
        private readonly Engine _engine;
        private Label labelStep;
        private ProgressBar progressBar;
        private ListBox listLog;
        private Button buttonAbort;
        private Button buttonClose;
        private Thread _worker;

        public ExchangeProgressDialog (Engine engine)
            {
            _engine = engine;
            InitializeComponent ();
            _engine.Progress += engine_Progress;
            }

        /// <summary>The outcome of the run; null while it runs or when it failed.</summary>
        public ExchangeResult Result { get; private set; }

        public Exception Error { get; private set; }

        public bool IsRunning { get { return null != _worker && _worker.IsAlive; } }

        public void RunExchange (IWin32Window owner)
            {
            Shown += delegate { Start (); };
            ShowDialog (owner);
            }

        internal void Start ()
            {
            buttonClose.Enabled = false;
            _worker = new Thread (Run) { IsBackground = true };
            _worker.Start ();
            }

        private void Run ()
            {
            try
                {
                Result = _engine.Execute ();
                }
            catch (Exception e)
                {
                Error = e;
                }
            if (IsHandleCreated)
                BeginInvoke ((MethodInvoker)Finish);
            }

        private void Finish ()
            {
            progressBar.Value = progressBar.Maximum;
            if (null != Error)
                {
                labelStep.Text = LocalizedStrings.ExchangeFailed;
                listLog.Items.Add (Error.Message);
                }
            else if (Result.Aborted)
                labelStep.Text = LocalizedStrings.ExchangeAborting;
            else if (Result.IsSuccess)
                labelStep.Text = LocalizedStrings.ExchangeCompletedSuccessfully;
            else
                {
                labelStep.Text = LocalizedStrings.ExchangeFailed;
                foreach (string error in Result.Errors)
                    listLog.Items.Add (error);
                }
            buttonAbort.Enabled = false;
            buttonClose.Enabled = true;
            }

        private static string StepText (ExchangeStep step)
            {
            switch (step)
                {
                case ExchangeStep.ObtainLock: return LocalizedStrings.ObtainLock;
                case ExchangeStep.SuspendChangeTracking: return LocalizedStrings.SuspendChangeTracking;
                case ExchangeStep.PostQuery: return LocalizedStrings.PostQuery;
                case ExchangeStep.PreCommit: return LocalizedStrings.PreCommit;
                case ExchangeStep.PostCommit: return LocalizedStrings.PostCommit;
                default: return LocalizedStrings.ResumeChangeTracking;
                }
            }

        private void engine_Progress (object sender, ExchangeProgressEventArgs e)
            {
            if (e.Percent < 0 || e.Percent > 100)
                throw new ArgumentOutOfRangeException ("e", LocalizedStrings.ProgressValueShouldBeIn0100Range);
            MethodInvoker show = delegate
                {
                labelStep.Text = StepText (e.Step);
                progressBar.Value = e.Percent;
                listLog.Items.Add (String.IsNullOrEmpty (e.Message) ? StepText (e.Step) : StepText (e.Step) + ": " + e.Message);
                };
            if (IsHandleCreated)
                BeginInvoke (show);
            }

        private void buttonAbort_Click (object sender, EventArgs e)
            {
            if (IsRunning && DialogResult.Yes == UIHelper.ShowQuestion (LocalizedStrings.AreYouSureYouWantAbortExchange))
                {
                labelStep.Text = LocalizedStrings.ExchangeAborting;
                _engine.Abort ();
                }
            }

        protected override void OnFormClosing (FormClosingEventArgs e)
            {
            if (IsRunning)
                {
                UIHelper.ShowWarning (LocalizedStrings.CannotCloseDialogWhileExchange);
                e.Cancel = true;
                }
            base.OnFormClosing (e);
            }

        private void InitializeComponent ()
            {
            labelStep = new Label ();
            progressBar = new ProgressBar ();
            listLog = new ListBox ();
            buttonAbort = new Button ();
            buttonClose = new Button ();
            SuspendLayout ();
            labelStep.SetBounds (12, 12, 420, 20);
            progressBar.SetBounds (12, 36, 420, 20);
            listLog.SetBounds (12, 64, 420, 150);
            listLog.HorizontalScrollbar = true;
            buttonAbort.SetBounds (276, 224, 75, 25);
            buttonAbort.Text = "Abort";
            buttonAbort.Click += buttonAbort_Click;
            buttonClose.SetBounds (357, 224, 75, 25);
            buttonClose.Text = "Close";
            buttonClose.DialogResult = DialogResult.OK;
            ClientSize = new System.Drawing.Size (444, 261);
            Controls.AddRange (new Control[] { labelStep, progressBar, listLog, buttonAbort, buttonClose });
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Text = _engine.Definition.Name;
            Name = "ExchangeProgressDialog";
            ResumeLayout (false);
            }
        }
    }
