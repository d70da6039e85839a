/*
 * Defines an exception for configuration that cannot be obtained, built on EnvironmentalException
 * with the usual constructors, so it can carry a message, an inner cause or serialized state.
 */
namespace Bentley.ECExchangeApplication.Controls
{
    using System;
    using System.Runtime.Serialization;
    using Bentley.Exceptions;

    [Serializable]
    public class ConfigurationNotAvailableException : EnvironmentalException
    {
        public ConfigurationNotAvailableException() : base() { }
        public ConfigurationNotAvailableException(String message) : base(message) { }
        public ConfigurationNotAvailableException(String message, Exception innerException) : base(message, innerException) { }
        /// <summary>
        /// The serialization runtime calls this constructor to rebuild the exception from
        /// SerializationInfo.
        /// </summary>
        protected ConfigurationNotAvailableException(SerializationInfo serializationInfo, StreamingContext streamingContext) : base(serializationInfo, streamingContext) { }
    }
}
