using System;
using System.Runtime.Serialization;
using Bentley.Exceptions;

namespace Bentley.EC.SQLAdapter
{
    /// <summary>A class, mapping or statement that the provider cannot turn into SQL, or SQL that failed.</summary>
    [Serializable]
    public class SQLPersistenceProviderException : ProgrammerException
    {
        public SQLPersistenceProviderException() { }
        public SQLPersistenceProviderException(string message) : base(message) { }
        public SQLPersistenceProviderException(string message, Exception innerException) : base(message, innerException) { }
        protected SQLPersistenceProviderException(SerializationInfo info, StreamingContext context) : base(info, context) { }
    }

    /// <summary>A commit statement that changed no row (the instance is not there, or the key matched nothing).</summary>
    [Serializable]
    public class UnexpectedNumberOfRowsAffectedException : SQLPersistenceProviderException
    {
        public UnexpectedNumberOfRowsAffectedException(string message, int rowsAffected) : base(message) { }

        protected UnexpectedNumberOfRowsAffectedException(SerializationInfo info, StreamingContext context) : base(info, context) { }
    }
}
