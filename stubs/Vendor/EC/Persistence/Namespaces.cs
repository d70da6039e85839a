// Stand-in for the maker's EC framework: namespaces the parts import and use no type of. A namespace
// reaches another assembly only through a type in it, so each holds an internal marker.
namespace Bentley.EC.Persistence.Operators { internal static class NamespaceMarker { } }
namespace Bentley.EC.Persistence.Relationship { internal static class NamespaceMarker { } }
namespace Bentley.EC.Persistence.Mapping { internal static class NamespaceMarker { } }
namespace Bentley.EC.Persistence.Interop { internal static class NamespaceMarker { } }
namespace Bentley.EC.SchemaMappingAPI { internal static class NamespaceMarker { } }
namespace Bentley.EC.PolymorphismSupportInterfaces { internal static class NamespaceMarker { } }
namespace Bentley.ECObjects.Query { internal static class NamespaceMarker { } }
namespace Bentley.ECSystem.Dependency { internal static class NamespaceMarker { } }
namespace Bentley.ECSystem.Diagnostics { internal static class NamespaceMarker { } }
namespace Bentley.ECSystem.Server { internal static class NamespaceMarker { } }
namespace Bentley.Management.Settings { internal static class NamespaceMarker { } }
namespace Bentley.ECSqlPersistence.Common { internal static class NamespaceMarker { } }
namespace Bentley.ECPlugins.Common { internal static class NamespaceMarker { } }
namespace Bentley.ECPlugins.Common.LinkTableNavigation { internal static class NamespaceMarker { } }
namespace Bentley.ECPlugins.SQL { internal static class NamespaceMarker { } }
namespace Bentley.ECPlugins.SQL.Common { internal static class NamespaceMarker { } }
namespace Bentley.ECPlugins.SQL.Common.Metadata { internal static class NamespaceMarker { } }
namespace Bentley.ECPlugins.SQL.ECObjects { internal static class NamespaceMarker { } }
namespace Bentley.ECPlugins.SQL.Metadata { internal static class NamespaceMarker { } }
namespace Bentley.ECPlugins.SQL.EnterpriseProvider { internal static class NamespaceMarker { } }
namespace Bentley.ECPlugins.SQL.EnterpriseProvider.ECObjects { internal static class NamespaceMarker { } }
namespace Bentley.ECPlugins.SQL.LoB.XmlStandardProvider { internal static class NamespaceMarker { } }
namespace Bentley.ECPlugins.SQL.LoB.XmlStandardProvider.Metadata { internal static class NamespaceMarker { } }
