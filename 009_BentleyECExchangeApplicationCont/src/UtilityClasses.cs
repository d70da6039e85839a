using System;
using System.Windows.Forms;

namespace Bentley.ECExchangeApplication.Controls
    {
    // Summary:
    //     Saves current cursor on creation and restores original cursor on exit.
    //     Useful when cursor is changed in a function with several exit points.
    internal class CursorRestore : IDisposable
        {
        // Summary:
        //     Takes the result from Cursor.Current to be restored by Dispose.

        private System.Windows.Forms.Cursor _cur;
        public CursorRestore()
            {
            _cur = System.Windows.Forms.Cursor.Current;
            }
        // Summary:
        //     Sets the Cursor.Current to the value retrieved in constructor.
        public void Dispose()
            {
            System.Windows.Forms.Cursor.Current = _cur;
            }
        }

    // Summary:
    //     Changes the Cursor.Current to the Cursors.WaitCursor and then back on leaving
    //     the scope.
    public class WaitCursor : IDisposable
        {
        // Summary:
        //     Takes the result from Cursor.Current to be restored by Dispose, then sets Cursor.Current
        //     to Cursors.Wait.

        private System.Windows.Forms.Cursor _cur;
        public WaitCursor()
            {
            _cur = System.Windows.Forms.Cursor.Current;
            // Dispose sets back the captured cursor, overwriting any cursor change made in
            // between.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
            }
        // Summary:
        //     Sets the Cursor.Current to the value retrieved in constructor.
        public void Dispose()
            {
            System.Windows.Forms.Cursor.Current = _cur;
            }
        }

    internal class DelayedOperation : IDisposable
        {
        private Timer _timer;
        private Procedure _proc;

        // Summary:
        //     Waits the given number of milliseconds and cals the given procedure.
        public DelayedOperation(Procedure proc, int milliseconds)
            {
            _proc = proc;
            // A Windows Forms timer ticks on the UI thread through the message loop, so the
            // procedure runs there and only while messages are pumped.
            _timer = new Timer();
            _timer.Enabled = false;
            _timer.Interval = milliseconds;
            _timer.Tick += new EventHandler(OnTick);
            }

        // Summary:
        //     Waits 100 milliseconds and calls the given procedure.
        public DelayedOperation(Procedure proc)
            : this(proc, 100)
            {
            }

        // Summary:
        //     Gets whether the timer is active or not.
        public bool IsActive
            {
            get
                {
                return _timer.Enabled;
                }
            }

        // Summary:
        //     (Re)Schedules the procedure to be called in _milliseconds from now.
        public void Schedule()
            {
            if (_timer.Enabled)
                {
                // Stop then Start restarts the countdown, so repeated calls keep postponing the
                // procedure until they pause for a full interval.
                _timer.Stop();
                }
            _timer.Start();
            }

        // Summary:
        //     (Re)Schedules the procedure to be called in the given number of milliseconds
        //     from now.
        //
        // Parameters:
        //   milliseconds:
        //     Number of milliseconds before calling the given procedure.
        public void Schedule(int milliseconds)
            {
            if (_timer.Enabled)
                {
                _timer.Stop();
                }
            // The new interval is kept for later calls to Schedule without a value. It must be at
            // least 1.
            _timer.Interval = milliseconds;
            _timer.Start();
            }

        // Summary:
        //     Cancels the scheduled procedure call
        public void Cancel()
            {
            _timer.Stop();
            }

        // Summary:
        //     Disposes the timer
        public void Dispose()
            {
            _timer.Dispose();
            }

        private void OnTick(object sender, EventArgs e)
            {
            // The procedure runs before Cancel, so a Schedule call made inside it is undone. If it
            // throws, the timer stays enabled and ticks again.
            _proc();
            Cancel();
            }
        }

    }
