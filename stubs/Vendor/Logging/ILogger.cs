// Stand-in for the maker's logging framework (Bentley.Logging): the logger contract that a host hands to the parts.
namespace Bentley.Logging
{
    public interface ILogger
    {
        void error(string message);
        void debug(string message);
    }
}
