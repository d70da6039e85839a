using System.Runtime.InteropServices;

namespace Bentley.Connect.Cloud.Interface
    {
    /// <summary>
    /// Information associated with a project
    /// </summary>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IWSGProjectInfo
        {
        #region Properties

        /// <summary>
        /// Gets the name of the project
        /// </summary>
        string Name { get; }

        /// <summary>
        /// Gets the unique identity of the project
        /// </summary>
        string Id { get; }

        /// <summary>
        /// Gets the description of the project
        /// </summary>
        string Description { get; }

        /// <summary>
        /// Gets the active state of the project
        /// </summary>
        string Active { get; }

        /// <summary>
        /// Gets the asset type of the project
        /// </summary>
        string AssetType { get; }

        /// <summary>
        /// Gets the industry of the project
        /// </summary>
        string Industry { get; }

        /// <summary>
        /// Gets the time when the project was last modified
        /// </summary>
        string LastModified { get; }

        /// <summary>
        /// Gets the location name of the project
        /// </summary>
        string Location { get; }

        /// <summary>
        /// Gets the unique sequence Id of the project
        /// </summary>
        string Number { get; }

        /// <summary>
        /// Gets the time when the project was registered with the cloud
        /// </summary>
        string RegisteredDate { get; }

        /// <summary>
        /// Gets the status of the project
        /// </summary>
        string Status { get; }

        /// <summary>
        /// Gets a flag indicating whether the project is associated with ProjectWise or not
        /// </summary>
        bool eBBacked { get; }

        /// <summary>
        /// Gets the asset type Id where the project was created for
        /// </summary>
        int AssetTypeId { get; }

        /// <summary>
        /// Gets the industrial Id where the project was created for
        /// </summary>
        int IndustryId { get; }

        /// <summary>
        /// Gets the latitudinal measure at the location
        /// </summary>
        double Latitude { get; }

        /// <summary>
        /// Gets the longitudinal measure at the location
        /// </summary>
        double Longitude { get; }

        /// <summary>
        /// Gets a flag indicating whether the location is using the latitude and longitude or the location string
        /// </summary>
        /// <remarks>
        /// True if Location data uses the latitude &amp; longitude
        /// False if Location data uses the string Location
        /// </remarks>
        bool LocationIsUsingLatLong { get; }

        /// <summary>
        /// True when the project is in the user's favorite list.
        /// </summary>
        bool IsFavorite { get; }

        /// <summary>
        /// True when the project is in the user's most recently used list.
        /// </summary>
        bool IsMRU { get; }

        /// <summary>
        /// Country code of the project location, held as a string.
        /// </summary>
        string CountryCode { get; }
        #endregion Properties
        }
    }
