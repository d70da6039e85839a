using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace Bentley.EC.SchemaMapping.SQLBuilder
    {
    /// <summary>
    /// One piece of a WHERE clause. Tokens are turned into SQL text by <see cref="TokenSequence.ToSql"/>;
    /// values become "?" parameters, in the order they appear.
    /// </summary>
    public abstract class Token
        {
        internal abstract void AppendSql (StringBuilder sql, List<object> parameters);
        }

    /// <summary>A "(" or ")".</summary>
    public class BracketToken : Token
        {
        private readonly bool m_open;
        public BracketToken (bool open) { m_open = open; }
        internal override void AppendSql (StringBuilder sql, List<object> parameters) { sql.Append (m_open ? "(" : ")"); }
        }

    /// <summary>AND, OR or NOT between criteria.</summary>
    public class LogicalOperatorToken : Token
        {
        private readonly string m_operator;
        public LogicalOperatorToken (string op) { m_operator = op.Trim ().ToUpperInvariant (); }
        public string Operator { get { return m_operator; } }
        internal override void AppendSql (StringBuilder sql, List<object> parameters) { sql.Append (' ').Append (m_operator).Append (' '); }
        }

    /// <summary>A TABLE.COLUMN operand.</summary>
    public class TableColumnToken : Token
        {
        private readonly TableColumn m_column;
        public TableColumnToken (TableColumn column) { m_column = column; }
        public TableColumn Column { get { return m_column; } }
        internal override void AppendSql (StringBuilder sql, List<object> parameters) { sql.Append (m_column.FullName); }
        }

    /// <summary>A comparison operator; the values that follow it are its right side.</summary>
    public class RelationalOperatorToken : Token
        {
        private readonly ValueComparisonOperation m_operator;
        public RelationalOperatorToken (ValueComparisonOperation op) { m_operator = op; }
        public ValueComparisonOperation Operator { get { return m_operator; } }

        internal static string ToSql (ValueComparisonOperation op)
            {
            switch (op)
                {
                case ValueComparisonOperation.EQUAL: return "=";
                case ValueComparisonOperation.NOT_EQUAL: return "<>";
                case ValueComparisonOperation.IS_NULL: return "IS NULL";
                case ValueComparisonOperation.IS_NOT_NULL: return "IS NOT NULL";
                case ValueComparisonOperation.LIKE: return "LIKE";
                case ValueComparisonOperation.NOT_LIKE: return "NOT LIKE";
                case ValueComparisonOperation.ANY_OF: return "IN";
                case ValueComparisonOperation.NONE_OF: return "NOT IN";
                case ValueComparisonOperation.GREATER_THAN: return ">";
                case ValueComparisonOperation.LESS_THAN: return "<";
                case ValueComparisonOperation.GREATER_OR_EQUAL_TO: return ">=";
                case ValueComparisonOperation.LESS_OR_EQUAL_TO: return "<=";
                default: throw new SQLStatementBuilderException ("Unknown comparison operation " + op);
                }
            }

        internal override void AppendSql (StringBuilder sql, List<object> parameters) { sql.Append (' ').Append (ToSql (m_operator)).Append (' '); }
        }

    /// <summary>One value, passed as a parameter.</summary>
    public class ValueToken : Token
        {
        private readonly object m_value;
        public ValueToken (object value) { m_value = value; }
        public object Value { get { return m_value; } }
        internal override void AppendSql (StringBuilder sql, List<object> parameters)
            {
            sql.Append ('?');
            parameters.Add (m_value);
            }
        }

    /// <summary>A list of values, written as (?, ?, ...).</summary>
    public class ValuesListToken : Token
        {
        private readonly List<object> m_values;
        public ValuesListToken (List<object> values) { m_values = values; }
        public List<object> Values { get { return m_values; } }
        internal override void AppendSql (StringBuilder sql, List<object> parameters)
            {
            sql.Append ('(');
            for (int i = 0; i < m_values.Count; i++)
                {
                sql.Append (i == 0 ? "?" : ", ?");
                parameters.Add (m_values[i]);
                }
            sql.Append (')');
            }
        }

    /// <summary>
    /// A reference to an EC property (or INSTANCE_ID) by name, as the query layer writes it; the SQL
    /// adapter replaces it and the operator and values after it with the property's columns.
    /// </summary>
    public class PropertyMappingReferenceToken : Token
        {
        private readonly string m_propertyName;
        public PropertyMappingReferenceToken (string propertyName) { m_propertyName = propertyName; }
        public string PropertyName { get { return m_propertyName; } }
        internal override void AppendSql (StringBuilder sql, List<object> parameters)
            {
            throw new SQLStatementBuilderException (string.Format (CultureInfo.InvariantCulture,
                "The reference to the property \"{0}\" has not been replaced by its columns.", m_propertyName));
            }
        }

    /// <summary>
    /// A parameter whose value is the value of a column of the instance being written; the writer
    /// resolves it from the instance (the token itself stands in the statement's parameters).
    /// </summary>
    public class ColumnValueReferenceToken : Token
        {
        private readonly TableColumn m_column;
        public ColumnValueReferenceToken (TableColumn column) { m_column = column; }
        public TableColumn ReferencedColumn { get { return m_column; } }
        internal override void AppendSql (StringBuilder sql, List<object> parameters)
            {
            sql.Append ('?');
            parameters.Add (this);
            }
        public override string ToString () { return "{" + m_column.FullName + "}"; }
        }

    /// <summary>
    /// A WHERE clause (or a part of one) as a list of tokens, built by the query layer and the SQL
    /// adapter and turned into SQL text with parameters by the statement builder.
    /// </summary>
    public class TokenSequence : IEnumerable<Token>
        {
        private readonly List<Token> m_tokens = new List<Token> ();

        public int Length { get { return m_tokens.Count; } }

        public Token this[int index] { get { return m_tokens[index]; } }

        public void AppendToken (Token token) { m_tokens.Add (token); }

        public void AppendSequence (TokenSequence sequence)
            {
            if (null != sequence)
                m_tokens.AddRange (sequence.m_tokens);
            }

        public void AppendOpenBracket () { m_tokens.Add (new BracketToken (true)); }

        public void AppendCloseBracket () { m_tokens.Add (new BracketToken (false)); }

        public void AppendLogicalOperator (string op) { m_tokens.Add (new LogicalOperatorToken (op)); }

        public void AppendTableColumn (TableColumn column) { m_tokens.Add (new TableColumnToken (column)); }

        public void AppendRelationalOperator (ValueComparisonOperation op) { m_tokens.Add (new RelationalOperatorToken (op)); }

        public void AppendValue (object value) { m_tokens.Add (new ValueToken (value)); }

        public void AppendValues (IEnumerator values)
            {
            List<object> list = new List<object> ();
            while (values.MoveNext ())
                list.Add (values.Current);
            AppendValuesList (list);
            }

        public void AppendValuesList (List<object> values) { m_tokens.Add (new ValuesListToken (values)); }

        public void AppendPropertyReference (string propertyName) { m_tokens.Add (new PropertyMappingReferenceToken (propertyName)); }

        /// <summary>Appends "(sequence)", after an OR when this sequence is not empty.</summary>
        public void OrWhere (TokenSequence sequence)
            {
            if (null == sequence || 0 == sequence.Length)
                return;
            if (Length > 0)
                AppendLogicalOperator ("OR");
            AppendOpenBracket ();
            AppendSequence (sequence);
            AppendCloseBracket ();
            }

        /// <summary>The SQL text, with a "?" for each value; the values are added to parameters in order.</summary>
        public string ToSql (List<object> parameters)
            {
            StringBuilder sql = new StringBuilder ();
            foreach (Token token in m_tokens)
                token.AppendSql (sql, parameters);
            return sql.ToString ();
            }

        /// <summary>The SQL text with the values written in place of their parameters.</summary>
        public override string ToString ()
            {
            List<object> parameters = new List<object> ();
            StringBuilder text = new StringBuilder ();
            foreach (Token token in m_tokens)
                {
                PropertyMappingReferenceToken reference = token as PropertyMappingReferenceToken;
                if (null != reference)
                    text.Append ('[').Append (reference.PropertyName).Append (']');
                else
                    token.AppendSql (text, parameters);
                }
            return StatementAndParams.Preview (text.ToString (), parameters);
            }

        public IEnumerator<Token> GetEnumerator () { return m_tokens.GetEnumerator (); }

        IEnumerator IEnumerable.GetEnumerator () { return GetEnumerator (); }
        }
    }
