/*
 * Copies an IXmlSerializable by writing it into an in-memory XML string inside a Clone wrapper
 * element, then reading that string into a new instance of the same runtime type.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using System.Xml.Schema;
using System.Reflection;
using System.Globalization;

namespace Bentley.EC.SchemaMapping
{
    /// <summary>
    /// Serializes IXmlSerializable so that it is deserialized as a clone of original
    /// </summary>
    internal class Cloner
    {
        private Cloner() { }
        public static IXmlSerializable Clone(IXmlSerializable elem)
        {
            // Without a public parameterless constructor this is null and Invoke below throws.
            ConstructorInfo constructorInfoObj = elem.GetType().GetConstructor(new Type[] { });

            IXmlSerializable ret = (IXmlSerializable)constructorInfoObj.Invoke(new object[] { });
            using (StringWriter sw = new StringWriter(CultureInfo.InvariantCulture))
            {
                XmlWriter writer = new XmlTextWriter(sw);
                writer.WriteStartElement("Clone");
                elem.WriteXml(writer);
                writer.WriteEndElement();
                using (StringReader sr = new StringReader(sw.ToString()))
                {
                    XmlReader reader = new XmlTextReader(sr);
                    // Positions the reader on the Clone start element, the wrapper ReadXml
                    // expects.
                    reader.Read();
                    ret.ReadXml(reader);
                    reader.ReadEndElement();
                }
            }
            return ret;
        }
    }
}
