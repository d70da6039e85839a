using System;

namespace Bentley.EC.SchemaMapping
    {
    /// <summary>
    /// Comparison operations
    /// </summary>
    public enum ValueComparisonOperation
        {
        #region Value Comparison Operations
        /// <summary>
        /// Denote <c>TABLE.COLUMN = VALUE</c> comparison.
        /// </summary>
        /// <remarks>
        /// This operation will match rows where <c>column</c> equals
        /// value specified by a corresponding <c>D_Value</c> object put into
        /// the <c>Arguments</c> collection (which will be escaped/formatted
        /// automatically).
        /// </remarks>
        EQUAL = 0,
        /// <summary>
        /// Denote <c>TABLE.COLUMN != VALUE</c> comparison.
        /// </summary>
        /// <remarks>
        /// This operation will match rows where <c>column</c> has any value except
        /// the value specified by a corresponding <c>D_Value</c> object put into
        /// the <c>Arguments</c> collection (which will be escaped/formatted
        /// automatically).
        /// </remarks>
        NOT_EQUAL = 1,
        /// <summary>
        /// Denote <c>TABLE.COLUMN == NULL</c> comparison.
        /// </summary>
        /// <remarks>
        /// This operation will match rows where <c>column</c> has NULL value.
        /// </remarks>
        IS_NULL = 2,
        /// <summary>
        /// Denote <c>TABLE.COLUMN != NULL</c> comparison.
        /// </summary>
        /// <remarks>
        /// This operation will match rows where <c>column</c> is not NULL.
        /// </remarks>
        IS_NOT_NULL = 3,
        /// <summary>
        /// Denote <c>TABLE.COLUMN LIKE VALUE</c> comparison (Pattern Matching).
        /// </summary>
        /// <remarks>
        /// This operation will match rows where <c>column</c> value matches
        /// given name pattern. Name pattern is the value specified by a corresponding
        /// <c>D_Value</c> object put into the <c>Arguments</c> collection
        /// (which will be escaped/formatted automatically). Note that different
        /// data providers employ different name pattern formats.
        /// </remarks>
        LIKE = 4,
        /// <summary>
        /// Denote <c>TABLE.COLUMN NOT LIKE VALUE</c> comparison (Pattern Matching).
        /// </summary>
        ///
        /// <remarks>
        /// This operation will match rows where <c>column</c> does not match
        /// given name pattern. Name pattern is the value specified by a corresponding
        /// <c>D_Value</c> object put into the <c>Arguments</c> collection
        /// (which will be escaped/formatted automatically). Note that different
        /// data providers employ different name pattern formats.
        /// </remarks>
        NOT_LIKE = 5,
        /// <summary>
        /// Denote <c>TABLE.COLUMN IN [VALUE_1, VALUE_2, ... VALUE_N]</c> comparison.
        /// </summary>
        /// <remarks>
        /// This operation will match rows where <c>column</c> has any value
        /// from the values specified by D_Value objects put into the
        /// <c>Arguments</c> collection (which will be escaped/formatted automatically).
        /// </remarks>
        ANY_OF = 6,
        /// <summary>
        /// Denote <c>TABLE.COLUMN NOT IN [VALUE_1, VALUE_2, ... VALUE_N]</c> comparison.
        /// </summary>
        /// <remarks>
        /// This operation will match rows where <c>column</c> has none of
        /// the values specified by D_Value objects put into the <c>Arguments</c>
        /// collection (which will be escaped/formatted automatically).
        /// </remarks>
        NONE_OF = 7,
        /// <summary>
        /// Denote <c>TABLE.COLUMN &gt; VALUE</c> comparison.
        /// </summary>
        /// <remarks>
        /// This operation will match rows where <c>column</c> value is greater than
        /// value specified by a corresponding <c>D_Value</c> object put into
        /// the <c>Arguments</c> collection (which will be escaped/formatted
        /// automatically).
        /// </remarks>
        GREATER_THAN = 8,
        /// <summary>
        /// Denote <c>TABLE.COLUMN &lt; VALUE</c> comparison.
        /// </summary>
        /// <remarks>
        /// This operation will match rows where <c>column</c> value is less than
        /// value specified by a corresponding <c>D_Value</c> object put into
        /// the <c>Arguments</c> collection (which will be escaped/formatted
        /// automatically).
        /// </remarks>
        LESS_THAN = 9,
        /// <summary>
        /// Denote <c>TABLE.COLUMN &gt;= VALUE</c> comparison.
        /// </summary>
        /// <remarks>
        /// This operation will match rows where <c>column</c> value is greater than
        /// or equal to the value specified by a corresponding <c>D_Value</c> object
        /// put into the <c>Arguments</c> collection (which will be escaped/formatted
        /// automatically).
        /// </remarks>
        GREATER_OR_EQUAL_TO = 10,
        /// <summary>
        /// Denote <c>TABLE.COLUMN &lt;= VALUE</c> comparison.
        /// </summary>
        /// <remarks>
        /// This operation will match rows where <c>column</c> value is less than
        /// or equal to the value specified by a corresponding <c>D_Value</c> object
        /// put into the <c>Arguments</c> collection (which will be escaped/formatted
        /// automatically).
        /// </remarks>
        LESS_OR_EQUAL_TO = 11,
        #endregion
        }
    }
