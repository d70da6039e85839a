// Stand-in for the maker's EC persistence framework (Bentley.EC.Persistence and its namespaces):
// the namespaces the parts import. A namespace reaches another assembly only through a type in it,
// so each holds an internal marker until the parts that call its types bring them.
namespace Bentley.EC.Persistence { internal static class NamespaceMarker { } }
namespace Bentley.EC.Persistence.Operators { internal static class NamespaceMarker { } }
namespace Bentley.EC.Persistence.Relationship { internal static class NamespaceMarker { } }
namespace Bentley.EC.Persistence.Mapping { internal static class NamespaceMarker { } }
namespace Bentley.ECObjects.Instance { internal static class NamespaceMarker { } }
