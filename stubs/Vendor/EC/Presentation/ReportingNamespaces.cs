// Stand-in for the maker's libraries: namespaces that the reporting parts (017, 018, 019) import and
// take no type from. A namespace reaches another assembly only through a type in it.
namespace Bentley.Platform { internal static class ReportingNamespaceMarker { } }
namespace Bentley.Asserts { internal static class ReportingNamespaceMarker { } }
namespace Bentley.Logging.Common { internal static class ReportingNamespaceMarker { } }
namespace Bentley.UI { internal static class ReportingNamespaceMarker { } }
namespace Bentley.UI.Controls { internal static class ReportingNamespaceMarker { } }
namespace Bentley.UI.Threading { internal static class ReportingNamespaceMarker { } }
namespace Bentley.UI.Windows.Forms { internal static class ReportingNamespaceMarker { } }
namespace Bentley.UI.WinForms.Controls { internal static class ReportingNamespaceMarker { } }
namespace Bentley.UI.Mdi.ECDesktop.Infrastructure { internal static class ReportingNamespaceMarker { } }
namespace Bentley.UI.Mdi.ECDesktop.Framework.AUI { internal static class ReportingNamespaceMarker { } }
namespace Bentley.EC.Presentation.Filtering { internal static class ReportingNamespaceMarker { } }
namespace Bentley.EC.Presentation.Window { internal static class ReportingNamespaceMarker { } }
namespace Bentley.EC.PresentationServices { internal static class ReportingNamespaceMarker { } }
namespace Bentley.EC.PresentationServices.Schema { internal static class ReportingNamespaceMarker { } }
namespace Bentley.EC.Persistence.Formatter { internal static class ReportingNamespaceMarker { } }
namespace Bentley.EC.Persistence.Operators { internal static class ReportingNamespaceMarker { } }
namespace Bentley.ECObjects.Query { internal static class ReportingNamespaceMarker { } }
namespace Bentley.ECObjects.Schema.ObjectSupport { internal static class ReportingNamespaceMarker { } }
namespace Bentley.ECObjects.Schema.ObjectSupport.VisibilityHints { internal static class ReportingNamespaceMarker { } }
namespace Bentley.ECObjects.Schema.RecognizedClasses { internal static class ReportingNamespaceMarker { } }
namespace Bentley.ECObjects.Schema.Query { internal static class ReportingNamespaceMarker { } }
namespace Bentley.ECObjects.Schema.Persistence { internal static class ReportingNamespaceMarker { } }
namespace Bentley.ECObjects.Instance.Transaction { internal static class ReportingNamespaceMarker { } }
namespace Bentley.ECObjects.Utility { internal static class ReportingNamespaceMarker { } }
