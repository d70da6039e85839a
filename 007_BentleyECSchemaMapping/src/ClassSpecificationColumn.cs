using System;
using System.Globalization;

namespace Bentley.EC.SchemaMapping
{
    /// <summary>
    /// A triple of table name, column name and value that describes a class in ECDb.
    /// </summary>
    public class ClassSpecificationColumn : TableColumnWithValue
    {
        private ValueComparisonOperation _operation;

        public ClassSpecificationColumn() {}
        /// <summary>
        /// Copy constructor
        /// </summary>
        /// <param name="csc">object to clone</param>
        public ClassSpecificationColumn(ClassSpecificationColumn csc) : base(csc.TableName, csc.ColumnName, csc.Value)
        {
            // The base constructor copies table, column and value, and this copies the comparison
            // operator, so the clone carries all four.
            this._operation = csc.ComparisonOperation;
        }
        /// <summary>
        /// By default '=', can be e.g. '&lt;' or 'IS NULL'
        /// </summary>
        public ValueComparisonOperation ComparisonOperation
        {
            get { return _operation; }
            set { _operation = value; }
        }

        public static ValueComparisonOperation ComparisonOperationFromString(string s)
        {
            // Upper-cases invariantly and turns spaces into underscores, so "is null" becomes
            // "IS_NULL". An unknown name makes Enum.Parse throw, and a null string fails on
            // ToUpper.
            return (ValueComparisonOperation) Enum.Parse(typeof(ValueComparisonOperation),
                s.ToUpper(CultureInfo.InvariantCulture).Replace(' ', '_'));
        }

        public static string ComparisonOperationToString(ValueComparisonOperation vco)
        {
            // Inverse of ComparisonOperationFromString: IS_NULL becomes "is null", so the two
            // round-trip.
            return vco.ToString().ToLower(CultureInfo.InvariantCulture).Replace('_', ' ');
        }

        public override string ToString()
        {
            // Produces "<FullName> <operator text> <Value>", with the operator written in lower
            // case with spaces.
            return FullName + " " + ComparisonOperationToString(ComparisonOperation) + " " + Value;
        }

        public override object Clone()
        {
            return new ClassSpecificationColumn(this);
        }
    }
}
