/*
 * Models a primary key as an index of a table whose uniqueness is fixed and cannot be turned off.
 */
using System;
using Bentley.Exceptions;

namespace Bentley.EC.DBStructure
    {
    [CLSCompliant(false)]
    public class PrimaryKey : Index
        {
        /// <summary>
        /// Table and name go unchanged to the Index constructor.
        /// </summary>
        public PrimaryKey (Table table, string name) : base(table, name)
            {
            }
        /// <summary>
        /// Value is always true
        /// </summary>
        public override bool Unique
            {
            get
                {
                return true;
                }
            // Assignments are discarded, so setting Unique to false still leaves the getter
            // returning true.
            set
                {
                }
            }
        }
    }
