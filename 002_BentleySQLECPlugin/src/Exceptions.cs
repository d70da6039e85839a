/*
 * Defines three serializable exception types: one for query engine failures, one for where clause
 * expressions that cannot be converted, and one for SQL instance conversion failures. Each has the
 * usual exception constructor set, including a protected constructor that rebuilds the exception
 * from SerializationInfo. The where clause exception derives from ProgrammerException and adds
 * constructors that put the offending expression into a localized message.
 */
using System;
using System.Runtime.Serialization;
using System.Globalization;
using Bentley.Exceptions;

namespace Bentley.SQLECPlugin
    {
    //**************************************************************
    //          QueryEngine Exceptions
    //**************************************************************
    [Serializable]
    public class QueryEngineException : Exception 
        {    
        public QueryEngineException(string message) : base(message) { }
        public QueryEngineException() { }
        public QueryEngineException(string message, Exception innerException) : base(message, innerException) { }
        /// <summary>
        /// Rebuilds a serialized instance by handing SerializationInfo to the base class; no extra
        /// fields are stored.
        /// </summary>
        protected QueryEngineException(SerializationInfo serializationInfo, StreamingContext streamingContext) : base(serializationInfo, streamingContext) { }
        }
    
    // ********************************************************************
    // Unsupported where clause expression exception
    // ********************************************************************
    [Serializable]
    public class UnsupportedWhereClauseExpressionException : ProgrammerException 
        {
        /// <summary>
        /// Formats with the invariant culture so the value's text does not vary with the current
        /// thread culture; the value fills placeholder 0.
        /// </summary>
        public UnsupportedWhereClauseExpressionException (object value) : base (String.Format(CultureInfo.InvariantCulture, LocalizedStrings.ConvertingOfThisExpressionIsNotSupported0, value))
            {
            }
                
        /// <summary>
        /// The value fills placeholder 0 and the description fills placeholder 1 of the second
        /// template.
        /// </summary>
        public UnsupportedWhereClauseExpressionException (object value, string description) : base (String.Format(CultureInfo.InvariantCulture, LocalizedStrings.ConvertingOfThisExpressionIsNotSupported0Reason1, value, description))
            {
            }

        /// <summary>
        /// A string argument binds to this overload rather than the object one, so a string is used
        /// as the raw message and is not put into the template.
        /// </summary>
        public UnsupportedWhereClauseExpressionException(string message) : base(message) { }
        public UnsupportedWhereClauseExpressionException() { }
        public UnsupportedWhereClauseExpressionException(string message, Exception innerException) : base(message, innerException) { }
        protected UnsupportedWhereClauseExpressionException(SerializationInfo serializationInfo, StreamingContext streamingContext) : base(serializationInfo, streamingContext) { }
        }
    /// <summary>
    /// SQL Instance Converter Exception
    /// </summary>
    [Serializable]
    public class SQLInstanceConverterException : Exception 
        {    
        public SQLInstanceConverterException(string message) : base(message) { }
        public SQLInstanceConverterException() { }
        public SQLInstanceConverterException(string message, Exception innerException) : base(message, innerException) { }
        protected SQLInstanceConverterException(SerializationInfo serializationInfo, StreamingContext streamingContext) : base(serializationInfo, streamingContext) { }
        }
    }
