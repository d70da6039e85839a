using System;

namespace Bentley.EC.SchemaMapping
{
    /// <summary>
    /// This class represents a table column in a database providing a table 
    /// name and column name.
    /// </summary>
    public class TableColumn : ICloneable
    {
        private string _tableName;
        private string _columnName;
        /// <summary>
        /// Null whenever either part is null or empty, otherwise "table.column". UpdateFullName
        /// must run after every change to the parts, because equality and hashing read only this
        /// field.
        /// </summary>
        private string _fullName;       // contains full column name; it is used frequently to work with list and hashtable

        /// <summary>
        /// Constructor.
        /// Creates table column.
        /// </summary>
        /// <param name="tableName">Table name. Can be empty.</param>
        /// <param name="columnName">Column name. Can be empty.</param>
        public TableColumn(string tableName, string columnName)
        {
            _tableName = tableName;
            _columnName = columnName;
            UpdateFullName();
        }

        /// <summary>
        /// Constructor.
        /// Creates empty table column.
        /// </summary>
        public TableColumn()
        {
        }

        /// <summary>
        /// Constructor.
        /// Creates table column from its full name.
        /// </summary>
        public TableColumn(string fullName)
        {
            // The full name is split at its last dot, so "a.b.c" gives table "a.b" and column "c".
            FullName = fullName;
        }

        /// <summary>
        /// Copying constructor.
        /// </summary>
        /// <param name="c">Source of the copy.</param>
        public TableColumn(TableColumn c)
        {
            // Raw fields are copied, so null parts stay null here, unlike Clone.
            _tableName = c._tableName;
            _columnName = c._columnName;
            UpdateFullName();
        }

        /// <summary>
        /// Table name.
        /// </summary>
        public string TableName
        {
			// Replacing null with empty changes what ToString prints afterwards, but not FullName,
			// which is null for either.
			get { if (_tableName == null) _tableName = string.Empty; 
				return _tableName;
				}
            set
            {
                _tableName = value;
                UpdateFullName();
            }
        }

        /// <summary>
        /// column name.
        /// </summary>
		public string ColumnName
		{
			get { if (_columnName == null) _columnName = string.Empty;
				return _columnName;
			}
			set
			{
				_columnName = value;
				UpdateFullName();
			}
		}

        /// <summary>
        /// Is column empty.
        /// </summary>
        public bool Empty
        {
            get { return string.IsNullOrEmpty(_tableName) || string.IsNullOrEmpty(_columnName); }
        }

        /// <summary>
        /// Full name of the column (concatenated table name and column name).
        /// Is null if column is empty.
        /// </summary>
        public string FullName
        {
            get { return _fullName; }
            set
            {
                if (string.IsNullOrEmpty(value))
                {
                    // A null or empty full name leaves the column empty.
                    _tableName = null;
                    _columnName = null;
                }
                else
                {
                    int dotPos = value.LastIndexOf('.');
                    // Throws when there is no dot or it comes first. A trailing dot, as in "T.",
                    // gives an empty column name and no exception.
                    if (dotPos <= 0)
                        throw new FormatException("Incorrect TableColumn.FullName.");

                    _tableName = value.Substring(0, dotPos);
                    _columnName = value.Substring(dotPos + 1);
                }
                UpdateFullName();
            }
        }

        private void UpdateFullName()
        {
            if (Empty)
            {
                _fullName = null;
                return;
            }
            _fullName = _tableName + "." + _columnName;
        }

        #region Equality Members

        /// <summary>
        /// Checks if columns are belong to the same table and are the same.
        /// </summary>
        /// <param name="o">Column which is compared to the current object.</param>
        /// <returns>True if current object is the same as o and false otherwise.</returns>
        public override bool Equals(object o)
        {
            TableColumn other = o as TableColumn;
            // Compares by full name only, so any two empty columns are equal.
            return (other != null && string.Equals(other._fullName, _fullName));
        }
		
        /// <summary>
        /// Gets hash code for the current table column.
        /// </summary>
        public override int GetHashCode()
        {
            // Empty columns all hash to 0.
            return _fullName == null ? 0 : _fullName.GetHashCode();
        }

        public static bool operator ==(TableColumn lhs, TableColumn rhs)
        {
            // Also true when both are null. The casts below call the object comparison, so this
            // operator does not call itself.
            if (ReferenceEquals(lhs, rhs)) return true;
            if ((object)lhs == null || (object)rhs == null) return false;

            return lhs.Equals(rhs);
        }

        public static bool operator !=(TableColumn lhs, TableColumn rhs)
        {
            return !(lhs == rhs);
        }
        #endregion

        #region ICloneable Members

        /// <summary>
        /// Creates clone of the current class.
        /// </summary>
        /// <returns>Cloned table column.</returns>
        virtual public object Clone()
        {
            // Going through the getters turns null parts into empty strings in the copy.
            return new TableColumn(TableName, ColumnName);
        }

        /// <summary>
        /// Gets the full name of the current table and column.
        /// </summary>
        /// <returns>Full name of the column.</returns>
        public override string ToString()
        {
            // A null part prints a placeholder, while an empty part prints nothing.
            string s = "";
            if (_tableName == null)
            {
                s += "<table is not defined>";
            }
            else
            {
                s += _tableName;
            }
            s += ".";
            if (_columnName == null)
            {
                s += "<column is not defined>";
            }
            else
            {
                s += _columnName;
            }
            return s;
        }

        #endregion
    }
}
