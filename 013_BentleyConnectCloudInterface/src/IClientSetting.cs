namespace Bentley.Connect.Cloud.Interface
    {
    /// <summary>
    /// Declares a user settings stored in the cloud
    /// </summary>
    /// <example>
    /// Versioning, removal of duplicate files, etc
    /// </example>
    public interface IClientSetting
        {
        #region Properties

        /// <summary>
        /// Gets the name of the setting
        /// </summary>
        string Name { get; }

        /// <summary>
        /// Gets the value of the setting
        /// </summary>
        string Value { get; } 

        #endregion Properties
        }
    }
