using System.Runtime.InteropServices;

namespace Bentley.Connect.Cloud.Interface
    {
    /// <summary>
    /// A user that has been invited to access a published file
    /// </summary>
    [ComVisible(true)]
    public interface IPersonalPublishingInvitee
        {
        }
    }
