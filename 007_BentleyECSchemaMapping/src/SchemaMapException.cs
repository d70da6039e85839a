using System;
using System.Runtime.Serialization;
using Bentley.Exceptions;

// MappingDocument.cs imports this namespace; nothing of 007 lives in it.
namespace ECSchemaMapping { }

namespace Bentley.EC.SchemaMapping
{
    /// <summary>
    /// Thrown when a class map cannot be turned into SQL (no tables, no ID columns, a property
    /// without a column).
    /// </summary>
    [Serializable]
    public class SchemaMapException : EnvironmentalException
    {
        public SchemaMapException() { }
        public SchemaMapException(string message) : base(message) { }
        public SchemaMapException(string message, Exception innerException) : base(message, innerException) { }
        protected SchemaMapException(SerializationInfo info, StreamingContext context) : base(info, context) { }
    }
}
