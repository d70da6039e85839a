/*
 * Displays a status label and a progress bar that follow the progress events of whichever
 * DiffControl is assigned. Setting the DiffControl property unsubscribes from the previous control
 * before subscribing to the new one. A started event clears the label and bar and makes the
 * control visible, each progress event copies the status text and value, and a finished event
 * hides it again. After each event, pending window messages are processed so the changes repaint
 * while the caller's work is still running. Disposal detaches from the current DiffControl.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    public class ProgressControl : UserControl
        {
        /// <summary>
        /// The handler delegates are built once and kept, so the -= in UnsubscrideEvents removes
        /// exactly the instances that SubscrideEvents added.
        /// </summary>
        private EventHandler _onDiffControl_ProcessStarted;
        private EventHandler _onDiffControl_ProcessFinished;
        private EventHandler<ProgressEventArgs> _onDiffControl_ProcessInProgress;

        private DiffControl _diffControl;

        private IContainer components;
        private Label labelStatus;
        private ProgressBar progressBar;

        public ProgressControl ()
            {
            _onDiffControl_ProcessStarted = new EventHandler(diffControl_ProcessStarted);
            _onDiffControl_ProcessFinished = new EventHandler(diffControl_ProcessFinished);
            _onDiffControl_ProcessInProgress = new EventHandler<ProgressEventArgs>(diffControl_ProcessInProgress);

            InitializeComponent ();
            }

        public DiffControl DiffControl
            {
            get { return _diffControl; }
            set 
                { 
                // Assigning the control that is already set does nothing, which keeps the handlers
                // from being attached twice to the same events.
                if (_diffControl != value)
                    {
                    if (_diffControl != null)
                        {
                        UnsubscrideEvents ();
                        }

                    _diffControl = value;

                    if (_diffControl != null)
                        {
                        SubscrideEvents ();
                        }
                    }
                }
            }

        public string Status
            {
            get { return labelStatus.Text; }
            set { labelStatus.Text = value; }
            }

        public int Progress
            {
            get { return progressBar.Value; }
            // ProgressBar rejects a value outside its Minimum..Maximum range with
            // ArgumentOutOfRangeException, so callers and progress events must stay inside that
            // range.
            set { progressBar.Value = value; }
            }

        public void OnStartProcess ()
            {
            // Resets what the previous run left behind, so a reused control never briefly shows
            // old text or a partly filled bar.
            labelStatus.Text = "";
            progressBar.Value = 0;

            if (!this.Visible)
                {
                this.Visible = true;
                }
            }

        public void OnFinishProcess ()
            {
            if (this.Visible)
                {
                this.Visible = false;
                }
            }

        private void SubscrideEvents ()
            {
            _diffControl.ProcessStarted += _onDiffControl_ProcessStarted;
            _diffControl.ProcessFinished += _onDiffControl_ProcessFinished;
            _diffControl.ProcessInProgress += _onDiffControl_ProcessInProgress;
            }

        private void UnsubscrideEvents ()
            {
            _diffControl.ProcessStarted -= _onDiffControl_ProcessStarted;
            _diffControl.ProcessFinished -= _onDiffControl_ProcessFinished;
            _diffControl.ProcessInProgress -= _onDiffControl_ProcessInProgress;
            }

        private void diffControl_ProcessInProgress (object sender, ProgressEventArgs e)
            {
            // An aborted update is ignored: the label and bar keep their last values and no
            // messages are pumped.
            if (e.Abort)
                return;

            labelStatus.Text = e.Status;
            progressBar.Value = e.Progress;

            using (new CursorRestore())
                  {
                  // Application.DoEvents handles queued paint and input messages here, so the new
                  // text and bar value appear even though the thread raising the event is busy
                  // with the comparison.
                  Application.DoEvents();
                  }
            }

        private void diffControl_ProcessFinished (object sender, EventArgs e)
            {
            OnFinishProcess ();

            using (new CursorRestore())
                  {
                  Application.DoEvents();
                  }
            }

        private void diffControl_ProcessStarted (object sender, EventArgs e)
            {
            OnStartProcess ();

            using (new CursorRestore()) 
                {
                Application.DoEvents();
                } 
            }

        /// <summary>
        /// Runs inside a WaitCursor scope. The handlers are detached first, so the DiffControl no
        /// longer holds references to this disposed control and cannot call into it afterwards.
        /// </summary>
        protected override void Dispose (bool disposing)
            {
            using (new WaitCursor ())
                {
                if (_diffControl != null)
                    {
                    UnsubscrideEvents ();
                    }

                if (disposing && (components != null))
                    {
                    components.Dispose ();
                    }

                base.Dispose (disposing);
                }
            }

        private void InitializeComponent ()
            {
            // Designer layout: the size, position and text of the label, the bar and the control
            // come from the resource entries named here.
            ComponentResourceManager resources = new ComponentResourceManager (typeof (ProgressControl));
            labelStatus = new Label ();
            progressBar = new ProgressBar ();
            SuspendLayout ();

            resources.ApplyResources (labelStatus, "labelStatus");
            labelStatus.Name = "labelStatus";

            resources.ApplyResources (progressBar, "progressBar");
            progressBar.Name = "progressBar";

            AutoScaleMode = AutoScaleMode.None;
            Controls.Add (progressBar);
            Controls.Add (labelStatus);
            Name = "ProgressControl";
            resources.ApplyResources (this, "$this");
            ResumeLayout (false);
            PerformLayout ();
            }
        }
    }
