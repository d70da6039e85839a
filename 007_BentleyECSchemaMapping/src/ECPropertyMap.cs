using System;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using Bentley.EC.DBStructure;

namespace Bentley.EC.SchemaMapping
{
	/// <summary>
	/// <see cref="ECPropertyMap" /> is a serializable "list" of 
	/// one or more <see cref="TableColumn" />s.  The <see cref="TableColumn" />s 
	/// represents a single element from some <see cref="ECProperty" /> found
	/// in the underlying <see cref="ECSchema" />.  
	/// </summary>
	/// <remarks>
	/// To complete an EC Schema definition, at runtime, multiple
	/// elements of a property must be supported.  For example,
	/// <see cref="ECPoint" /> is a structure having X, Y, Z components (of
	/// primitive type double).  You can create a scalar structure
	/// representing a "point," or you can define a property that represents
	/// an array of XYZs such that each is a point2d or a point3d.  Furthermore
	/// you might want to refer to your property as being either "shapeVertices"
	/// ; in that case, "shapeVertices" becomes an array property.
	/// </remarks>
	[CLSCompliant(false)]
	public class ECPropertyMap : MultiFieldMap, ICloneable
	{ 
		#region Construction

		/// <summary>
		/// Leaves the property name null; ReadXml or the name constructor must set it before the
		/// map goes into an ECPropertyMapCollection, which rejects empty names.
		/// </summary>
		public ECPropertyMap() : base() {}

		/// <summary>
		/// preferable ctor to use
		/// </summary>
		/// <param name="propertyName">name of mapped property</param>
		public ECPropertyMap(string propertyName) : this()
		{
			this._propertyName = propertyName;
		}

		#endregion

        #region Interfaces implementation
 
		#region ICloneable

		/// <summary>
		/// Produces a separate copy through Cloner rather than sharing this instance.
		/// </summary>
		public object Clone()
		{            
			return Cloner.Clone(this);
        }
        #endregion 

        #region IXmlSerializable
		#region Public Methods

		/*  --  IXmlSerializable interface method	--	*/
		/// <summary>
		/// Writes <see cref="ECPropertyMap" />
		/// </summary>
		public override void WriteXml(XmlWriter writer)
		{
			// Attributes must precede base.WriteXml, which starts child elements.
			writer.WriteAttributeString(_csName, _propertyName);
			writer.WriteAttributeString(_csState, _state.ToString()); 
			base.WriteXml(writer);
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
		/// Reads <see cref="ECPropertyMap" />
		/// </summary>
		public override void ReadXml(XmlReader reader)
		{			
			_propertyName = XmlHelper.GetAttribute(reader, _csName, true);
			// Enum.Parse throws when the state text is not a States member name; the attribute is
			// read as mandatory.
			_state = (States)Enum.Parse(typeof(States), XmlHelper.GetAttribute(reader, _csState, true));
			base.ReadXml(reader);			
		}
		#endregion

        #region Private Fields
        private const string _csName = "name";
        private const string _csState = "state";
        #endregion
        #endregion

        #endregion

        #region Properties

        /// <summary>
		/// property name of EC property
		/// </summary>
		public string ECPropertyName
		{
			get { return _propertyName; }
		}

		/// <summary>
		/// property mapping state
		/// </summary>
		public States State
		{
			get { return _state; }
			set { _state = value; }
		}

		#endregion

        #region Fields
        private States _state;
		private string _propertyName;
        #endregion
	}
}
