using System;
using System.Xml;
using System.ComponentModel;

namespace Bentley.EC.DBStructure
{
    /// <summary>
    /// Represents a column definition within a table.
    /// </summary>
    /// <remarks>Initializes a new instance of this class for the table that uses the specified attribute structure element.</remarks>
    /// @CompilerInternal@
    [CLSCompliant(false)]
    public class Column : NamedObject, ITableChild
    {
        const string _HasDefaultAttr = "hasDefault";
        const string _AutoIncrementAttr = "autoIncrement";
        const string _NullableAttr = "nullable";

        Table _table;

        bool _hasDefault;
        bool _autoInc;
        ColumnType _type;
        /// <summary>
        /// A column is nullable unless stated otherwise, matching the default applied in ReadXml
        /// when the attribute is absent.
        /// </summary>
        bool _nullable = true;

        /// <summary>
        /// Default constructor
        /// </summary>
        /// <param name="name">The name of the column.</param>
        public Column(string name)
            : base(name)
        {
            _type = new ColumnType();
            // The type keeps a back-reference to its column, so it must be set before the type is
            // used.
            _type.SetColumn(this);
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="table">The table this column belongs to</param>
        /// <param name="name">The name of the column.</param>
        public Column(Table table, string name) : this(name)
        {
            SetTable(table);
        }

        ///<summary>
        /// Retrieves the type definition of the column.
        ///</summary>
        [CategoryAttribute("Column"), DescriptionAttribute("The database type of the column")]
        public ColumnType Type
        {
            get { return _type; }
        }

        /// <summary>
        /// Indicates whether this column is auto-incremented on insert.
        /// </summary>
        [CategoryAttribute("Column"), DescriptionAttribute("Indicator whether this column is auto-incremented on insert.")]
        public bool AutoIncrement
        {
            get { return _autoInc; }
            set
            {
                _autoInc = value;
                NotifyModified();
            }
        }

        /// <summary>
        /// Indicates that the column has a default value.
        /// </summary>
        [CategoryAttribute("Column"), DescriptionAttribute("Indicator whether this column has a default definition.")]
        public bool HasDefault
        {
            get { return _hasDefault; }
            set
            {
                _hasDefault = value;
                NotifyModified();
            }
        }

        /// <summary>
        /// Indicates whether this column can contain null values.
        /// </summary>
        [CategoryAttribute("Column"), DescriptionAttribute("Indicator whether this column allows NULL values")]
        public bool Nullable
        {
            get { return _nullable; }
            set
            {
                _nullable = value;
                NotifyModified();
            }
        }

        ///<summary>
        /// Retrieves the table that the column belongs to.
        ///</summary>
        public Table Table
        {
            get { return _table; }
        }

        /// <summary>
        /// A string representation of a column is its Name followed by its database type.
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            return Name + " [" + Type.DbTypeStr + "]";
        }

        internal void SetTable(Table table)
        {
            _table = table;
        }

        /// <summary>
        /// Write the Column to the XmlStream
        /// </summary>
        /// <param name="writer">The writer to write to.</param>
        protected internal override void WriteXml(XmlWriter writer)
        {
            base.WriteXml(writer);
            // Only values that differ from the defaults (nullable true, hasDefault false,
            // autoIncrement false) are written. ReadXml must keep the same defaults, or
            // round-tripping through save and undo history changes the column.
            if (!Nullable)
                writer.WriteAttributeString(_NullableAttr, Nullable.ToString());
            if (HasDefault)
                writer.WriteAttributeString(_HasDefaultAttr, HasDefault.ToString());
            if (AutoIncrement)
                writer.WriteAttributeString(_AutoIncrementAttr, AutoIncrement.ToString());
            // The type is written after all column attributes because attributes must come before
            // any child content that the type may write.
            _type.WriteXml(writer);
        }

        /// <summary>
        /// Set the persistent data for this object.  This method is only for use
        /// from the actual persistency layer.
        /// </summary>
        /// <param name="reader">The reader.</param>
        protected internal override void ReadXml(XmlReader reader)
        {
            base.ReadXml(reader);
            // Missing attributes fall back to the same defaults that WriteXml omits. Present
            // values must parse as a Boolean, such as "True" or "False", or Boolean.Parse throws.
            string nullable = reader.GetAttribute(_NullableAttr);
            // The fields are set directly instead of through the properties, so reading these
            // flags raises no column-changed notification.
            _nullable = (nullable != null) ? System.Boolean.Parse(nullable) : true;
            string hasDefault = reader.GetAttribute(_HasDefaultAttr);
            _hasDefault = (hasDefault != null) ? System.Boolean.Parse(hasDefault) : false;
            string autoIncrement = reader.GetAttribute(_AutoIncrementAttr);
            _autoInc = (autoIncrement != null) ? System.Boolean.Parse(autoIncrement) : false;

            // The reader is moved past the column element's attributes onto the next tag, which is
            // expected to hold the type definition.
            XmlHelper.GoToNextTag(reader);
            _type.ReadXml(reader);
        }

        internal override void NotifyModified()
        {
            // Changes go unreported while Updating is true or while the column is not attached to
            // a table.
            if (!this.Updating && this.Table != null)
                this.Table.RaiseColumnChanged(this);
        }
    }

}
