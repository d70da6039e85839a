/*
 * Event argument types for notifications about named database objects: one wraps a single object,
 * one pairs two swapped objects, and one records an old and a new name. Each type stores its
 * constructor arguments in protected fields and exposes them through read-only properties, with no
 * null or equality checks. TableEventArgs and ColumnEventArgs add no members to
 * NameChangedEventArgs; they give handlers such as TableEventHandler their own distinct argument
 * type.
 */
using System;
using System.Data.Common;

namespace Bentley.EC.DBStructure
{
	#region NamedObjectEventArgs

    [CLSCompliant(false)]
	public class NamedObjectEventArgs: EventArgs
	{
		// Protected member variables.
		protected INamedObject namedObject;

		#region Public NamedObjectEventArgs functions

		/// <summary>
		/// Constructor.
		/// </summary>
		public NamedObjectEventArgs
		(
		INamedObject namedObject
		)
		{
			this.namedObject = namedObject;
		}

		/// <summary>
		/// Returns whatever INamedObject was passed in, whether or not it is a table; because the
		/// field is protected, a subclass can replace it.
		/// </summary>
		public INamedObject Table 
		{
			get
			{
				return namedObject;
			}
		}

		#endregion
	}

	#endregion

	#region NamedObjectSwappedEventArgs

    [CLSCompliant(false)]
    public class NamedObjectSwappedEventArgs : EventArgs
	{
		// Protected member variables.
		protected INamedObject firstNamedObject;
		protected INamedObject secondNamedObject;

		#region Public NamedObjectSwappedEventArgs functions

		/// <summary>
		/// Constructor.
		/// </summary>
		public NamedObjectSwappedEventArgs
		(
		INamedObject firstNamedObject,
		INamedObject secondNamedObject
		)
		{
			// The order is kept as given, and nothing checks that the two objects differ or are
			// non-null.
			this.firstNamedObject = firstNamedObject;
			this.secondNamedObject = secondNamedObject;
		}

		public INamedObject FirstNamedObject 
		{
			get
			{
				return firstNamedObject;
			}
		}

		public INamedObject SecondNamedObject 
		{
			get
			{
				return secondNamedObject;
			}
		}

		#endregion
	}

	#endregion

    #region NameChangedEventArgs
    [CLSCompliant(false)]
    public class NameChangedEventArgs : EventArgs
    {
        // Protected member variables.
        protected string oldName;
        protected string newName;

        #region Public NameChangedEventArgs functions

        public NameChangedEventArgs
            (
            string oldName,
            string newName
            )
        {
            // An unchanged name is accepted, so oldName may equal newName.
            this.oldName = oldName;
            this.newName = newName;
        }

        public string OldName
        {
            get
            {
                return oldName;
            }
        }

        public string NewName
        {
            get
            {
                return newName;
            }
        }

        #endregion
    }

    [CLSCompliant(false)]
    public class TableEventArgs : NameChangedEventArgs
    {
        #region Public TableEventArgs functions

        public TableEventArgs(string oldName, string newName) : base(oldName, newName)
        {
        }

        #endregion
    }

    [CLSCompliant(false)]
    public class ColumnEventArgs : NameChangedEventArgs
    {
        #region Public ColumnEventArgs functions

        public ColumnEventArgs(string oldName, string newName) : base(oldName, newName)
        {
        }

        #endregion
    }

	#endregion
}
