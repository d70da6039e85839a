using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Bentley.Connect.Cloud.Interface
    {
    /// <summary>
    /// Information about a cloud file used in the <see cref="IProjectShareConnector"/>
    /// </summary>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IProjectShareFileInfo
        {
        #region Properties

        /// <summary>
        /// Gets the name of the cloud file
        /// </summary>
        string Name { get; set; }

        /// <summary>
        /// Gets the unique identity of the storage
        /// </summary>
        string InstanceId { get; }

        /// <summary>
        /// Gets the author of the file
        /// </summary>
        string CreatedBy { get; }

        /// <summary>
        /// Gets the path to the file
        /// </summary>
        string Path { get; }

        /// <summary>
        /// Gets the content type of the file
        /// </summary>
        string ContentType { get; }

        /// <summary>
        /// Gets the time when the file was first uploaded
        /// </summary>
        string CreatedTimeStamp { get; }

        /// <summary>
        /// Gets the modifier of the file
        /// </summary>
        string ModifiedBy { get; }

        /// <summary>
        /// Gets the time when the file was last uploaded
        /// </summary>
        string ModifiedTimeStamp { get; }

        /// <summary>
        /// Gets the size of the file in bytes
        /// </summary>
        string Size { get; }

        /// <summary>
        /// Gets the description of the file
        /// </summary>
        string Description { get; }

        /// <summary>
        /// Gets the url to access the file
        /// </summary>
        string AccessUrl { get; }

        /// <summary>
        /// Gets the alternative name of the file
        /// </summary>
        string Alias { get; }

        /// <summary>
        /// Gets the blob container name
        /// </summary>
        string ContainerName { get; }

        /// <summary>
        /// Gets a flag indicating whether the file exists or not
        /// </summary>
        bool FileExists { get; }

        /// <summary>
        /// Gets the file name of the cloud file
        /// </summary>
        string FileName { get; }

        /// <summary>
        /// Gets the custom properties of the cloud file
        /// </summary>
        List<ICustomProperty> CustomProperties { get; set; }

        /// <summary>
        /// Gets a flag indicating whether it is a root file or not
        /// </summary>
        bool RootFile { get; }

        /// <summary>
        /// Gets the unique identity of the parent file
        /// </summary>
        string ParentRelationshipId { get; }

        /// <summary>
        /// Gets or sets a flag indicating whether the cloud file has been deleted or not
        /// 0 - Active File
        /// 1 - Deleted File (in recycle bin)
        /// 2 - File no longer exists
        /// </summary>
        int Deleted { get; set; }

        /// <summary>
        /// Gets or sets a flag indicating whether the cloud file has been locked or not
        /// </summary>
        bool Locked { get; set; }
        #endregion Properties
        }
    }
