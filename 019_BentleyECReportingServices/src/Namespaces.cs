// Namespaces of this part that its files import and that hold no type of their own here.
namespace Bentley.EC.ReportingServices.Properties { internal static class NamespaceMarker { } }
namespace Bentley.EC.ReportingServices.ECReportPro.Reports { internal static class NamespaceMarker { } }
namespace Bentley.EC.ReportingServices.UI.CustomActionHelperDialogs { internal static class NamespaceMarker { } }
