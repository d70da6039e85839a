using System;

namespace Bentley.Connect.Cloud.Interface
    {
    /// <summary>
    /// Flags used for creating a file in the cloud service
    /// </summary>
    /// <example>
    /// If OVERWRITE_IF_EXISTS is specified, if the file already exists, then it will be overwritten.
    /// Otherwise, the operation will not proceed if the file already exists.
    /// </example>
    /// <seealso cref="IPersonalPublishingConnector"/>
    public enum CreateFileFlags : ulong
        {
        /// <summary>
        /// No options set; creation will not proceed when the file already exists.
        /// </summary>
        NONE = 0,
        /// <summary>
        /// A single bit, so values can be combined as flags; the enum has a ulong base type,
        /// leaving 64 bits for options.
        /// </summary>
        OVERWRITE_IF_EXISTS = 1
        }
    }
