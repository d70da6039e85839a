// Stand-in for the desktop client's API run mode (Bentley.Connect.Client.Service), which tells
// whether the client runs for the signed-in user or as a machine-wide server. No client is
// installed here, so it runs as the user's desktop client.
namespace Bentley.Connect.Client.Service
{
    public enum ApiRunMode
    {
        Desktop,
        Server
    }

    public static class DesktopApiRunMode
    {
        public static ApiRunMode GetApiRunMode()
        {
            return ApiRunMode.Desktop;
        }
    }
}
