using System.Data.Common;

namespace Bentley.EC.DBStructure
{
#region IConnectionStringBuilderWrapper interface

    /// <summary>
    /// An interface for getting the DbConnectionStringBuilder underlying
    /// the a ConnectionStringBuilderWrapper instance.
    /// </summary>
    /// <remarks>
    /// This allows passing a wrapped DbConnectionStringBuilder to
    /// a function expecting a DbConnectionStringBuilder instance, without
    /// having to modify the function.
    /// 
    /// Note that the wrapper provides automatic casting IF the wrapper's
    /// underlying instance can be determined at compiler-time. There are
    /// two ways to fail detection of the underlying class, in which cases
    /// casting has to be done manually:
    /// 1. If customization of a wrapped instance is being done through data
    /// binding, since in this case the underlying class is not known
    /// at compiler-time.
    /// 2. If the wrapped instance is a custom DbConnectionStringBuilder;
    /// if a custom wrapper is required, a class that derives from the wrapper
    /// base class and casts its WrappedBuilder property accordingly should be
    /// created instead.
    /// </remarks>
    internal interface IConnectionStringBuilderWrapper
    {
        /// <summary>
        /// Gives the underlying builder so a wrapper can be passed where a
        /// DbConnectionStringBuilder is expected.
        /// </summary>
        DbConnectionStringBuilder WrappedBuilder { get; }
    }

#endregion
}
