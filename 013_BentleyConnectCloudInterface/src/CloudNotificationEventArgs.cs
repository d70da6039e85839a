using System;

namespace Bentley.Connect.Cloud.Interface
    {
    /// <summary>
    /// Declares the cloud notification event arguments that are passed to event handlers
    /// </summary>
    public class CloudNotificationEventArgs : EventArgs
        {
        #region Properties

        /// <summary>
        /// Gets the title of the cloud notification
        /// </summary>
        public string Title { get; internal set; }

        /// <summary>
        /// Gets the message of the cloud notification
        /// </summary>
        public string Message { get; internal set; }
        #endregion Properties

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="CloudNotificationEventArgs"/> class with specified title and
        /// message. 
        /// </summary>
        /// <param name="title">The title of the notification</param>
        /// <param name="message">The message of the notification</param>
        public CloudNotificationEventArgs(string title, string message)
            {
            // The setters are internal, so code outside this assembly can read the title and
            // message but never change them after construction.
            Title = title;
            // Neither value is checked, so a null title or message is stored as given and reaches
            // every handler unchanged.
            Message = message;
            }
        #endregion Constructor
        }
    }
