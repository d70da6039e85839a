using System.Runtime.InteropServices;

namespace Bentley.Connect.Cloud.Interface
    {
    /// <summary>
    /// Information about a cloud folder used in the <see cref="IProjectShareConnector"/>
    /// </summary>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IProjectShareFolderInfo
        {
        #region Properties

        /// <summary>
        /// Gets the name of the cloud folder
        /// </summary>
        string Name { get; set; }

        /// <summary>
        /// Gets the unique identity of the storage
        /// </summary>
        string InstanceId { get; }

        /// <summary>
        /// Gets the name of the folder
        /// </summary>
        string FolderName { get; }

        /// <summary>
        /// Gets the author of the folder
        /// </summary>
        string CreatedBy { get; }

        /// <summary>
        /// Gets the path to the folder
        /// </summary>
        string Path { get; }

        /// <summary>
        /// Gets the content type of the folder
        /// </summary>
        string ContentType { get; }

        /// <summary>
        /// Gets the time when the folder was created
        /// </summary>
        string CreatedTimeStamp { get; }

        /// <summary>
        /// Gets the modifier of the folder
        /// </summary>
        string ModifiedBy { get; }

        /// <summary>
        /// Gets the time when the folder was last modified
        /// </summary>
        string ModifiedTimeStamp { get; }

        /// <summary>
        /// Gets a flag indicating whether the folder is root or not
        /// </summary>
        bool RootFolder { get; }

        /// <summary>
        /// Gets the size of the folder
        /// </summary>
        string Size { get; }

        /// <summary>
        /// Gets the description of the folder
        /// </summary>
        string Description { get; }

        /// <summary>
        /// Gets a flag indicationg whether it is automatically published to the project share or not
        /// </summary>
        string IsAutomatedPublishingFolder { get; }

        /// <summary>
        /// Gets the unique identity of the parent folder
        /// </summary>
        string ParentRelationshipId { get; }

        /// <summary>
        /// Gets or sets a flag indicating whether the cloud folder has been deleted or not
        /// 0 - Active Folder
        /// 1 - Deleted Folder (in recycle bin)
        /// 2 - Folder no longer exists
        /// </summary>
        int Deleted { get; set; }
        #endregion Properties
        }
    }
