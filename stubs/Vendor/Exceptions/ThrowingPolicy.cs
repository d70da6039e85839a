// Stand-in for the maker's Bentley.Exceptions library: the throwing policy hands back the exception it is given.
using System;

namespace Bentley.Exceptions
{
    public static class ThrowingPolicy
    {
        public static T Apply<T>(T exception) where T : Exception
        {
            return exception;
        }
    }
}
