// The list controls import the namespace of the project's settings; they use nothing of it.
namespace Bentley.DBStructure.Properties { }
