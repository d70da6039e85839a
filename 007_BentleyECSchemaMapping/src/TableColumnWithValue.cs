namespace Bentley.EC.SchemaMapping
{
    /// <summary>
    /// This class represents a table column in a database and its value.
    /// Class instances provide value tracking, i.e. they are mutable.
    /// </summary>
    public class TableColumnWithValue : TableColumn
    {
        /// <summary>
        /// Not used by Equals or GetHashCode, so two columns that differ only in value are equal.
        /// </summary>
        private string _value;

        #region Constructors

        /// <summary>
        /// Constructor.
        /// Creates empty table column with value.
        /// </summary>
        public TableColumnWithValue()
            : base()
        {
        }

        /// <summary>
        /// Constructor.
        /// Creates table column with value from existing table column with value.
        /// </summary>
        public TableColumnWithValue(TableColumnWithValue tcwv)
            : this(tcwv.TableName, tcwv.ColumnName, tcwv.Value)
        {
        }

        /// <summary>
        /// Constructor.
        /// Creates table column with value from table name and column name.
        /// </summary>
        public TableColumnWithValue(string tableName, string columnName)
            : base(tableName, columnName)
        {
        }

        /// <summary>
        /// Constructor.
        /// Creates table column with value from table name, column name
        /// and its value.
        /// </summary>
        public TableColumnWithValue(string tableName, string columnName,
            string value)
            : this(tableName, columnName)
        {
            // Set after the base constructor has set the names and full name. The value may be
            // null.
            _value = value;
        }

        #endregion

        /// <summary>
        /// Value.
        /// </summary>
        public string Value
        {
            get
            {
                return _value;
            }
            set
            {
                _value = value;
            }
        }

        /// <summary>
        /// Method creates clone of the current table column with value.
        /// </summary>
        /// <returns>The clone.</returns>
        override public object Clone()
        {
            // The copy keeps the value. Its names come through the getters, so the source's null
            // parts become empty strings in the source and in the copy.
            return new TableColumnWithValue(this);
        }
    }
}
