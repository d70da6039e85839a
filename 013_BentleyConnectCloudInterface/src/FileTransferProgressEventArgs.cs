using System;

namespace Bentley.Connect.Cloud.Interface
    {
    /// <summary>
    /// Declares file transfer progress property that are passed to event handlers 
    /// </summary>
    public class FileTransferProgressEventArgs : EventArgs
        {
        #region Properties

        /// <summary>
        /// Gets or sets the percentage of file transfer that has been completed
        /// </summary>
        public int ProgressPercentage { get; set; } 

        #endregion Properties
        }
    }
