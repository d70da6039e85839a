using System.Runtime.InteropServices;

namespace Bentley.Connect.Cloud.Interface
    {
    /// <summary>
    /// A user that has consumed a published file
    /// </summary>
    [ComVisible(true)]
    public interface IPersonalPublishingFileConsumer
        {
        }
    }
