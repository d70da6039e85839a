namespace Bentley.RSS
{
    using System;
    using System.Collections.Generic;
    using System.Xml.Serialization;

    /// <summary>
    /// Keeps one XmlSerializer per type, since building one is costly.
    /// </summary>
    public static class SerializerHelper
    {
        private static readonly Dictionary<Type, XmlSerializer> s_serializers = new Dictionary<Type, XmlSerializer>();

        public static object GetSerializerByType(Type type)
        {
            lock (s_serializers)
            {
                XmlSerializer serializer;
                if (!s_serializers.TryGetValue(type, out serializer))
                {
                    serializer = new XmlSerializer(type);
                    s_serializers.Add(type, serializer);
                }
                return serializer;
            }
        }
    }
}
