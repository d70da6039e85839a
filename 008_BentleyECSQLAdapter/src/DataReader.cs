using System.Data.Common;

namespace Bentley.EC.SQLAdapter
{
    /// <summary>
    /// Implements an interface similar to ADO.NET DataReader. But gets attached to the adapter that created
    /// it and take control of freeing the connection.
    /// </summary>
    public class DataReader
    {
        /// <summary>
        /// The wrapped reader; every member of this class forwards to it, so its provider decides
        /// ordinal ranges and how a missing name or index fails.
        /// </summary>
        private readonly DbDataReader _dataReader;
        /// <summary>
        /// The adapter that created this reader and owns the connection it reads from.
        /// </summary>
        private readonly SQLAdapter _adapter;
        
        /// <summary>
        /// Initializes a new instance of the <see cref="DataReader"/> class.
        /// </summary>
        /// <param name="adapter">The adapter.</param>
        /// <param name="dataReader">The data reader.</param>
        public DataReader(SQLAdapter adapter, DbDataReader dataReader)
        {
            _dataReader = dataReader;
            _adapter = adapter;
        }
        
        /// <summary>
        /// Reads the next row.
        /// </summary>
        public bool Read()
        {
            // Returns false once rows are exhausted; indexers are only meaningful after a call
            // that returned true.
            return _dataReader.Read();
        }

        /// <summary>
        /// Gets a value indicating whether this <see cref="DataReader"/> is closed.
        /// </summary>
        /// <value><c>true</c> if closed; otherwise, <c>false</c>.</value>
        public bool IsClosed
        {
            get
            {
                return _dataReader.IsClosed;
            }
        }
        /// <summary>
        /// Closes this instance.
        /// </summary>
        public void Close()
        {
            _dataReader.Close();
            // Closing the reader alone would leave the adapter's connection held; the adapter must
            // be told to free it, and only after the underlying reader is closed.
            _adapter.FreeConnection(this);
        }

        /// <summary>
        /// Gets the value at the specified index.
        /// </summary>
        public object this[int index]
        {
            get
            {
                // Index is zero based and must be below FieldCount.
                return _dataReader[index];
            }
        }
        
        /// <summary>
        /// Gets the value of the specified column.
        /// </summary>
        public object this[string name]
        {
            get
            {
                return _dataReader[name];
            }
        }

        /// <summary>
        /// Gets the number of fields in the current row
        /// </summary>
        public int FieldCount
        {
            get
            {
                return _dataReader.FieldCount;
            }
        }
        
        /// <summary>
        /// Gets the ordinal.
        /// </summary>
        /// <param name="name">The name of the field for which to get the field oridinal.</param>
        /// <returns>the zero based index of the specified field.</returns>
        public int GetOrdinal(string name)
        {
            // Ordinal can be cached once and used with the integer indexer for every row.
            return _dataReader.GetOrdinal(name);
        }

        /// <summary>
        /// Gets the name.
        /// </summary>
        /// <param name="index">The index of the field for which to get the field name.</param>
        /// <returns>The name of the specified field.</returns>
        public string GetName(int index)
        {
            return _dataReader.GetName(index);
        }
        
        /// <summary>
        /// Gets the type of the data.
        /// </summary>
        /// <param name="index">The index of the field for which to get the type name.</param>
        /// <returns>The provider-specific field type name.</returns>
        public string  GetDataTypeName(int index)
        {
            return _dataReader.GetDataTypeName(index);
        }

    }
}
