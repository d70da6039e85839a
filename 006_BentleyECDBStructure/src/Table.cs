using System;
using System.Xml;

namespace Bentley.EC.DBStructure
{
	/// <summary>
	/// Represents a table of a database structure with its columns, keys and indexes.
	/// </summary>
	[CLSCompliant(false)]
	public class Table : NamedObject
	{
		/// <summary>
		/// These names form the XML layout that WriteXml and ReadXml must agree on.
		/// </summary>
		private	const		string			_PatternAttr = "namePattern";		
		private	const		string			_ColumnsTag = "Columns";
		private	const		string			_IndexesTag = "Indexes";
		private const		string			_ForeignKeysTag = "ForeignKeys";

		private		Database						_database;
		private		ColumnCollection			_columns;
		private		PrimaryKeyCollection		_pkCollection;
		private		IndexCollection				_indexes;
		private		string						_namePattern;
		private		ForeignKeyCollection		_foreignKeys;
		private		BaseForeignKeyCollection	_childForeignKeys;


		/// <summary>
		/// Initializes a new Table with the given name.
		/// </summary>
		/// <param name="name">The name of the table.</param>
		public Table(string name) : base(name)
		{
			InitMembers();		
		}

		/// <summary>
		/// Initializes a new Table with the given name that belongs to the given Database.
		/// </summary>
		/// <param name="database">The Database to which the table belongs.</param>
		/// <param name="name">The name of the table.</param>
		public Table(Database database, string name) : 
			this(name)
		{
			// This only stores the reference; it does not add the table to the database's table
			// collection or raise any event.
			SetDataBase(database);
		}

		/// <summary>
		/// Gets the collection of ForeignKeys which refer to this table.
		/// </summary>
		public	ForeignKeyCollection		ForeignKeys
		{
			get { return _foreignKeys; }
		}

		/// <summary>
		/// Gets the collection of ForeignKeys whose target is this table.
		/// </summary>
		public	BaseForeignKeyCollection		ChildForeignKeys
		{
			get { return _childForeignKeys; }
		}

		/// <summary>
		/// Gets the PrimaryKey of the Table or null if no PrimaryKey exists.
		/// </summary>
		public	PrimaryKey					PrimaryKey
		{
			get	
			{
				// Only the first entry counts as the primary key; any further entries are not
				// exposed here.
				if (_pkCollection.Count <= 0) return null;
				return _pkCollection[0];
			}
		}

		/// <summary>
		/// Gets a Collection of all Indexes of the Table. Indexes are unique values per row to improve query performance.
		/// </summary>
		public IndexCollection					Indexes
		{
			get { return _indexes;}
		}

		/// <summary>
		/// Gets a Collection of all Columns / Properties that are defined for this object.
		/// </summary>
		public	ColumnCollection				Columns
		{
			get { return _columns; }
		}

		/// <summary>
		/// Gets the Database to which the Table belongs.
		/// </summary>
		public	Database					Database
		{
			get { return _database; }
		}

		/// <summary>
		/// This sets the owner without raising any notification.
		/// </summary>
		internal	void					SetDataBase(Database db)
		{
			_database = db;
		}

		/// <summary>
		/// Gets or sets the name pattern of the table.
		/// </summary>
		/// <example>
		/// <code>
		/// table.NamePattern = "C{00000}";
		/// </code>
		/// </example>
		public	string						NamePattern
		{
			get { return _namePattern; }
			set	{ _namePattern = value;	}
		}

		internal PrimaryKeyCollection PrimaryKeys
		{
			get {return _pkCollection;}
		}

		/// <summary>
		/// Converts the name of the table to a string.
		/// </summary>
		/// <returns>The name of the table.</returns>
		public	override string	ToString()
		{
			return Name;
		}

		/// <summary>
		/// Creates a new Primary key for the Table with the given name and an empty column collection.
		/// Only Tables which are persisted in the main DataDictionary of meta objects should be modified using this method.
		/// </summary>
		/// <param name="name">The name of the key.</param>
		public	void CreatePrimaryKey(string name)
		{
			// Each call adds another entry, but PrimaryKey still returns the first one.
			_pkCollection.Add(name);
		}

		internal override void NotifyModified()
		{
			// A table without a Database raises nothing; this applies to all the Raise methods
			// below.
			if ( this.Database != null )
				this.Database.RaiseTableChanged(this);
		}

		#region xml support

		///<summary>
		/// Writes the contents of a Table to an XML stream.
		///</summary>
		///<param name="writer">The destination XML stream.</param>
		protected internal override void WriteXml(XmlWriter writer)
		{
			// The base attributes and the name pattern must be written before any child element,
			// because XmlWriter rejects attributes once element content has started.
			base.WriteXml(writer);

			// A null pattern is not written, and ReadXml then gets null back from GetAttribute.
			if ( NamePattern != null )
			{
				writer.WriteAttributeString(_PatternAttr, NamePattern);		
			}

			// Children are written in the order Columns, primary key, Indexes, ForeignKeys.
			// ReadXml expects that same order, and each child is optional.
			if ( Columns.Count > 0 )
				XmlHelper.WriteToTag(writer, _ColumnsTag, new XmlHelper.WriteXmlDelegate(Columns.WriteXml));

			// The tag is the runtime type's name, and ReadXml recognizes only the name of
			// PrimaryKey itself.
			if ( this.PrimaryKey != null ) 
				XmlHelper.WriteToTag(writer, this.PrimaryKey.GetType().Name, new XmlHelper.WriteXmlDelegate(this.PrimaryKey.WriteXml));
	
			if ( Indexes.Count > 0 )
				XmlHelper.WriteToTag(writer, _IndexesTag, new XmlHelper.WriteXmlDelegate(Indexes.WriteXml));

			if ( ForeignKeys.Count > 0 )
				XmlHelper.WriteToTag(writer, _ForeignKeysTag, new XmlHelper.WriteXmlDelegate(ForeignKeys.WriteXml));
		}

		///<summary>
		/// Reads from an XML stream to fill the objects content.
		///</summary>
		///<param name="reader">The source XML stream.</param>
		protected internal override void ReadXml(XmlReader reader)
		{
			base.ReadXml(reader);
			// This discards all existing collections, so reading replaces the table's contents
			// instead of merging into them.
			InitMembers();
			// The attribute must be read while the reader is still on the table's start element.
			NamePattern = reader.GetAttribute(_PatternAttr);

			// An empty element has no children to read, so the collections stay empty.
			if (reader.IsEmptyElement)
				return;

			XmlHelper.GoToNextTag(reader);
			XmlHelper.ReadOptionalTag(reader, _ColumnsTag, new XmlHelper.ReadXmlDelegate(Columns.ReadXml), true);

			string primaryKeyTag = typeof(PrimaryKey).Name;
			// The primary key is optional, so the current element is checked before anything is
			// created.
			if (reader.LocalName == primaryKeyTag )
			{
				// The key is added before reading so that PrimaryKey is not null when the read
				// delegate is bound. It starts with an empty name, which its own ReadXml then
				// fills in.
				_pkCollection.Add(new PrimaryKey(this, ""));
				XmlHelper.ReadOptionalTag(reader, primaryKeyTag, new XmlHelper.ReadXmlDelegate(this.PrimaryKey.ReadXml), false);
			}

			XmlHelper.ReadOptionalTag(reader, _IndexesTag, new XmlHelper.ReadXmlDelegate(Indexes.ReadXml), true);
			XmlHelper.ReadOptionalTag(reader, _ForeignKeysTag, new XmlHelper.ReadXmlDelegate(ForeignKeys.ReadXml), true);
		}

		#endregion

		private	void		InitMembers()
		{
			// All collections are created with this table as owner; both constructors and ReadXml
			// start from this state.
			_columns = new ColumnCollection(this);
			_indexes = new IndexCollection(this);
			_pkCollection = new PrimaryKeyCollection(this);
			_namePattern = null;
			_childForeignKeys = new BaseForeignKeyCollection(this);
			_foreignKeys = new ForeignKeyCollection(this);
		}

		internal	void	BuildForeignKeys()
		{
			foreach(ForeignKey key in this.ForeignKeys)
			{
				key.BuildParentReferences();
			}
		}


		internal	void		RaiseColumnAdded(Column col)
		{
			if ( this.Database != null )
				this.Database.RaiseColumnAdded(this, col);
		}
		
		internal	void		RaiseColumnRemoved(Column col)
		{
			if ( this.Database != null )
				this.Database.RaiseColumnRemoved(this, col);
		}

		internal	void		RaiseColumnChanged(Column col)
		{
			if ( this.Database != null )
				this.Database.RaiseColumnChanged(this, col);
		}

		internal	void		RaiseForeignKeyAdded(ForeignKey col)
		{
			if ( this.Database != null )
				this.Database.RaiseForeignKeyAdded(this, col);
		}
		
		internal	void		RaiseForeignKeyRemoved(ForeignKey col)
		{
			if ( this.Database != null )
				this.Database.RaiseForeignKeyRemoved(this, col);
		}

		internal	void		RaiseForeignKeyChanged(ForeignKey col)
		{
			if ( this.Database != null )
				this.Database.RaiseForeignKeyChanged(this, col);
		}

		internal	void		RaiseIndexAdded(DBStructure.Index col)
		{
			if ( this.Database != null )
				this.Database.RaiseIndexAdded(this, col);
		}

		internal	void		RaiseIndexRemoved(DBStructure.Index col)
		{
			if ( this.Database != null )
				this.Database.RaiseIndexRemoved(this, col);
		}

		internal	void		RaiseIndexChanged(DBStructure.Index col)
		{
			if ( this.Database != null )
				this.Database.RaiseIndexChanged(this, col);
		}

	}



	/// <summary>
	/// Represents a collection of Table objects that belong to a Database.
	/// </summary>
	[CLSCompliant(false)]
	public class TableCollection : NamedObjectCollection
	{
		private	Database	_database;

		internal TableCollection() : base()
		{
			// Sets ElementType to the Table type for the base collection.
			ElementType = typeof(Table);
		}

		internal TableCollection(Database database) : 
			this()
		{
			_database = database;
		}

		
		/// <summary>
		/// Adds an Table object to the TableCollection object.
		/// </summary>
		/// <param name="table">The table to add.</param>
		public	void			Add(Table table)
		{
			// The collection must have been created with a Database, because the added event is
			// raised on it without a null check.
			base.Add (table);
			table.SetDataBase(_database);
			this.Database.RaiseTableAdded(table);
		}
		

		/// <summary>
		/// Creates a new Table in the TableCollection with the specified name.
		/// </summary>
		/// <param name="tableName">The name of the new table.</param>
		/// <returns>The created table.</returns>
		public	Table			Add(string tableName)
		{
			// The new table has no database yet; Add(Table) attaches it to this collection's
			// database.
			Table tmp = new Table(tableName);
			Add(tmp);
			return tmp;
		}

		/// <summary>
		/// Removes an Table object, specified by name, from the TableCollection.
		/// </summary>
		/// <param name="tableName">The name of the table to remove.</param>
		public	void			Remove(string tableName)
		{
			DBStructure.Table old = (DBStructure.Table)base.Remove (tableName);
			// The table is detached before the event, so handlers see it with a null Database.
			old.SetDataBase(null);
			this.Database.RaiseTableRemoved(old);
		}

		/// <summary>
		/// Gets the Database object to which the TableCollection belongs.
		/// </summary>
		public	Database		Database
		{
			get {return _database;}
		}

		/// <summary>
		/// Gets the Table at the given position.
		/// </summary>
		public new Table this [int index]
		{
			get { return (base[index] as Table);}
		}

		/// <summary>
		/// Gets the Table with the given name.
		/// </summary>
		public new Table this [string name]
		{
			get { return (base[name] as Table);}
		}

		protected override NamedObject CreateObject()
		{
			// The table starts with an empty name and already points to this collection's
			// Database.
			return new Table(_database, string.Empty);
		}
	}
}
