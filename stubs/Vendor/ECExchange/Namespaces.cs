// Stand-in for the maker's libraries: the namespaces that 009 imports and that hold none of the
// types it calls here. A namespace reaches another assembly only through a type in it.
namespace Bentley.Desktop.Application { internal static class NsMarker { } }
namespace Bentley.EC.Common { internal static class NsMarker { } }
namespace Bentley.EC.Plugin { internal static class NsMarker { } }
namespace Bentley.EC.Presentation { internal static class NsMarker { } }
namespace Bentley.ECObjects.Query { internal static class NsMarker { } }
namespace Bentley.ECObjects.Schema.Query { internal static class NsMarker { } }
namespace Bentley.ECPresentation.Controls { internal static class NsMarker { } }
namespace Bentley.ECSystem.Persistence { internal static class NsMarker { } }
namespace Bentley.ECSystem.Presentation { internal static class NsMarker { } }
namespace Bentley.Globalization { internal static class NsMarker { } }
namespace Bentley.UI.Configuration { internal static class NsMarker { } }
namespace Bentley.UI.Controls.Common { internal static class NsMarker { } }
namespace Bentley.UI.Forms { internal static class NsMarker { } }
namespace Bentley.UI.ObjectModel.ECPropertyPane { internal static class NsMarker { } }
namespace Bentley.UI.Viewing { internal static class NsMarker { } }
