using System.Collections;

namespace Bentley.EC.SchemaMapping
    {
    /// <summary>
    /// Collection of InnerJoinElements
    /// </summary>
    public class InnerJoinsCollection : CollectionBase
        {
        /// <summary>
        /// add element
        /// </summary>
        /// <param name="item">item to be added</param>
        public int Add(InnerJoinElement item)
            {
            // Returns the new element's index. CollectionBase rejects null with
            // ArgumentNullException.
            return List.Add(item);
            }
        /// <summary>
        /// insert element
        /// </summary>
        /// <param name="index">index where object has to be inserted</param>
        /// <param name="item">object to be added</param>
        public void Insert(int index, InnerJoinElement item)
            {
            // The index may range from 0 to Count; Count appends.
            List.Insert(index, item);
            }
        /// <summary>
        /// get item
        /// </summary>
        /// <param name="index">retrieve object of this index</param>
        /// <returns>object of the index</returns>
        public InnerJoinElement this[int index]
            {
            get
                {
                return this.List[index] as InnerJoinElement;
                }
            }
        /// <summary>
        /// remove element
        /// </summary>
        /// <param name="item">element to be removed</param>
        public void Remove(InnerJoinElement item)
            {
            // Removes the first element equal to item in either column order. It throws
            // ArgumentException when none matches.
            List.Remove(item);
            }
        /// <summary>
        /// add range of objects
        /// </summary>
        /// <param name="anotherCollection">objects to be added</param>
        public void AddRange(InnerJoinsCollection anotherCollection)
            {
            // Duplicates are not filtered. Passing this same collection throws, because it grows
            // while being enumerated.
            foreach (InnerJoinElement e in anotherCollection)
                this.Add(e);
            }
        }
    }
