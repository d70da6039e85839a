using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Mail;
using System.Runtime.InteropServices;

namespace Bentley.Connect.Cloud.Interface
    {
    /// <summary>
    /// Provides the mechanisms to connect with the Personal Publishing Service
    /// </summary>
    /// <inheritdoc cref="ICloudServiceConnector"/>
    /// <remarks>
    /// The cloud clients using this connector will be able to perform the following tasks:
    /// Publish a file, invite a user to access the file, get file consumers, etc
    /// </remarks>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IPersonalPublishingConnector : ICloudServiceConnector, IDisposable
        {
        #region Methods

        /// <summary>
        /// Publishes a file to the cloud
        /// </summary>
        /// <param name="fullPath">The absolute path of the file</param>
        /// <returns>The unique identity of the new file created</returns>
        Guid PublishFile(string fullPath);

        /// <summary>
        /// Publishes a file to the cloud
        /// </summary>
        /// <param name="fullPath">The absolute path of the file</param>
        /// <param name="flags">The options to create the file with</param>
        /// <param name="projectGuid">The unique identity of the project that the file is associated with</param>
        /// <returns>The unique identity of the new file created</returns>
        Guid PublishFile(string fullPath, CreateFileFlags flags, Guid projectGuid);

        /// <summary>
        /// Publishes a file to the cloud
        /// </summary>
        /// <param name="fileName">File name of the file in cloud</param>
        /// <param name="fullPath">The absolute path of the file</param>
        /// <param name="fileDescription">Description of the file</param>
        /// <param name="flags">The options for creating the file. See<see cref="CreateFileFlags"/> for options</param>
        /// <param name="projectGuid">The unique identity of the project in which the file is</param>
        /// <returns>The unique identity of the new file created</returns>
        Guid PublishFile(string fileName, string fullPath, string fileDescription, CreateFileFlags flags, Guid projectGuid);

        /// <summary>
        /// Publishes a file to the cloud asynchronously
        /// </summary>
        /// <param name="fileName">File name of the file in cloud</param>
        /// <param name="fullPath">The absolute path of the file</param>
        /// <param name="fileDescription">Description of the file</param>
        /// <param name="flags">The options for creating the file. See<see cref="CreateFileFlags"/> for options</param>
        /// <param name="projectGuid">The unique identity of the project in which the file is</param>
        void PublishFileAsync(string fileName, string fullPath, string fileDescription, CreateFileFlags flags, Guid projectGuid);

        /// <summary>
        /// Deletes the specified file
        /// </summary>
        /// <param name="fileId">The unique identity of the file to be deleted</param>
        /// <returns>True if it succeeds. False if it fails.</returns>
        bool DeletePublishedFile(Guid fileId);

        /// <summary>
        /// Gets the stream of the specified file
        /// </summary>
        /// <param name="fileId">The unique identity of the file stream to be retrieved</param>
        /// <returns>The stream of the file</returns>
        Stream GetPublishedFileStream(Guid fileId);

        /// <summary>
        /// Sends an email invitation for the specified file
        /// </summary>
        /// <param name="fileId">The unique identity of the file to which the user will be granted access</param>
        /// <param name="emailAddress">The email address which the invitation will be sent to</param>
        /// <returns>True if it succeeds. False otherwise</returns>
        bool SendInvite(Guid fileId, MailAddress emailAddress);

        /// <summary>
        /// Registers the consumed file to the job queue of the cloud
        /// </summary>
        /// <param name="fileId">The unique identity of the file to which the user will be granted access</param>
        /// <param name="inviteId">The unique identity of the invite</param>
        /// <returns>True if it succeeds. False otherwise</returns>
        bool AcceptInvite(Guid fileId, Guid inviteId);

        /// <summary>
        /// Removes the user from the invitees list so that the user will not be able to access the file
        /// when the user goes to the cloud
        /// </summary>
        /// <param name="fileId">The unique identity of the file to which the user will be granted access</param>
        /// <param name="inviteId">The unique identity of the invite</param>
        /// <returns>True if it succeeds. False otherwise</returns>
        bool RemoveInvite(Guid fileId, Guid inviteId);

        /// <summary>
        /// Gets a list of the users that have been invited to access the specified file
        /// </summary>
        /// <param name="fileId">The unique identity of the file to which the user will be granted access</param>
        /// <returns>A list of users that have been invited to access the specified file</returns>
        List<IPersonalPublishingInvitee> GetInvitees(Guid fileId);

        /// <summary>
        /// Gets a list of the users that have consumed the specified file
        /// </summary>
        /// <param name="fileId">The unique identity of the file to which the user will be granted access</param>
        /// <returns>A list of the users that have consumed the specified file</returns>
        List<IPersonalPublishingFileConsumer> GetConsumers(Guid fileId);

        /// <summary>
        /// Removes the consumer from the list of users that have access to this file
        /// </summary>
        /// <param name="fileId">The unique identity of the file to which the user will be removed of access</param>
        /// <param name="userId">The unique identity of the user to be removed of access to the file</param>
        /// <returns>True if it succeeds. False otherwise</returns>
        bool RemoveFileAccess(Guid fileId, Guid userId);
        #endregion Methods

        }
    }
