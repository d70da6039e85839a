// Stand-in for the maker's EC framework (Bentley.ECObjects.XML): writes a schema as XML and reads it
// back (SchemaFileLocater finds Name.MM.mm.ecschema.xml in the ECSCHEMA_PATH folders). The XML form
// is this stand-in's own: ECSchema > ECClass > ECProperty, ECRelationshipClass > Source/Target > Class.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml;
using Bentley.ECObjects.Schema;

namespace Bentley.ECObjects.XML
{
    public class ECSchemaXmlStringWriter
    {
        /// <summary>Writes the schema; writeDocument also writes the XML declaration.</summary>
        public void Serialize(XmlWriter writer, IECSchema schema, bool writeDocument)
        {
            if (writeDocument)
                writer.WriteStartDocument();
            writer.WriteStartElement("ECSchema");
            writer.WriteAttributeString("schemaName", schema.Name);
            writer.WriteAttributeString("version", string.Format(CultureInfo.InvariantCulture, "{0:00}.{1:00}", schema.VersionMajor, schema.VersionMinor));
            WriteOptional(writer, "nameSpacePrefix", schema.NamespacePrefix);
            WriteOptional(writer, "displayLabel", schema.DisplayLabel);
            foreach (IECClass ecClass in schema.GetClasses())
            {
                IECRelationshipClass relationship = ecClass as IECRelationshipClass;
                writer.WriteStartElement(relationship == null ? "ECClass" : "ECRelationshipClass");
                writer.WriteAttributeString("typeName", ecClass.Name);
                WriteOptional(writer, "displayLabel", ecClass.DisplayLabel);
                if (relationship != null)
                {
                    writer.WriteAttributeString("strength", relationship.Strength.ToString());
                    writer.WriteAttributeString("strengthDirection", relationship.StrengthDirection.ToString());
                }
                foreach (IECProperty property in ecClass)
                {
                    writer.WriteStartElement("ECProperty");
                    writer.WriteAttributeString("propertyName", property.Name);
                    writer.WriteAttributeString("typeName", property.Type.Name);
                    WriteOptional(writer, "displayLabel", property.DisplayLabel);
                    WriteOptional(writer, "description", property.Description);
                    writer.WriteEndElement();
                }
                if (relationship != null)
                {
                    WriteConstraint(writer, "Source", relationship.Source);
                    WriteConstraint(writer, "Target", relationship.Target);
                }
                writer.WriteEndElement();
            }
            writer.WriteEndElement();
            if (writeDocument)
                writer.WriteEndDocument();
            writer.Flush();
        }

        private static void WriteConstraint(XmlWriter writer, string name, IECRelationshipConstraint constraint)
        {
            writer.WriteStartElement(name);
            foreach (IECClass ecClass in constraint.Classes)
            {
                writer.WriteStartElement("Class");
                writer.WriteAttributeString("class", ecClass.Name);
                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }

        private static void WriteOptional(XmlWriter writer, string name, string value)
        {
            if (!string.IsNullOrEmpty(value))
                writer.WriteAttributeString(name, value);
        }

        /// <summary>Reads a schema written by Serialize.</summary>
        internal static ECSchema Read(XmlDocument document)
        {
            XmlElement root = document.DocumentElement;
            string[] version = root.GetAttribute("version").Split('.');
            ECSchema schema = new ECSchema(root.GetAttribute("schemaName"), int.Parse(version[0], CultureInfo.InvariantCulture),
                int.Parse(version[1], CultureInfo.InvariantCulture), Optional(root, "nameSpacePrefix"));
            schema.DisplayLabel = Optional(root, "displayLabel");
            List<XmlElement> relationships = new List<XmlElement>();
            foreach (XmlElement element in root.ChildNodes.OfType<XmlElement>())
            {
                ECClass ecClass;
                if (element.Name == "ECRelationshipClass")
                {
                    ECRelationshipClass relationship = new ECRelationshipClass(element.GetAttribute("typeName"));
                    relationship.Strength = (StrengthType)Enum.Parse(typeof(StrengthType), element.GetAttribute("strength"));
                    relationship.StrengthDirection = (RelatedInstanceDirection)Enum.Parse(typeof(RelatedInstanceDirection), element.GetAttribute("strengthDirection"));
                    relationships.Add(element);
                    ecClass = relationship;
                }
                else
                    ecClass = new ECClass(element.GetAttribute("typeName"));
                ecClass.DisplayLabel = Optional(element, "displayLabel");
                foreach (XmlElement propertyElement in element.GetElementsByTagName("ECProperty"))
                {
                    string typeName = propertyElement.GetAttribute("typeName");
                    IECType type = ECObjects.GetPrimitiveType(typeName);
                    if (type == null)
                        throw new FormatException("Unknown property type " + typeName);
                    ECProperty property = new ECProperty(propertyElement.GetAttribute("propertyName"), type);
                    property.DisplayLabel = Optional(propertyElement, "displayLabel");
                    property.Description = Optional(propertyElement, "description");
                    ecClass.Add(property);
                }
                schema.AddClass(ecClass);
            }
            // Constraint classes are resolved once every class of the schema is there.
            foreach (XmlElement element in relationships)
            {
                ECRelationshipClass relationship = (ECRelationshipClass)schema[element.GetAttribute("typeName")];
                foreach (XmlElement classElement in element.SelectNodes("Source/Class"))
                    relationship.Source.AddClass(schema[classElement.GetAttribute("class")]);
                foreach (XmlElement classElement in element.SelectNodes("Target/Class"))
                    relationship.Target.AddClass(schema[classElement.GetAttribute("class")]);
            }
            return schema;
        }

        private static string Optional(XmlElement element, string name)
        {
            return element.HasAttribute(name) ? element.GetAttribute(name) : null;
        }
    }

    /// <summary>Locates Name.MM.mm.ecschema.xml in the folders of ECSCHEMA_PATH (';'-separated).</summary>
    public class SchemaFileLocater : IECSchemaLocater
    {
        public IECSchema LocateSchema(string schemaName, int versionMajor, int versionMinor, SchemaMatchType matchType, IECSchema parentSchema, object context)
        {
            string fileName = string.Format(CultureInfo.InvariantCulture, "{0}.{1:00}.{2:00}.ecschema.xml", schemaName, versionMajor, versionMinor);
            string paths = Environment.GetEnvironmentVariable("ECSCHEMA_PATH") ?? string.Empty;
            foreach (string path in paths.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string file = Path.Combine(path, fileName);
                if (File.Exists(file))
                {
                    XmlDocument document = new XmlDocument();
                    document.Load(file);
                    return ECSchemaXmlStringWriter.Read(document);
                }
            }
            return null;
        }
    }
}
