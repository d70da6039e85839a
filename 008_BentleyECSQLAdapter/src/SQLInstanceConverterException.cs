using System;

using System.Data.SqlClient;
using System.Runtime.Serialization;
using System.Security.Permissions;
using Bentley.Exceptions;

namespace Bentley.EC.SQLAdapter
    {
    /// <summary>
    /// Exception thrown when a problem is detected while converting instances for SQL.
    /// </summary>
    [Serializable]
    public class SQLInstanceConverterException : ProgrammerException
        {
        /// <summary>
        /// Each constructor only forwards to ProgrammerException; this type adds no fields, so
        /// deserialization needs nothing beyond the base.
        /// </summary>
        public SQLInstanceConverterException (string message) : base (message) { }
        public SQLInstanceConverterException () : base () { }
        /// <summary>
        /// Keeps the underlying failure, such as a SqlException, as InnerException.
        /// </summary>
        public SQLInstanceConverterException (string message, Exception innerException) : base (message, innerException) { }
        /// <summary>
        /// Deserialization constructor
        /// </summary>
        protected SQLInstanceConverterException (SerializationInfo serializationInfo, StreamingContext streamingContext) : base (serializationInfo, streamingContext) { }
        }
    }
