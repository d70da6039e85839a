using System;
using System.Runtime.InteropServices;

namespace Bentley.Connect.Cloud.Interface
    {
    /// <summary>
    /// Information about a cloud file used in the <see cref="IPersonalPublishingConnector"/>
    /// </summary>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IPersonalPublishingFileInfo
        {
        #region Properties

        /// <summary>
        /// Gets the unique identity of the file
        /// </summary>
        Guid Id { get; }

        /// <summary>
        /// Gets the name of the file
        /// </summary>
        string Name { get; }

        /// <summary>
        /// Gets the description of the file
        /// </summary>
        string Description { get; }

        /// <summary>
        /// Gets the unique identity of the project that the file is associated with
        /// </summary>
        Guid ProjectId { get; }

        /// <summary>
        /// Gets the number of invites that have been sent for this file
        /// </summary>
        int InviteCount { get; }

        /// <summary>
        /// Gets the number of users that have access to this file
        /// </summary>
        int ConsumerCount { get; }

        /// <summary>
        /// Gets the size of the file in bytes
        /// </summary>
        long Size { get; }

        /// <summary>
        /// Gets the time when the file was created
        /// </summary>
        DateTime DateCreated { get; }

        /// <summary>
        /// Gets the time when the file was last updated
        /// </summary>
        DateTime DateLastModified { get; } 
        #endregion Properties
        }
    }
