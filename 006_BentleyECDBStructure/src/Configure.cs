using System;

namespace Bentley.EC.DBStructure
{
    /// <summary>
    /// Data type of a database column.
    /// </summary>
    public class ColumnType
    {
        private const string _TypeTag = "Type";
        private const string _DbTypeAttr = "dbType";
        private const string _MaxLengthAttr = "maxLength";
        private const string _PrecisionAttr = "precision";
        private const string _ScaleAttr = "scale";

        private Bentley.EC.DBStructure.Column _column;

        private int _precision;
        private int _scale;
        private int _maxLength;
        private System.Data.DbType _dbType;

        internal void SetColumn(Bentley.EC.DBStructure.Column column)
        {
            _column = column;
        }

        /// <summary>
        /// Data type for the value in the column
        /// </summary>
        public System.Type Type
        {
            get
            {
                switch (_dbType)
                {
                    case System.Data.DbType.AnsiString:
                    case System.Data.DbType.String:
                    case System.Data.DbType.AnsiStringFixedLength:
                    case System.Data.DbType.StringFixedLength:
                        return typeof(string);
                    case System.Data.DbType.Boolean:
                        return typeof(bool);
                    case System.Data.DbType.Byte:
                        return typeof(byte);
                    case System.Data.DbType.SByte:
                        return typeof(sbyte);
                    case System.Data.DbType.Int16:
                        return typeof(short);
                    case System.Data.DbType.UInt16:
                        return typeof(ushort);
                    case System.Data.DbType.Int32:
                        return typeof(int);
                    case System.Data.DbType.UInt32:
                        return typeof(uint);
                    case System.Data.DbType.Int64:
                        return typeof(long);
                    case System.Data.DbType.UInt64:
                        return typeof(ulong);
                    case System.Data.DbType.Single:
                        return typeof(float);
                    case System.Data.DbType.Double:
                        return typeof(double);
                    case System.Data.DbType.Decimal:
                    case System.Data.DbType.VarNumeric:
                        // With no precision the numeric type is treated as floating point, so a
                        // bare Decimal column maps to double rather than decimal.
                        if (Precision == 0)
                        {
                            return typeof(double);
                        }
                        // Whole-number columns are narrowed to the smallest integral type whose
                        // digit count holds the precision; for example precision 4 and scale 0
                        // give short, and precision 15 gives long. Precision above 18 or any
                        // nonzero scale falls through to decimal.
                        if (Scale == 0)
                        {
                            // A single digit with no fractional part is read as a flag, so
                            // precision 1 maps to bool, not byte.
                            if (Precision == 1)
                            {
                                return typeof(bool);
                            }
                            if (Precision <= 2)
                            {
                                return typeof(byte);
                            }
                            if (Precision <= 4)
                            {
                                return typeof(short);
                            }
                            if (Precision <= 9)
                            {
                                return typeof(int);
                            }
                            if (Precision <= 18)
                            {
                                return typeof(long);
                            }
                        }
                        return typeof(decimal);
                    case System.Data.DbType.Currency:
                        return typeof(decimal);
                    case System.Data.DbType.Date:
                    case System.Data.DbType.DateTime:
                    case System.Data.DbType.Time:
                        return typeof(DateTime);
                    case System.Data.DbType.Binary:
                        return typeof(byte[]);
                    case System.Data.DbType.Guid:
                        return typeof(Guid);
                    // DbType members not listed above, such as Object or Xml, are exposed as
                    // string.
                    default:
                        return typeof(string);
                }
            }
        }


        /// <summary>
        /// Precision for the current type.
        ///<para>Valid only for floating-point types (double, decimal)</para>
        /// </summary>
        public int Precision
        {
            get { return _precision; }
            set
            {
                _precision = value;
                // Every setter reports the change to the owning column, if one is attached, so the
                // database events fire on edits.
                NotifyModified();
            }
        }

        /// <summary>
        /// Scale for the current type.
        ///<para>Valid only for decimal type.</para>
        /// </summary>
        public int Scale
        {
            get { return _scale; }
            set
            {
                _scale = value;
                NotifyModified();
            }
        }

        /// <summary>
        /// Database data type
        /// (supported data types are defined by DbType class of System.Data).
        /// </summary>
        public System.Data.DbType DbType
        {
            get { return _dbType; }
            set
            {
                _dbType = value;
                NotifyModified();
            }
        }

        /// <summary>
        /// Returns all information about the ColumnType in the
        /// XML format.
        /// </summary>
        public string FullDescription
        {
            get
            {
                System.IO.StringWriter stringWriter = new System.IO.StringWriter();
                System.Xml.XmlTextWriter xmlWriter = new System.Xml.XmlTextWriter(stringWriter);

                WriteXml(xmlWriter);
                return stringWriter.ToString();
            }
        }

        /// <summary>
        /// Checks whether the DbType instance has Precision and can be set on this object.
        /// </summary>
        /// <returns></returns>
        public bool HavePrecision()
        {
            return DbType == System.Data.DbType.Decimal || DbType == System.Data.DbType.VarNumeric || DbType == System.Data.DbType.Currency;
        }

        /// <summary>
        /// String version of the dbType
        /// </summary>
        public string DbTypeStr
        {
            get { return _dbType.ToString(); }
            set
            {
                // Enum.Parse is case-sensitive here and throws on a name that is not a DbType
                // member.
                _dbType = (System.Data.DbType)Enum.Parse(typeof(System.Data.DbType), value);
                NotifyModified();
            }
        }

        /// <summary>
        /// Max. length of a string or binary column
        /// </summary>
        public int MaxLength
        {
            get { return _maxLength; }
            set
            {
                _maxLength = value;
                NotifyModified();
            }
        }

        /// <summary>
        /// A ColumnType that is not yet attached to a column is edited silently.
        /// </summary>
        private void NotifyModified()
        {
            if (_column != null)
            {
                _column.NotifyModified();
            }
        }

        /// <summary>
        /// Write ColumnType definition to XML
        /// </summary>
        protected internal void WriteXml(System.Xml.XmlWriter writer)
        {
            writer.WriteStartElement(_TypeTag);
            writer.WriteAttributeString(_DbTypeAttr, DbType.ToString());
            // Zero is the default, so a zero or negative length is omitted from the XML and reads
            // back as 0.
            if (MaxLength > 0)
            {
                writer.WriteAttributeString(_MaxLengthAttr, MaxLength.ToString());
            }
            // Precision and scale are written only for Decimal, VarNumeric and Currency. Values set on other
            // types are dropped, so they do not survive a save and reload and do not affect
            // Compare.
            if (HavePrecision())
            {
                if (Precision > 0)
                {
                    writer.WriteAttributeString(_PrecisionAttr, Precision.ToString());
                }
                if (Scale > 0)
                {
                    writer.WriteAttributeString(_ScaleAttr, Scale.ToString());
                }
            }
            writer.WriteEndElement();
        }

        /// <summary>
        /// Reads ColumnType definition from XML
        /// </summary>
        protected internal void ReadXml(System.Xml.XmlReader reader)
        {
            XmlHelper.CheckNodeName(reader, _TypeTag);

            // The type goes through the DbType setter, but length, precision and scale are
            // assigned to the fields directly, so reading raises at most one change notification.
            // An attribute that is absent resets its field to 0 instead of keeping the previous
            // value.
            DbType = (System.Data.DbType)Enum.Parse(typeof(System.Data.DbType), XmlHelper.GetAttribute(reader, _DbTypeAttr, true));
            string maxLength = reader.GetAttribute(_MaxLengthAttr);
            _maxLength = (maxLength != null ? int.Parse(maxLength) : 0);
            string precision = reader.GetAttribute(_PrecisionAttr);
            _precision = (precision != null ? int.Parse(precision) : 0);
            string scale = reader.GetAttribute(_ScaleAttr);
            _scale = (scale != null ? int.Parse(scale) : 0);

            XmlHelper.GoToNextTag(reader);
        }

        /// <summary>
        /// Compare between two ColumnTypes and report whether
        /// they are semantically equivalent.
        /// </summary>
        /// <param name="t1"></param>
        /// <param name="t2"></param>
        /// <returns></returns>
        public static bool Compare(ColumnType t1, ColumnType t2)
        {
            // Equality is judged on the serialized XML, so any difference that WriteXml leaves out
            // is ignored. For example, two Int32 types that differ only in Precision compare
            // equal. Neither argument may be null.
            string s1, s2;

            System.IO.StringWriter stringWriter = new System.IO.StringWriter();
            System.Xml.XmlTextWriter xmlWriter = new System.Xml.XmlTextWriter(stringWriter);
            t1.WriteXml(xmlWriter);
            s1 = stringWriter.ToString();

            stringWriter = new System.IO.StringWriter();
            xmlWriter = new System.Xml.XmlTextWriter(stringWriter);
            t2.WriteXml(xmlWriter);
            s2 = stringWriter.ToString();

            return s1 == s2;
        }


        /// <summary>
        /// Converts the value which does not have correct type but can be converted to correct ColumnType into ColumnType.
        /// </summary>
        /// <param name="valueWithIncorrectType"></param>
        /// <returns></returns>
        public Object ConvertValue(Object valueWithIncorrectType)
        {
            if (valueWithIncorrectType == null)
            {
                return null;
            }

            // The target type comes from Type, so the result depends on DbType, Precision and
            // Scale together.
            Type type = Type;

            if (type.Equals(typeof(string)))
            {
                return valueWithIncorrectType.ToString();
            }
            else if (type.Equals(typeof(Guid)))
            {
                // The Guid constructor throws FormatException when the text is not a valid Guid.
                return new Guid(valueWithIncorrectType.ToString());
            }
            else if (type.Equals(typeof(Byte[])))
            {
                // Binary values are returned unchanged, without any check that they really are
                // byte arrays.
                return valueWithIncorrectType;
            }
            else if (type.Equals(typeof(Int32)) && valueWithIncorrectType is String && (String)valueWithIncorrectType == Boolean.TrueString)
            {
                return 1;
            }
            else if (type.Equals(typeof(Int32)) && valueWithIncorrectType is String && (String)valueWithIncorrectType == Boolean.FalseString)
            {
                return 0;
            }
            else
            {
                // Other mismatches rely on IConvertible. This throws InvalidCastException,
                // FormatException or OverflowException when the value cannot be converted, for
                // example 300 into a byte column.
                return Convert.ChangeType(valueWithIncorrectType, Type);
            }
        }
    }

    /// <summary>
    /// Helper class implementing functionality for database type categories (strings, decimal numbers etc.).
    /// <para>
    /// Beside providing features for classifying subtypes of DbType enumeration its also substitutes
    /// the missing Enum methods like getEnumCount().
    /// </para>
    /// </summary>
    public sealed class DbTypeClassesHelper
    {
        /// <summary>
        /// private ctor because there is no point in creating an instance.
        /// </summary>
        private DbTypeClassesHelper()
        {
        }

        /// <summary>
        /// Specifes whether the type is derived from public .NET type String.
        /// </summary>
        /// <param name="type">DbType instance</param>
        /// <returns>true -> type is derived from public .NET type String</returns>
        public static bool IsString(System.Data.DbType type)
        {
            // Both fixed-length and variable-length string types, ANSI and Unicode, count as
            // strings.
            return (type == System.Data.DbType.AnsiString) ||
            (type == System.Data.DbType.AnsiStringFixedLength) ||
            (type == System.Data.DbType.String) ||
            (type == System.Data.DbType.StringFixedLength);
        }
    }
}
