using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;

namespace Bentley.Connect.Cloud.Interface
    {
    /// <summary>
    /// Provides the mechanisms to connect with the Project Share Service
    /// </summary>
    /// <inheritdoc cref="ICloudServiceConnector"/>
    /// <remarks>
    /// The cloud clients using this connector will be able to perform the following tasks:
    /// Create root directory, create subfolder inside it, create a file in a specific folder,
    /// delete files or folders, move files or folders, update files or folders, get file and
    /// folder list, etc
    /// </remarks>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IProjectShareConnector : ICloudServiceConnector, IDisposable
        {
        #region Methods

        /// <summary>
        /// Creates a root directory in the project share
        /// </summary>
        /// <param name="projectGuid">The unique identity of the project</param>
        /// <returns>True if succeeds. False otherwise</returns>
        bool CreateShareRootFolder(string projectGuid);

        /// <summary>
        /// Creates a subfolder inside the parent folder in the project share
        /// </summary>
        /// <param name="name">Name of file in share</param>
        /// <param name="parentId">The unique identity of the parent folder</param>
        /// <returns>The unique identity of the new folder</returns>
        string CreateShareFolder(string name, string parentId);

        /// <summary>
        /// Creates a file in a specified folder in the project share
        /// </summary>
        /// <param name="fileName">Name of file in share</param>
        /// <param name="filePath">Path to the file</param>
        /// <param name="userName">The user name used to determine the context (Project Name) for the local file so
        /// that it can be uploaded</param>
        /// <param name="parentId">The unique identity of the parent folder</param>
        /// <returns>The unique identity of the new file</returns>
        string CreateShareFile(string fileName, string filePath, string userName, string parentId);

        /// <summary>
        /// Creates a copy of the specified folder in the designated location
        /// </summary>
        /// <param name="folderId">The unique identity of the folder to be copied</param>
        /// <param name="projectId">The unique identity of the project that the file is associated with</param>
        /// <returns>True if succeeds. False otherwise</returns>
        bool CreateSyncFolder(string folderId, string projectId);

        /// <summary>
        /// Deletes the folder in the project share
        /// </summary>
        /// <param name="folderId">The unique identity of the folder to be deleted</param>
        /// <param name="userInstanceId">The instance ID for the user</param>
        /// <param name="projectId">The unique identity of the project in which the file is</param>
        /// <returns>True if it succeeds. False otherwise</returns>
        bool DeleteSyncFolder(string folderId, string userInstanceId, string projectId);

        /// <summary>
        /// Deletes the folder in the project share
        /// </summary>
        /// <param name="instanceId">The unique identity of the folder to be deleted</param>
        /// <returns>True if it succeeds. False otherwise</returns>
        bool DeleteShareFolder(string instanceId);

        /// <summary>
        /// Deletes the file in the project share
        /// </summary>
        /// <param name="instanceId">The unique identity of the file to be deleted</param>
        /// <returns>True if it succeeds. False otherwise</returns>
        bool DeleteShareFile(string instanceId);

        /// <summary>
        /// Updates the folder in the project share
        /// </summary>
        /// <param name="folderId">The unique identity of the folder to be updated</param>
        /// <param name="folderName">The name of the folder in share</param>
        /// <param name="description">The description of the folder to be updated</param>
        /// <returns>True if it succeeds. False otherwise</returns>
        bool UpdateShareFolder(string folderId, string folderName, string description);

        /// <summary>
        /// Updates the file in the project share
        /// </summary>
        /// <param name="fileId">The unique identity of the file to be updated</param>
        /// <param name="fileName">The name of the file in share</param>
        /// <param name="description">The description of the file to be updated</param>
        /// <returns>True if it succeeds. False otherwise</returns>
        bool UpdateShareFile(string fileId, string fileName, string description);

        /// <summary>
        /// Checks the root directory in the project share if it exists
        /// </summary>
        /// <param name="projectGuid">The unique identity of the project</param>
        /// <returns>True if exists. False otherwise</returns>
        bool DoesShareRootFolderExist(string projectGuid);

        /// <summary>
        /// Gets a list of folders in a path in project share
        /// </summary>
        /// <param name="instanceId">The unique identity of the parent folder</param>
        /// <returns>A list of folders</returns>
        List<IProjectShareFolderInfo> GetFolders(string instanceId);

        /// <summary>
        /// Gets a list of files in a path in project share
        /// </summary>
        /// <param name="instanceId">The unique identity of the parent folder</param>
        /// <returns>A list of files</returns>
        List<IProjectShareFileInfo> GetFiles(string instanceId);

        /// <summary>
        /// Gets a list of recently used files from the project
        /// </summary>
        /// <param name="userId">The unique identity of the user</param>
        /// <returns>A list of recently used files</returns>
        List<IProjectShareFileInfo> GetMRUFiles(string userId);

        /// <summary>
        /// Moves the folder to the specified folder location within the share
        /// </summary>
        /// <param name="folderId">The unique identity of the folder to be moved</param>
        /// <param name="parentFolderId">The unique identity of the target folder</param>
        /// <returns>True if it succeeds. False otherwise</returns>
        bool MoveShareFolder(string folderId, string parentFolderId);

        /// <summary>
        /// Moves the folder to the specified folder location within the share
        /// </summary>
        /// <param name="folderId">The unique identity of the folder to be moved</param>
        /// <param name="projectGuid">The unique identity of the project that the file is associated with</param>
        /// <param name="parentFolderId">The unique identity of the target folder</param>
        /// <returns>True if it succeeds. False otherwise</returns>
        bool MoveShareFolder(string folderId, string projectGuid, string parentFolderId);

        /// <summary>
        /// Moves the file to the specified folder location within the share
        /// </summary>
        /// <param name="fileId">The unique identity of the file to be moved</param>
        /// <param name="parentFolderId">The unique identity of the target folder</param>
        /// <returns>True if it succeeds. False otherwise</returns>
        bool MoveShareFile(string fileId, string parentFolderId);

        /// <summary>
        /// Moves the file to the specified folder location within the share
        /// </summary>
        /// <param name="fileId">The unique identity of the file to be moved</param>
        /// <param name="projectGuid">The unique identity of the project that the file is associated with</param>
        /// <param name="parentFolderId">The unique identity of the target folder</param>
        /// <returns>True if it succeeds. False otherwise</returns>
        bool MoveShareFile(string fileId, string projectGuid, string parentFolderId);

        /// <summary>
        /// Moves the folder to the recycle bin ready for permanent deletion
        /// </summary>
        /// <param name="folderId">The unique identity of the folder</param>
        /// <returns>True if it succeeds. False otherwise</returns>
        bool MoveShareFolderToRecycleBin(string folderId);

        /// <summary>
        /// Moves the folder to the recycle bin ready for permanent deletion
        /// </summary>
        /// <param name="folderId">The unique identity of the folder</param>
        /// <param name="projectGuid">The unique identity of the project that the file is associated with</param>
        /// <returns>True if it succeeds. False otherwise</returns>
        bool MoveShareFolderToRecycleBin(string folderId, string projectGuid);

        /// <summary>
        /// Moves the file to the recycle bin ready for permanent deletion
        /// </summary>
        /// <param name="fileId">The unique identity of the file</param>
        /// <returns>True if it succeeds. False otherwise</returns>
        bool MoveShareFileToRecycleBin(string fileId);

        /// <summary>
        /// Moves the file to the recycle bin ready for permanent deletion
        /// </summary>
        /// <param name="fileId">The unique identity of the file</param>
        /// <param name="projectGuid">The unique identity of the project that the file is associated with</param>
        /// <returns>True if it succeeds. False otherwise</returns>
        bool MoveShareFileToRecycleBin(string fileId, string projectGuid);

        /// <summary>
        /// Restores the folder previously deleted to its original location in the project share
        /// </summary>
        /// <param name="folderId">The unique identity of the folder</param>
        /// <returns>True if it succeeds. False otherwise</returns>
        bool RestoreShareFolder(string folderId);

        /// <summary>
        /// Restores the folder previously deleted to its original location in the project share
        /// </summary>
        /// <param name="folderId">The unique identity of the folder</param>
        /// <param name="projectGuid">The unique identity of the project</param>
        /// <returns>True if it succeeds. False otherwise</returns>
        bool RestoreShareFolder(string folderId, string projectGuid);

        /// <summary>
        /// Restores the file previously deleted to its original location in the project share
        /// </summary>
        /// <param name="fileId">The unique identity of the file</param>
        /// <returns>True if it succeeds. False otherwise</returns>
        bool RestoreShareFile(string fileId);

        /// <summary>
        /// Restores the file previously deleted to its original location in the project share
        /// </summary>
        /// <param name="fileId">The unique identity of the file</param>
        /// <param name="projectGuid">The unique identity of the project</param>
        /// <returns>True if it succeeds. False otherwise</returns>
        bool RestoreShareFile(string fileId, string projectGuid);

        /// <summary>
        /// Gets a list of projects that have been copied to the local machine
        /// </summary>
        /// <returns>A list of projects that have been copied to the local machine</returns>
        List<string> GetSyncProjects();

        /// <summary>
        /// Gets a flag indicating whether the member association has Project Share initialized or not
        /// </summary>
        /// <returns>True if Project Share is initialized. False otherwise</returns>
        bool IsProjectShareEnabledForOrganization();

        /// <summary>
        /// Gets a flag indicating whether the specified project has Project Share initialized or not
        /// </summary>
        /// <param name="project">The unique identity of the project</param>
        /// <returns>True if Project Share is initialized. False otherwise</returns>
        bool IsProjectShareEnabledForProject(string project);

        /// <summary>
        /// Same as the two-argument overload but scoped to the given project; returns the identity
        /// of the new folder.
        /// </summary>
        string CreateShareFolder(string name, string parentId, string projectGuid);

        /// <summary>
        /// Unlike the four-argument overload, this takes the project identity instead of a user
        /// name, and the parameter order differs: the project comes before the file path. Swapping
        /// string arguments here is not caught by the compiler.
        /// </summary>
        string CreateShareFile(string fileName, string projectGuid, string filePath, string parentId, List<ICustomProperty> fileCustomProperties);

        /// <summary>
        /// Project-scoped form of GetFiles; instanceId is the parent folder whose files are listed.
        /// </summary>
        List<IProjectShareFileInfo> GetFiles(string instanceId, string projectGuid);

        /// <summary>
        /// Project-scoped form of GetFolders; instanceId is the parent folder whose subfolders are
        /// listed.
        /// </summary>
        List<IProjectShareFolderInfo> GetFolders(string instanceId, string projectGuid);

        /// <summary>
        /// The project identity comes second here, before the new name, unlike the three-argument
        /// overload.
        /// </summary>
        bool UpdateShareFolder(string folderId, string projectGuid, string folderName, string description);

        /// <summary>
        /// Also replaces custom properties; entries whose IsDeleted is true request removal of that
        /// property.
        /// </summary>
        bool UpdateShareFile(string fileId, string projectGuid, string fileName, string description, List<ICustomProperty> fileCustomProperties, bool EnableAdHocChangeset);

        // Delete calls with projectGUID and InstanceId
        bool DeleteShareFolder(string instanceId, string projectGuid);

        /// <summary>
        /// Project-scoped delete of a file; returns true if it succeeds, false otherwise.
        /// </summary>
        bool DeleteShareFile(string instanceId, string projectGuid);

        /// <summary>
        /// Lists files of the project that sit in the recycle bin, the state a Deleted value of one
        /// describes.
        /// </summary>
        List<IProjectShareFileInfo> GetRecycleBinFiles(string projectGuid);

        /// <summary>
        /// Lists folders of the project that sit in the recycle bin, the state a Deleted value of
        /// one describes.
        /// </summary>
        List<IProjectShareFolderInfo> GetRecycleBinFolders(string projectGuid);

        /// <summary>
        /// Searches for toplevel project share Folders matching the provide search criteria, only the sub folders are considered.
        /// is provided, all sub folders are considered.
        /// </summary>
        /// <param name="path">The projectPath or give null for all toplevel project share folder.</param>
        /// <param name="searchString">Folder to find. </param>
        /// <param name="projectGuid">The guid if the import project from CM</param> 
        /// <returns>A list of Folders</returns>
        List<IProjectShareFolderInfo> SearchFolders(string projectGuid, string path, string searchString);

        /// <summary>
        /// Searches for toplevel project share Folders matching the provide search criteria, only the sub folders are considered.
        /// is provided, all sub folders are considered.
        /// modifiedTime is not null, only folders modified after the given time will be returned.
        /// </summary>
        /// <param name="path">The projectPath or give null for all toplevel project share folder.</param>
        /// <param name="modifiedTime">Date time</param>
        /// <param name="projectGuid">The guid if the import project from CM</param>
        /// <returns>A list of Folders</returns>
        List<IProjectShareFolderInfo> SearchFolders(string projectGuid, string path, DateTime? modifiedTime = null);

        /// <summary>
        /// Searches for toplevel project share Files matching the provide search criteria, only the sub folders are considered.
        /// is provided, all sub folders and Files are considered.
        /// </summary>
        /// <param name="path">The projectPath or give null for all toplevel project share folder and files.</param>
        /// <param name="searchString">File name to find. </param>
        /// <param name="projectGuid">The guid if the import project from CM</param>
        /// <returns>A list of Files</returns>
        List<IProjectShareFileInfo> SearchFiles(string projectGuid, string path, string searchString, string contentType);

        /// <summary>
        /// Searches for toplevel project share Files matching the provide search criteria, only the sub folders are considered.
        /// is provided, all sub folders and Files are considered.
        /// modifiedTime is not null, only folders modified after the given time will be returned.
        /// </summary>
        /// <param name="path">The projectPath or give null for all toplevel project share folder and files.</param>
        /// <param name="modifiedTime">Date time</param>
        /// <param name="projectGuid">The guid if the import project from CM</param>
        /// <returns>A list of Files</returns>
        List<IProjectShareFileInfo> SearchFiles(string projectGuid, string path, DateTime? modifiedTime = null);

        /// <summary>
        /// Returns an identity straight away instead of waiting for the upload; completion is
        /// reported through FileCreateComplete.
        /// </summary>
        Guid CreateShareFileAsync(string fileName, string projectGuid, string filePath, string parentId, List<ICustomProperty> fileCustomProperties);

        /// <summary>
        /// The project identity comes first here, the reverse of the other project-scoped calls
        /// that take the item identity first.
        /// </summary>
        bool LockShareFile(string projectId, string FileId);

        /// <summary>
        /// Takes the same argument order as LockShareFile: project first, then file.
        /// </summary>
        bool UnlockShareFile(string projectId, string FileId);

        /// <summary>
        /// Raised when a file started by CreateShareFileAsync has finished; the event arguments
        /// carry the related data as a string.
        /// </summary>
        event EventHandler<CloudStorageOperationEventArgs> FileCreateComplete;
        #endregion Methods
        }
    }
