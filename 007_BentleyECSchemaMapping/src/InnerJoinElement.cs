using System;

namespace Bentley.EC.SchemaMapping
    {
    /// <summary>
    /// class that contains members and methods to implement inner joins
    /// </summary>
    public class InnerJoinElement
        {
        /// <summary>
        /// first column to be joined
        /// </summary>
        readonly TableColumn _first = new TableColumn();
        /// <summary>
        /// second column to be joined
        /// </summary>
        readonly TableColumn _second = new TableColumn();
        /// <summary>
        /// initializes InnerJoinElement class members with empty columns
        /// </summary>
        public InnerJoinElement()
            {
            }
        /// <summary>
        /// initializes InnerJoinElement class members with passed inputs
        /// </summary>
        /// <param name="first">main table column name</param>
        /// <param name="second">inner join column name</param>
        public InnerJoinElement(TableColumn first, TableColumn second)
            {
            // Both checks keep the two columns non-null, so ToString, GetHashCode and Equals never
            // have to handle a missing column.
            if (null == first)
                throw new ArgumentNullException("first");
            if (null == second)
                throw new ArgumentNullException("second");

            // These replace the empty columns the field initializers created; the default
            // constructor keeps those empty columns.
            _first = first;
            _second = second;
            }
        /// <summary>
        /// gets the main table column name
        /// </summary>
        public TableColumn First
            {
            get { return _first; }
            }
        /// <summary>
        /// gets the inner join column name
        /// </summary>
        public TableColumn Second
            {
            get { return _second; }
            }
        /// <summary>
        /// converts object to string
        /// </summary>
        public override string ToString()
            {
            // The output is the two column texts joined by " == ", in stored order.
            return _first.ToString() + " == " + _second.ToString();
            }
        /// <summary>
        /// get hascode
        /// </summary>
        public override int GetHashCode()
            {
            // XOR gives the same result in either order, so (A,B) and (B,A) hash alike, as Equals
            // requires.
            return _first.GetHashCode() ^ _second.GetHashCode();
            }
        /// <summary>
        /// check whether two objects are equal
        /// </summary>
        /// <param name="obj">object to be compared with</param>
        public override bool Equals(object obj)
            {
            InnerJoinElement e = obj as InnerJoinElement;
            // A join matches another that links the same two columns in either order, so (A,B)
            // equals (B,A).
            return
                null != e
                && (
                    (e._first == this._first && e._second == this._second)
                    || (e._first == this._second && e._second == this._first)
                );
            }
        /// <summary>
        /// checks whether InnerJoinElement objects are equal.
        /// </summary>
        /// <param name="lhs">1st InnerJoinElement object</param>
        /// <param name="rhs">2nd InnerJoinElement object</param>
        public static bool operator ==(InnerJoinElement lhs, InnerJoinElement rhs)
            {
            // Two nulls count as equal. The casts to object stop the null tests from calling this
            // operator again.
            if (object.ReferenceEquals(lhs, rhs))
                return true;
            if ((object)lhs == null || (object)rhs == null)
                return false;
            return lhs.Equals(rhs);
            }
        /// <summary>
        /// checks whether InnerJoinElement objects are not equal.
        /// </summary>
        /// <param name="lhs">1st InnerJoinElement object</param>
        /// <param name="rhs">2nd InnerJoinElement object</param>
        public static bool operator !=(InnerJoinElement lhs, InnerJoinElement rhs)
            {
            // Built on == so the two operators can never disagree.
            return !(lhs == rhs);
            }
        }
    }
