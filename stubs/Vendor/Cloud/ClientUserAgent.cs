// Stand-in for the maker's thick-client utility library: the user agent that a cloud connector reports.
namespace Bentley.Cloud.ThickClient.Util
{
    public class ClientUserAgent
    {
    }
}
