using System;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using Bentley.EC.DBStructure;

namespace Bentley.EC.SchemaMapping 
{
	/// <summary>
	/// A class map for a relationship, adding the storage type and the source and target key
	/// columns.
	/// </summary>
	[CLSCompliant(false)]
	public class ECRelationshipMap : ECClassMap
    {
		#region Fields

		private const string _csSourceKey        = "SourceKey";
		private const string _csTargetKey        = "TargetKey";
		private const string _storageTypeAttr    = "storageType";
		
		private RelationshipStoringTypes _storingType;
		/// <summary>
		/// Readonly lists are edited in place; Clear resets them instead of replacing them.
		/// </summary>
		private readonly ListOfColumns _sourceKey = new ListOfColumns();
		private readonly ListOfColumns _targetKey = new ListOfColumns();

		#endregion

		#region Construction

		public ECRelationshipMap() : base() {}

		public ECRelationshipMap(string relationshipName, string schemaName) : base(relationshipName, schemaName) { }

		public ECRelationshipMap(string relationshipName) : base(relationshipName) { }

		#endregion

		#region Properties
		/// <summary>
		/// Gets specifying the property of the "source approach" which is used 
		/// to "relate" the two entities.  For example, "Wife.HusbandKey" is 
		/// the source key when relating "Husband-To-Wife" where the 
		/// source of the relationship is "Husband" and the foreign key in 
		/// the table which represents the wife instance/entity is named 
		/// "HusbandKey", hence "Wife.HusbandKey."
		/// </summary>
		/// <remarks>
		/// Although arbitrary strings may be used, generally each string 
		/// specifies both the table name and the column name, joined together
		/// with a dot (i.e. "Wife.HusbandKey", for example).
		/// </remarks>
		public ListOfColumns SourceKey
		{
			get { return _sourceKey; }
		}

		/// <summary>
		/// Gets specifying the property of the "target class" which is used to 
		/// "relate" the two entities.  For example, "Wife.ID" is the 
		/// target key when relating "Husband-To-Wife" where the target of the
		/// relationship is "Wife" and the primary key in 
		/// the table which represents the wife instance/entity is named 
		/// "ID", hence "Wife.ID."
		/// </summary>
		/// <remarks>
		/// Although arbitrary strings may be used, generally each string 
		/// specifies both the table name and the column name, joined together
		/// with a dot (i.e. "Wife.ID", for example).
		/// </remarks>
		public ListOfColumns TargetKey
		{
			get { return _targetKey; }
		}

		/// <summary>
		/// Returns true if the relationship is a "foreign-key" relationship which
		/// means that the relationship is stored within one of the two classes 
		/// "participating" in the relationship.  Otherwise, the relationship
		/// is stored in it's own table ("separate table" storage).
		/// </summary>
		public bool IsFKRelationship
		{
			// Only one storage type can be true at a time; any other enum value makes both
			// IsFKRelationship and IsSeparateTableRelationship false.
			get { return _storingType == RelationshipStoringTypes.FOREIGN_KEY; }		
		} 

		/// <summary>
		/// Returns true if relationship is stored in it's own table.
		/// </summary>
		public bool IsSeparateTableRelationship
		{
			get { return _storingType == RelationshipStoringTypes.SEPARATE_TABLE; }		
		} 

		/// <summary>
		/// Specifies whether the relationship is a foreign-key relationship or a
		/// relationship stored within a table of its own.
		/// </summary>
		public RelationshipStoringTypes StoringType
		{
			get { return _storingType; }
            set { _storingType = value; }
        }
		#endregion

		#region Methods
		public override void Clear()
		{
			base.Clear();
			// Each key is left holding one empty column rather than none.
			SourceKey.Reset();
			TargetKey.Reset();
		}
		#endregion

		#region IXmlSerializable Members

		#region Protected Methods
		
		/// <summary>
		/// Assigns an element naming the type of mapping this class mapping definition represents
		/// </summary>
		protected override void WriteBaseTagAttributes(XmlWriter writer)
		{
			// Storage type is written as the enum member name so ReadXml can parse it back with
			// Enum.Parse.
			writer.WriteAttributeString(_storageTypeAttr, _storingType.ToString()); 
		}

		#endregion

		#region Public Methods
		/*  --  IXmlSerializable interface method	--	*/
		/// <summary>
		/// Writes <see cref="ECRelationshipMap" />
		/// </summary>
		public override void WriteXml(XmlWriter writer)
		{
			// Base content comes first, matching the read order in which SourceKey and TargetKey
			// follow the base elements.
			base.WriteXml(writer);
			writer.WriteStartElement(_csSourceKey); 
			_sourceKey.WriteXml(writer); 
			writer.WriteEndElement();
			writer.WriteStartElement(_csTargetKey); 	
			_targetKey.WriteXml(writer); 
			writer.WriteEndElement();		
		}


		/// <summary>
		/// Return <see cref="XmlSchema" /> that describes the XML representation
		/// of the object.
		/// </summary>
		public override XmlSchema GetSchema()
		{ 
			return null; 
		}


		/// <summary>
		/// Reads <see cref="ECRelationshipMap" />
		/// </summary>
		public override void ReadXml(XmlReader reader)
		{
			// The attribute has to be read before base.ReadXml moves the reader off this element.
			string storageType = XmlHelper.GetAttribute(reader, _storageTypeAttr, false);
			base.ReadXml(reader);

			// Default when the attribute is missing: separate table, unless the instance has an
			// empty ID, which means foreign key.
			_storingType = RelationshipStoringTypes.SEPARATE_TABLE;
			if (storageType != null)
				_storingType = (RelationshipStoringTypes)Enum.Parse(typeof(RelationshipStoringTypes), storageType);
			else if (Instance.ID.Empty)
				_storingType = RelationshipStoringTypes.FOREIGN_KEY;

			// Key elements are read after the base and in this order; both are mandatory.
			XmlHelper.ReadMandatoryTag(reader,_csSourceKey,new XmlHelper.ReadXmlDelegate(ReadSourceKey), true);
			XmlHelper.ReadMandatoryTag(reader,_csTargetKey,new XmlHelper.ReadXmlDelegate(ReadTargetKey), true);
		}

		#endregion

		#region	 Private Methods

		private void ReadSourceKey(XmlReader reader)
		{
			// A self-closing key element carries a single column in its column attribute and is
			// added to any columns already present.
			if (reader.IsEmptyElement) 
			{
				_sourceKey.Add(new TableColumn (XmlHelper.GetAttribute(reader,"column",true)));
				return;
			}
			// A non-empty key element holds Column children, and reading them replaces the list.
			XmlHelper.GoToNextTag(reader);
			_sourceKey.ReadXml(reader);
		}

		private void ReadTargetKey(XmlReader reader)
		{
			if (reader.IsEmptyElement) 
			{
				_targetKey.Add(new TableColumn (XmlHelper.GetAttribute(reader,"column",true)));
				return;
			}
			XmlHelper.GoToNextTag(reader);
			_targetKey.ReadXml(reader);
		}

		#endregion
		#endregion
	}
}
