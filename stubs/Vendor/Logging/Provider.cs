// Stand-in for the maker's logging framework's provider contract (Bentley.Logging.Provider), as 011 implements it.
namespace Bentley.Logging.Provider
{
    /// <summary>The native logger that a provider context points at.</summary>
    public struct ILogger
    {
    }

    public interface ILogProviderContext
    {
    }

    public interface ILogProvider
    {
        int destroyLogger(ILogProviderContext pContext);
    }
}
