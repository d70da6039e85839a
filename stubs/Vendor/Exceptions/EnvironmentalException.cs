// Stand-in for the maker's Bentley.Exceptions library: the base of the exceptions caused by the
// environment (files, databases, configuration) rather than by the program.
using System;
using System.Runtime.Serialization;

namespace Bentley.Exceptions
{
    [Serializable]
    public class EnvironmentalException : Exception
    {
        public EnvironmentalException() { }
        public EnvironmentalException(string message) : base(message) { }
        public EnvironmentalException(string message, Exception innerException) : base(message, innerException) { }
        protected EnvironmentalException(SerializationInfo info, StreamingContext context) : base(info, context) { }
    }
}
