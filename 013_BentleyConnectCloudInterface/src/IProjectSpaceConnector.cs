using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Bentley.Connect.Cloud.Interface
    {
    /// <summary>
    /// Provides the mechanisms to connect with the Project Space Services
    /// </summary>
    /// <inheritdoc cref="ICloudServiceConnector"/>
    /// <remarks>
    /// The cloud clients using this connector will be able to perform the following tasks:
    /// Register and unregister projects, find projects, get project properties,
    /// add or remove a project from the list of favorite projects, etc
    /// </remarks>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IProjectSpaceConnector : ICloudServiceConnector, IDisposable
        {
        #region Methods

        /// <summary>
        /// Registers a project in the cloud
        /// </summary>
        /// <param name="number">Unique, user defined string, used to identify the project. Cannot be empty for Project Wise backed contexts</param>
        /// <param name="name">Name of the file</param>
        /// <param name="location">Location</param>
        /// <param name="latitude">Latitudinal measure at the location</param>
        /// <param name="longitude">Longitudinal measure at the location</param>
        /// <param name="industryId">Industry Id that corresponds to the photograph</param>
        /// <param name="assetId">Asset type Id the project is associated with</param>
        string RegisterProject(
                        string number,
                        string name,
                        string location,
                        double latitude,
                        double longitude,
                        int industryId,
                        int assetId
                        );

        /// <summary>
        /// Deregisters the specified project in cloud
        /// </summary>
        /// <param name="projectGuid">The unique identity of the project to unregister</param>
        void UnregisterProject(string projectGuid);

        /// <summary>
        /// Gets a project based on the project id
        /// </summary>
        /// <param name="id">The unqiue identity of the project</param>
        /// <returns>The project matching the project id</returns>
        IWSGProjectInfo GetProject(string id);

        /// <summary>
        /// Gets a list of all the projects that contain a name that matches the string name
        /// </summary>
        /// <param name="name">The name of the project</param>
        /// <returns> A list of all the projects that contain a name that matches the string name</returns>
        List<IWSGProjectInfo> FindProject(string name);

        /// <summary>
        /// Gets a flag indicating whether a project with the same name exists or not
        /// </summary>
        /// <param name="name">The name of the project to search</param>
        /// <returns>True if project already exists, False otherwise</returns>
        bool ProjectExists(string name);

        /// <summary>
        /// Gets all the projects
        /// </summary>
        /// <returns></returns>
        List<IWSGProjectInfo> GetProjects();

        /// <summary>
        /// Returns a dictionary of project property names keyed by string.
        /// </summary>
        Dictionary<string, string> GetProjectPropertyNames();

        /// <summary>
        /// Returns the property values of one project as string pairs, keyed the same way as the
        /// names from GetProjectPropertyNames.
        /// </summary>
        Dictionary<string, string> GetProjectProperties(string projectId);

        /// <summary>
        /// Marks the project as a favorite for the current user; this is reflected in IsFavorite.
        /// </summary>
        void AddProjectToFavorite(string projectId);

        /// <summary>
        /// Reverses AddProjectToFavorite for the given project.
        /// </summary>
        void RemoveProjectFromFavorite(string projectId);

        /// <summary>
        /// Records the project in the most recently used list; the name is passed along with the
        /// identity.
        /// </summary>
        void AddProjectToMRU(string projectId, string projectName);

        #endregion Methods
        }
    }
