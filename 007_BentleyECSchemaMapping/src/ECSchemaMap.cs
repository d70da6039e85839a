/*
 * Serializes a schema mapping to and from XML: three attributes on the enclosing element, then a
 * Mappings element holding every class map as a Class element followed by every relationship map
 * as a Relationship element. Reading mirrors this order, taking all consecutive Class tags before
 * any Relationship tags, so class maps must stay ahead of relationship maps when writing. Each map
 * read is given the schema's full name when it carries none of its own, then added to ClassMaps.
 * FullName combines schema name, application and version through MappingManager.MappingInfo.
 */
using System;
using System.Collections;
using System.Xml;
using System.Xml.Schema;
using Bentley.EC.SchemaMapping;
using Bentley.EC.DBStructure;
using System.Xml.Serialization;

namespace Bentley.EC.SchemaMapping
{
	/// <summary>
	/// <see cref="ECSchemaMap"/>  is a serializable list of <see cref="ECClassMap" />s,
	/// each representing the mapping for a particular ECClass within 
	/// a <see cref="ECSchema" />.  
	/// </summary>
	[CLSCompliant(false)]
	public class ECSchemaMap : IXmlSerializable
	{
         #region Interfaces stuff

        #region IXmlSerializable Members

        #region Public Methods
        /*  --  IXmlSerializable interface method	--	*/
        public void WriteXml(XmlWriter writer)
        {
			writer.WriteAttributeString(_csVersion, _version);
			writer.WriteAttributeString(_csSchemaFullName, _schemaFullName); 
			writer.WriteAttributeString(_csTargetApplication, _application); 
            writer.WriteStartElement(_csMappings);
			// Relationship names are appended after class names so the output matches
			// ReadMappings, which reads Class tags before Relationship tags.
			ArrayList mappings = ClassMaps.GetClassesFullNamesSortedAZ();
			mappings.AddRange(ClassMaps.GetRelationshipsFullNamesSortedAZ());
			foreach (string mappedClassOrRelationship in mappings)
			{
				ECClassMap classMap = ClassMaps[mappedClassOrRelationship];
				// The element name follows the runtime type: an ECRelationshipMap, a subclass of
				// ECClassMap, is tagged Relationship so it is read back as that type.
				if (classMap is ECRelationshipMap)
					writer.WriteStartElement(_csRelationshipMap); 
				else
					writer.WriteStartElement(_csClassMap); 				
				classMap.WriteXml(writer);
				writer.WriteEndElement();
			}
            writer.WriteEndElement();
        }

        /*  --  IXmlSerializable interface method	--	*/
        public XmlSchema GetSchema()
        {
            return null;
        }

        /*  --  IXmlSerializable interface method	--	*/
        public void ReadXml(XmlReader reader)
        {
			// XmlReader.GetAttribute returns null for a missing attribute, so any of these three
			// properties may be null after reading.
			Version = reader.GetAttribute(_csVersion);
			ECSchemaFullName = reader.GetAttribute(_csSchemaFullName); 
			Application = reader.GetAttribute(_csTargetApplication); 
			XmlHelper.GoToNextTag(reader);
			XmlHelper.ReadOptionalTag(reader,_csMappings,new XmlHelper.ReadXmlDelegate (ReadMappings),true);
        }

		#endregion

		#region Private Methods

		private void ReadMappings(XmlReader reader)
		{			
			XmlHelper.ReadConsecutiveOneNameTags(reader,_csClassMap,new XmlHelper.ReadXmlDelegate (ReadOneClassMap));
			XmlHelper.ReadConsecutiveOneNameTags(reader,_csRelationshipMap,new XmlHelper.ReadXmlDelegate (ReadOneRelationshipMap));
		}

		private void ReadOneClassMap(XmlReader reader)
		{
			ReadOneMapping(reader,new ECClassMap());
		}

		private void ReadOneRelationshipMap(XmlReader reader)
		{
			ReadOneMapping(reader,new ECRelationshipMap());
		}

		private void ReadOneMapping(XmlReader reader, ECClassMap classMap)
		{
			classMap.ReadXml(reader);
			// A map without its own schema name inherits ECSchemaFullName, which ReadXml has
			// already set from the attribute, before the map is added to ClassMaps.
			if (string.IsNullOrEmpty(classMap.SchemaName))
				classMap.SetSchemaName(ECSchemaFullName);
			ClassMaps.Add(classMap);
		}
		#endregion

		#region Private Fields

		private const string _csVersion = "version";
		private const string _csSchemaFullName = "schemaFullName";
		private const string _csTargetApplication = "targetApplication";
		private const string _csMappings = "Mappings";
		private const string _csClassMap = "Class";
		private const string _csRelationshipMap = "Relationship";

		#endregion

		#endregion

		#endregion

		#region Properties

		/// <summary>
		/// Gets the list of <see cref="ECClassMap" />
		/// </summary>
		public ECClassMapCollection ClassMaps
		{
			get { return _classMapCollection; }
		}

		/// <summary>
		/// Gets and Sets name of underlaying ec schema
		/// </summary>
		public string ECSchemaFullName
		{
			get { return _schemaFullName; }
			set { _schemaFullName = value; }
		}

		/// <summary>
		/// gets or sets name of target application
		/// </summary>
		public string Application
		{
			get { return _application; }
			set { _application = value; }
		}


		/// <summary>
		/// gets or sets version
		/// </summary>
		public string Version
		{
			get { return _version; }
			set { _version = value; }
		}

		public string FullName
		{
			get
			{
				// A new MappingInfo is built on each access, so FullName always reflects the
				// current schema name, application and version.
				MappingManager.MappingInfo mappingInfo = new MappingManager.MappingInfo();
				mappingInfo.SchemaName = this.ECSchemaFullName;
				mappingInfo.TargetApplication = this.Application;
				mappingInfo.Version = this.Version;
				return mappingInfo.MappingName;
			}
		}
		
		#endregion

        #region Data members and Construction
		/// <summary>
		/// Created once and readonly, so callers share and change the same collection through
		/// ClassMaps; ReadXml adds to it and never replaces it.
		/// </summary>
		private readonly ECClassMapCollection _classMapCollection = new ECClassMapCollection();
		private string _schemaFullName;
        private string _application;
		private string _version;

        // Construction

		public ECSchemaMap() {}		
		public ECSchemaMap(string ecSchemaFullName)
		{
			_schemaFullName = ecSchemaFullName;
		}

        #endregion
	}
}
