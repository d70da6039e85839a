using System;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using System.Collections.Generic;
using Bentley.EC.DBStructure;

namespace Bentley.EC.SchemaMapping 
{
	/// <summary>
	/// A <see cref="MultiFieldMap" /> is a list of <see cref="TableColumn" />s which
	/// represents a single element from some <see cref="ECProperty" />.
	/// </summary>
	[CLSCompliant(false)]
	public class MultiFieldMap : ListOfColumns
	{ 
		#region Constructors

		/// <summary>
		/// Constructs MultiFieldMap.
		/// </summary>
		public MultiFieldMap() : base() {}

		/// <summary>
		/// Sets the flag that WriteXml emits as the readOnly attribute.
		/// </summary>
		public MultiFieldMap(bool isReadOnly) : base()
		{
			_readOnly = isReadOnly;
		}

		#endregion

        #region Properties

        /// <summary>
        /// indicates that this mapping is read only
        /// </summary>
        public bool IsReadOnly
        {
            get
            {
                return _readOnly;
            } 
            set
            {
                _readOnly = value;
            } 
        }

        /// <summary>
        /// Gets the list of <see cref="TableColumn" />s.
        /// </summary>
        public ListOfColumns Columns
        {
            // Returns this same list, not a copy, so changes through Columns change the map.
            get { return this; }
        }

		/// <summary>
		/// Gets or sets the name of the assembly which "processes" the 
		/// <see cref="DbTableColumn"/>s which are the subject of this instance
		/// of <see cref="MultiFieldMap" />.
		/// </summary>
		public string TableColumnProcessor
		{
			get { return _tableColumnProcessor; }
			set 
			{ 
				// Null, empty and whitespace-only names are all stored as null, so WriteXml skips
				// the processor element for them.
				if (value == null || String.IsNullOrEmpty(value.Trim()))
					_tableColumnProcessor = null; 
				else
					_tableColumnProcessor = value;
			}
		}

		/// <summary>
		/// Specifies the appropriate parameters to be passed to the "processing DLL."
		/// </summary>
		public Dictionary<string, string> ProcessorParameters
		{
			// The setter accepts null, after which Reset and WriteXml with a processor set would
			// fail on _parameters.
			get { return _parameters; }
			set { _parameters = value; }
		}

		#endregion

        #region Methods

        /// <summary>
        /// Clears processor and parameters along with the columns; ReadOnly is left unchanged.
        /// </summary>
        public override void Reset()
        {
            base.Reset();
            TableColumnProcessor = null;
            ProcessorParameters.Clear();
        }

        #region IXmlSerializable Members

        #region Public Methods
        /*  --  IXmlSerializable interface method	--	*/
        /// <summary>
        /// Writes <see cref="MultiFieldMap" />
        /// </summary>
        public override void WriteXml(XmlWriter writer)
        {
            // The readOnly attribute is written only when true, and must come before any child
            // element is started.
            if (_readOnly)
                writer.WriteAttributeString(_csReadOnly, _readOnly.ToString());
			
			// Parameters are written only inside the processor element, so they are dropped when
			// no processor name is set.
			if (!String.IsNullOrEmpty(_tableColumnProcessor))
			{
				writer.WriteStartElement(_csTableColumnProcessor);
				writer.WriteAttributeString(_csTableColumnProcessorName, _tableColumnProcessor);

				foreach (string parameterName in _parameters.Keys)
				{
					string parameterValue = _parameters[parameterName];
					writer.WriteStartElement(_csParameter);
					writer.WriteAttributeString(_csParameterName, parameterName);
					writer.WriteAttributeString(_csValue, parameterValue);
					writer.WriteEndElement();
				}

				writer.WriteEndElement();
			}

            base.WriteXml(writer);
        }


        /// <summary>
        /// Reads <see cref="MultiFieldMap" />
        /// </summary>
        public override void ReadXml(XmlReader reader)
        {			
            // A missing or unparsable readOnly attribute leaves the current flag unchanged instead
            // of resetting it to false.
            string readOnly = XmlHelper.GetAttribute(reader, _csReadOnly, false);
            bool readOnlyVal;
            if (!System.String.IsNullOrEmpty(readOnly) && bool.TryParse(readOnly, out readOnlyVal))
                _readOnly = readOnlyVal;

            // The processor element is optional; when the next tag is something else, column
            // reading starts at that tag.
            XmlHelper.GoToNextTag(reader);
			if (reader.LocalName == _csTableColumnProcessor)
			{
				// The processor name is read raw here, so whitespace is not normalized to null as
				// the setter does.
				_tableColumnProcessor = XmlHelper.GetAttribute(reader, _csTableColumnProcessorName, false);
				XmlHelper.ReadConsecutiveOneNameTagsEmbedded(reader,_csTableColumnProcessor,_csParameter,new XmlHelper.ReadXmlDelegate(ReadTableColumnParameter));
			}        
            base.ReadXml(reader);
        }

		#endregion

		#region Private Methods

		private void ReadTableColumnParameter(XmlReader reader)
		{
			string ecPropertyName = XmlHelper.GetAttribute(reader, _csParameterName, true);
			string processorParameterName = XmlHelper.GetAttribute(reader, _csValue, true);
			// Dictionary.Add throws on a repeated parameter name; parameters are added to any
			// already present, not replacing them.
			_parameters.Add(ecPropertyName, processorParameterName);
		}

		#endregion

        #region Private Fields

        private const string _csTableColumnProcessor = "processor";
        private const string _csTableColumnProcessorName = "name";
        private const string _csParameter = "Parameter";
        private const string _csParameterName = "name";
        private const string _csValue = "value";
		private const string _csReadOnly = "readOnly";
		public const string UpperLayerProcessor = "Upper-Layer Plug-in";
		
        #endregion

        #endregion

		#endregion

		#region Fields

		private string _tableColumnProcessor;
		private Dictionary<string, string> _parameters = new Dictionary<string, string>();
		private bool _readOnly;

		#endregion
	}
}
