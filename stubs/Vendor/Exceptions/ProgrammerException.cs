// Stand-in for the maker's Bentley.Exceptions library: the base of the exceptions caused by a fault
// of the program (a call made in a wrong state or with wrong arguments).
using System;
using System.Runtime.Serialization;

namespace Bentley.Exceptions
{
    [Serializable]
    public class ProgrammerException : Exception
    {
        public ProgrammerException() { }
        public ProgrammerException(string message) : base(message) { }
        public ProgrammerException(string message, Exception innerException) : base(message, innerException) { }
        protected ProgrammerException(SerializationInfo info, StreamingContext context) : base(info, context) { }
    }
}
