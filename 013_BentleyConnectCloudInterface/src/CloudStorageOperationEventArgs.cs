using System;

namespace Bentley.Connect.Cloud.Interface
    {
    /// <summary>
    /// Declares the storage operation event arguments that are passed to event handlers
    /// </summary>
    public class CloudStorageOperationEventArgs : EventArgs
        {
        #region Properties

        /// <summary>
        /// Gets or sets the data associated with the completed storage operation.
        /// </summary>
        public string Data { get; set; }
        #endregion Properties
        }
    }
