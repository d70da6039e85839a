/*
 * Read-only name and value string pair with a deletion flag, passed in lists to Project Share file
 * calls.
 */
namespace Bentley.Connect.Cloud.Interface
    {
    public interface ICustomProperty
        {
        string Name { get; }
        string Value { get; }
        bool IsDeleted { get; }
        }
    }
