using System;

namespace Bentley.EC.DBStructure
{
    /// <summary>
    /// Database collection.
    /// </summary>
    [CLSCompliant(false)]
    public class DatabaseCollection : NamedObjectCollection
    {
        /// <summary>
        /// Default ctor
        /// </summary>
        public DatabaseCollection()
        {
            // ElementType limits what the base collection accepts to Database instances.
            ElementType = typeof(Database);
        }

        /// <summary>
        /// Adds Database to collection
        /// </summary>
        /// <param name="database">Database to be added</param>
        public void Add(Database database)
        {
            base.Add(database);
        }

        /// <summary>
        /// Adds a database by name
        /// </summary>
        /// <param name="databaseName"></param>
        /// <returns></returns>
        public Database Add(string databaseName)
        {
            Database db = new Database(databaseName);
            // The call goes through Add(Database), so the new database is in the collection before
            // it is returned.
            Add(db);
            return db;
        }

        /// <summary>
        /// Remove Database from collection
        /// </summary>
        /// <param name="databaseName">Database to be removed</param>
        public void Remove(string databaseName)
        {
            base.Remove(databaseName);
        }

        /// <summary>
        /// Indexer
        /// </summary>
        public Database this[int index]
        {
            // The as-cast yields null when the element at this index is not a Database.
            get { return base[index] as Database; }
        }

        /// <summary>
        /// Gets Database with the given name
        /// </summary>
        /// <param name="name"></param>
        /// <returns></returns>
        public new Database this[string name]
        {
            get { return base[name] as Database; }
        }

        /// <summary>
        /// This is the factory used when a new element is needed, for example while reading. The
        /// name starts empty and is expected to be set afterwards.
        /// </summary>
        protected override NamedObject CreateObject()
        {
            return new Database(String.Empty);
        }
    }
}
