namespace Bentley.Connect.Cloud.Interface
    {
    /// <summary>
    /// Indicates the type of the file transfer
    /// </summary>
    public enum TransferTypeEnum
        {
        /// <summary>
        /// Download file from cloud to local machine
        /// </summary>
        Download,
        /// <summary>
        /// Upload file from local machine to cloud
        /// </summary>
        Upload
        }
    }
