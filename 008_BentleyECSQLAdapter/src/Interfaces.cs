using System;
using System.Collections.Generic;
using Bentley.EC.SchemaMapping;

namespace Bentley.EC.SQLAdapter
{
    /// <summary>Reads the instances of one class map; each enumeration runs the query again.</summary>
    [CLSCompliant(false)]
    public interface IInstanceReader : IEnumerable<SQLInstance>, IEnumerator<SQLInstance>
    {
    }

    /// <summary>The number of instances a query gives.</summary>
    public interface IInstanceCounter
    {
        int Count { get; }
    }

    /// <summary>Writes instances of one class map.</summary>
    public interface IInstanceWriter
    {
        void InsertInstance(SQLInstance instance);
        void UpdateInstance(SQLInstance instance);
        void DeleteInstance(SQLInstance instance);
    }

    /// <summary>Called with each instance read, before it is converted.</summary>
    public delegate void ModifyInstanceAfterSelect(SQLInstance sqlInstance);

    /// <summary>Called with each instance converted for a commit, before it is written.</summary>
    public delegate void ModifyInstanceBeforeCommit(SQLInstance sqlInstance);

    /// <summary>Chooses the class map of a row that several maps of a polymorphic query fit.</summary>
    [CLSCompliant(false)]
    public delegate ECClassMap MappingConflictResolution(List<ECClassMap> applicableMaps, Dictionary<string, object> classSpecificationColumnValues);

    /// <summary>Converts the upper layer's instances to SQL instances and back.</summary>
    public interface ISQLInstanceConverter
    {
        SQLInstance ToSQLInstance(object ecInstance);
        object FromSQLInstance(SQLInstance sqlInstance);
        object FromSQLRelationshipInstance(SQLRelationshipInstance sqlRelationshipInstance);
        string FromSQLInstanceID(object instanceID);
        ModifyInstanceAfterSelect ModifyInstanceAfterSelectDelegate { set; }
        ModifyInstanceBeforeCommit ModifyInstanceBeforeCommitDelegate { set; }
    }

    /// <summary>Makes the primary key values of a row about to be inserted, by column name.</summary>
    [CLSCompliant(false)]
    public interface IPrimaryKeyGenerator
    {
        Dictionary<string, object> GetNewPK(SQLPersistenceProvider caller, ECClassMap classMap, string table, params string[] columns);
    }

    /// <summary>Joins the values of a property's columns into its value, and splits it back (a mapping's named processor).</summary>
    [CLSCompliant(false)]
    public interface ITableColumnProcessor
    {
        object ProcessAfterSelect(ListOfColumns columns, List<object> columnValues, Dictionary<string, string> parameters);
        List<object> ProcessBeforeCommit(ListOfColumns columns, object value, Dictionary<string, string> parameters);
    }
}
