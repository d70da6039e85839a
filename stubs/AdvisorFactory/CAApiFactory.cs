// Stand-in for the advisor's factory DLL (Bentley.Connect.Advisor.ApiFactory.dll), which 005's
// CAApiFactory.CreateApi loads by path and calls through the static CreateApi2. The advisor window
// and its service are not rebuilt: the API keeps the state that its calls set.
using System;
using Bentley.Connect.Advisor.Api2;

namespace Bentley.Connect.Advisor.ApiFactory
{
    public static class CAApiFactory
    {
        public static ICAApi2 CreateApi2()
        {
            return new CAApi();
        }
    }

    public class CAApi : ICAApi2
    {
        private bool m_initializing;
        private bool m_initialized;
        private bool m_dialogOpen;

        public int BeginInitialize()
        {
            m_initializing = true;
            return (int)ECAApiReturnCodes.Success;
        }

        public int FinishInitialize()
        {
            if (!m_initializing && !m_initialized)
                return (int)ECAApiReturnCodes.UnspecifiedError;
            m_initializing = false;
            m_initialized = true;
            return (int)ECAApiReturnCodes.Success;
        }

        public int Show(string searchString)
        {
            if (!m_initialized)
                return (int)ECAApiReturnCodes.UnspecifiedError;
            m_dialogOpen = true;
            return (int)ECAApiReturnCodes.Success;
        }

        public int SaveUserSettings()
        {
            return m_initialized ? (int)ECAApiReturnCodes.Success : (int)ECAApiReturnCodes.UnspecifiedError;
        }

        public IntPtr GetAdvisorWindowHandle()
        {
            return IntPtr.Zero;
        }

        public bool IsAdvisorDialogOpen()
        {
            return m_dialogOpen;
        }

        public int DisplayLiveRecommendations(string FTGuids, string HelpTopics)
        {
            return Show(HelpTopics);
        }

        public int ShowIfNeeded()
        {
            return m_dialogOpen ? (int)ECAApiReturnCodes.Success : (int)ECAApiReturnCodes.UnspecifiedError;
        }

        public int CloseAdvisorDialog()
        {
            m_dialogOpen = false;
            return (int)ECAApiReturnCodes.Success;
        }

        public string GetValidGuidsList()
        {
            return string.Empty;
        }

        public string GetInvalidGuidsList()
        {
            return string.Empty;
        }

        public int SetConnectedProjectGuid(string projectGuid)
        {
            Guid parsed;
            if (!Guid.TryParse(projectGuid, out parsed))
                return (int)ECAApiReturnCodes.UnspecifiedError;
            return (int)ECAApiReturnCodes.Success;
        }

        public bool IsAdvisorInstalled()
        {
            return true;
        }

        public void Dispose()
        {
            m_dialogOpen = false;
        }
    }
}
