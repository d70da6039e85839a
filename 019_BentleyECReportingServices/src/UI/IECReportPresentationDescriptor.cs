/*
 * Exposes two display strings and a flag saying whether right-click is enabled.
 */
namespace Bentley.EC.ReportingServices.UI
    {
    public interface IECReportPresentationDescriptor
        {
        string RightClickDisplay  { get; }
        string FactoryDescription { get; }

        bool IsRightClickEnabled { get; }
        }
    }
