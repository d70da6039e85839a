// The namespace the browsing files import; its callback forwarders stood in the import table (Module1*.cs), which is out of the build.
namespace Bentley.Civil.DTM.Internal { }
