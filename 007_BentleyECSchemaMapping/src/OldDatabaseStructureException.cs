/*
 * Defines an exception type derived from EnvironmentalException whose constructors only forward to
 * the base class, so callers can raise and catch it as a distinct kind.
 */
using System;
using System.Runtime.Serialization;
using Bentley.Exceptions;

namespace Bentley.EC.SchemaMapping
{
    [Serializable]
    public class OldDatabaseStructureException : EnvironmentalException
    {
        public OldDatabaseStructureException()
            : base()
        {
        }

        public OldDatabaseStructureException(string message):
            base(message)
        {
        }

        public OldDatabaseStructureException(string message, Exception innerException) :
            base(message, innerException)
        {
        }
       
        /// <summary>
        /// Lets the [Serializable] exception be rebuilt when it is deserialized; it adds no state
        /// of its own.
        /// </summary>
        protected OldDatabaseStructureException(SerializationInfo serializationInfo, StreamingContext streamingContext)
            : base(serializationInfo, streamingContext)
        {
        }
    }
}
