using Bentley.ECObjects.Schema;

namespace Bentley.EC.SchemaMapping
    {
    /// <summary>The class's full name as its mapping is keyed, called on the class.</summary>
    public static class ECClassExtensions
        {
        public static string ClassFullName (this IECClass ecClass)
            {
            return ECClassMap.ClassFullName (ecClass);
            }
        }
    }
