using System;
using System.Globalization;
using Bentley.EC.SchemaMapping;
using Bentley.EC.SchemaMapping.SQLBuilder;

namespace Bentley.EC.SQLAdapter
{
    /// <summary>
    /// Is intended to count instances contained in a database.
    /// </summary>
    [CLSCompliant(false)]
    public class InstanceCounter : IInstanceCounter
        {
        /// <summary>
        /// Set once in the constructor; the count is fixed when the object is built and never
        /// refreshed.
        /// </summary>
        private readonly int _count;                                //!< Number of instances.
        private readonly SQLAdapter _sqlAdapter;                    //!< SQL adapter.

        /// <summary>
        /// Gets the number of instances.
        /// </summary>
        /// <value>The count.</value>
        public int Count { get { return _count; } }

        /// <summary>
        /// Initializes a new instance of the <see cref="InstanceCounter"/> class.
        /// </summary>
        /// <param name="classMap">EC class map.</param>
        /// <param name="adapter">SQL adapter.</param>
        /// <param name="sqlBuilder">SQL Builder.</param>
        /// <param name="rootWhereTokenSequence">Root where token sequence.</param>
        public InstanceCounter(ECClassMap classMap, SQLAdapter adapter, SQLStatementBuilder sqlBuilder, TokenSequence rootWhereTokenSequence)
            {
            _sqlAdapter = adapter;
            StatementAndParams statementAndParams = sqlBuilder.GetCountStatement(classMap, rootWhereTokenSequence);
            DataReader reader = _sqlAdapter.ExecuteStatement(statementAndParams.Statement, statementAndParams.GetArrayOfParameters());

            // Stays zero when the count query returns no row.
            int count = 0;
            if (reader.Read())
                {
                // The provider may return the count as any numeric type, so it goes through its
                // invariant text form; a value above int.MaxValue makes int.Parse throw.
                count = int.Parse(reader[0].ToString(), CultureInfo.InvariantCulture);
                }
            // Closed before the count is stored, so the connection's reader is released even
            // though only one value is read.
            reader.Close();

            _count = count;
            }
        }
    }
