// Namespaces of this part that its files import and that hold no type of their own here.
// 018 imports Properties from this assembly, and an empty namespace is not seen from another one.
namespace Bentley.EC.ReportingServices.Properties { internal static class NamespaceMarker { } }
namespace Bentley.EC.ReportingServices.ECReportPro.Reports { }
namespace Bentley.EC.ReportingServices.UI.CustomActionHelperDialogs { }
