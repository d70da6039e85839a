using System;
using System.Collections.Generic;
using System.Collections;
using System.Xml.Serialization;
using System.Xml.Schema;
using System.Linq;

namespace Bentley.EC.SchemaMapping
{
    /// <summary>
    /// Represents the columns used in external data fetching
    /// </summary>
    public class XData // Extended Data
    {
        /// <summary>
        /// A public field with no checks, so callers may change it at any time without affecting
        /// the selected columns.
        /// </summary>
        public XDataSupportTypes FetchMode;
        /// <summary>
        /// Readonly so the collection object is never swapped out; its contents change only through
        /// AddColumn and RemoveColumn.
        /// </summary>
        private readonly ListOfColumns _selectedColumns = new ListOfColumns();
        /// <summary>
        /// collection of selected columns
        /// </summary>
        public IEnumerable<TableColumn> SelectedColumns
        {
            // Returns the list itself rather than a copy, so a caller holding this may see later
            // additions and removals.
            get { return _selectedColumns; }
        }
        /// <summary>
        /// parameterized function to determine whether a column is selected or not
        /// </summary>
        public bool ColumnIsSelected(TableColumn tc)
        {
            // Equality is whatever ListOfColumns.Contains uses for TableColumn.
            return _selectedColumns.Contains(tc);
        }
        /// <summary>
        /// Adding a column to the selectedColumns only when ColumnIsSelected(tc) is false
        /// </summary>
        public void AddColumn(TableColumn tc)
        {
                // The check before adding keeps each column in the list at most once; adding the
                // same column again does nothing.
                if (!ColumnIsSelected(tc))
                {
                    _selectedColumns.Add(tc);
                }
        }
        /// <summary>
        /// Removing a column from the selectedColumns only when ColumnIsSelected(tc) is true
        /// </summary>
        public void RemoveColumn(TableColumn tc)
        {
                // Removing a column that is not selected does nothing instead of raising an error.
                if (ColumnIsSelected(tc))
                {
                    _selectedColumns.Remove(tc);
                }
        }
        /// <summary>
        /// number of columns in Selected Columns
        /// </summary>
        public int NumberOfSelectedColumns
        {
            // Always equal to the number of distinct columns added and not yet removed.
            get { return _selectedColumns.Count; }
        }
    }
}
