namespace Bentley.Connect.Cloud.Interface
    {
    /// <summary>
    /// Type of the repository.
    /// </summary>
    /// <remarks>
    /// 0 Personal share
    /// 1 Project Share
    /// 2-n Future cloud storages
    /// </remarks>

    public enum RepositoryType
        {
        /// <summary>
        /// Zero; the numeric values follow declaration order, so inserting a member earlier would
        /// shift every stored or exchanged value.
        /// </summary>
        PersonalShare,
        /// <summary>
        /// One.
        /// </summary>
        ProjectShare,
        /// <summary>
        /// Two; further storage kinds are meant to take this value and above.
        /// </summary>
        Future
        }
    }
