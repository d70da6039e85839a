/*
 * Tracks error pictures that have received messages and raises ErrorNotification when the first
 * picture in registration order with a non-null message changes, passing that picture and its
 * message, or null and null when none remains. One shared instance is created on first access to
 * Instance. SetError registers pictures, and disposal drops them, with the stored index shifted so
 * a removal is not mistaken for a change.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
    internal class ErrorProviderWithNotification
    {
        static private ErrorProviderWithNotification _instance;

        private List<ErrorPicture> _errors;
        /// <summary>
        /// While true, SetError still updates the picture's message but neither registers the
        /// picture nor raises a notification.
        /// </summary>
        private bool _holdOnEvents;

        /// <summary>
        /// Index into _errors of the first picture with a message; -1 means none.
        /// </summary>
        private int _errIdx = -1;

        private ErrorProviderWithNotification()
        {
            _errors = new List<ErrorPicture>();
        }

        static public ErrorProviderWithNotification Instance
        {
            get
            {
                if (_instance == null)
                    _instance = new ErrorProviderWithNotification();
                return _instance;
            }
        }

        private event ErrorProviderNotificationHandler _errorNotification;
        public event ErrorProviderNotificationHandler ErrorNotification
        {
            add { _errorNotification += value; }
            remove { _errorNotification -= value; }
        }

        public bool HoldOnEvents
        {
            get { return _holdOnEvents; }
            set { _holdOnEvents = value; }
        }

        public void SetError(ErrorPicture ep, string message)
        {
            if (ep == null)
                return;

            ep.Message = message;
            if (_holdOnEvents)
            {
                return;
            }
            if (!_errors.Contains(ep))
            {
                _errors.Add(ep);
                ep.Disposed += OnPictureDisposed;
            }
            UpdateErrorState();
        }

        private void OnPictureDisposed(object sender, EventArgs args)
        {
            ErrorPicture ep = (ErrorPicture)sender;
            ep.Disposed -= OnPictureDisposed;
            int idx = _errors.IndexOf(ep);
            if (idx < 0)
                return;
            // Example: with pictures [A, B, C] and _errIdx 2 pointing at C, disposing A removes
            // index 0 and lowers _errIdx to 1, still C.
            _errors.RemoveAt(idx);
            // Keep the stored index pointing at the same picture; if that picture was removed,
            // force the next comparison to see a change.
            if (idx < _errIdx)
                --_errIdx;
            else if (idx == _errIdx)
                _errIdx = -2;
            UpdateErrorState();
        }

        /// <summary>
        /// Scans in list order and records the first hit in _errIdx; calling it from outside also
        /// moves the index UpdateErrorState compares against.
        /// </summary>
        public bool GotErrors()
        {
            for (int i = 0; i < _errors.Count; ++i)
            {
                if (_errors[i].Message != null)
                {
                    _errIdx = i;
                    return true;
                }
            }
            _errIdx = -1;
            return false;
        }

        private void UpdateErrorState()
        {
            // Without subscribers _errIdx is not refreshed here.
            if (_errorNotification == null) /* Nobody is interested in the change */
                return;

            int oldIdx = _errIdx;
            GotErrors();
            ErrorPicture e = _errIdx >= 0 ? _errors[_errIdx] : null;
            string eMessage = e != null ? e.Message : null;
            // Only a change of which picture comes first raises the event; new text on the same
            // picture raises nothing.
            if (oldIdx != _errIdx)
            {
                _errorNotification(e, eMessage);
            }
        }
    }
}
