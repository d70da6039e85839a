using Bentley.ECSystem.Extensibility;
using Bentley.EC.Controls;
using System.Windows.Forms;

namespace Bentley.SQLECPlugin
    {
    /// <summary>
    /// Event handler for PowerPlatform applications to create authentication control for a SQL DB location repository
    /// </summary>
    public class BaseSqlDbAuthenticationControlExtension : IEventHookHandler
        {
        #region IEventHookHandler Members

        /// <summary>
        /// Gets the array of application names that are handled by this handler
        /// </summary>
        public virtual string[] ApplicationTypes
            {
            get { return new string[] { OpenRepositoryControlEvent.APPLICATION }; }
            }

        /// <summary>
        /// The IEventHookHandler method called for handling events.
        /// </summary>
        /// <param name="application">One of the values from the ApplicationTypes array</param>
        /// <param name="hookCode">The hook code of the event that occurred.</param>
        /// <param name="args">Event args object corresponding with the hook code</param>
        /// <returns>True to signify that this event was handled.</returns>
        public virtual bool EventCallback(string application, int hookCode, object args, ref int returnCode)
            {
            if (hookCode == 8)
                {
                // A direct cast, so args of any other type throws here rather than falling
                // through.
                ConnectionInfoRenderEvent CIargs = (ConnectionInfoRenderEvent)args;
                // Other providers' requests fall through to return false, leaving them for other
                // handlers.
                if (CIargs.AuthenticationProviderID == "Bentley.SQLECPlugin")
                    {
                    BaseSqlDbAuthenticationControl ctl = new BaseSqlDbAuthenticationControl();
                    ctl.Credentials = CIargs.Connection;
                    ctl.Dock = DockStyle.Fill;

                    CIargs.Control = ctl;

                    // Both returnCode 1 and true are set so the host treats the event as handled.
                    returnCode = 1;
                    return true;
                    }
                }
            if (hookCode == 11)
                {
                RetrieveConnectionInfoEvent RCIargs = (RetrieveConnectionInfoEvent)args;
                if (RCIargs.AuthenticationProviderID == "Bentley.SQLECPlugin")
                    {
                    BaseSqlDbAuthenticationControl ctl = RCIargs.Control as BaseSqlDbAuthenticationControl;
                    // If the control is missing or not this type, nothing is read back and
                    // returnCode stays unchanged.
                    if (ctl == null)
                        {
                        return false;
                        }
                    // Reads back the details entered in the control that hook code 8 handed to the
                    // host.
                    RCIargs.ConnectionInfo = ctl.Credentials;

                    returnCode = 1;
                    return true;
                    }
                }
            return false;
            }

        #endregion
        }
    }
