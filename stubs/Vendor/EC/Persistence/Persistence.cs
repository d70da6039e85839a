// Stand-in for the maker's EC persistence framework (Bentley.EC.Persistence, its Query namespace and
// the provider base of Bentley.EC.Plugin): queries (search classes, selected properties and related
// instances, where criteria) written as XML and read back against a connection's schemas, change
// sets, query results, and the persistence service that hands each call to the provider of the
// connection's plug-in.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Xml;
using Bentley.Collections;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;

namespace Bentley.EC.Persistence.Query
{
    public class SearchClass
    {
        public SearchClass(IECClass ecClass, bool isPolymorphic)
        {
            Class = ecClass;
            IsPolymorphic = isPolymorphic;
        }

        public IECClass Class { get; private set; }
        public bool IsPolymorphic { get; set; }
    }

    public class RelatedClassSpecifier
    {
        public RelatedClassSpecifier(IECRelationshipClass relationshipClass, RelatedInstanceDirection relatedDirection, bool isRelationshipPolyMorphic)
        {
            RelationshipClass = relationshipClass;
            RelatedDirection = relatedDirection;
            IsRelationshipPolyMorphic = isRelationshipPolyMorphic;
        }

        public IECRelationshipClass RelationshipClass { get; private set; }
        public RelatedInstanceDirection RelatedDirection { get; private set; }
        public bool IsRelationshipPolyMorphic { get; private set; }
    }

    public class RelatedInstanceSelectCriteria
    {
        public RelatedInstanceSelectCriteria(RelatedClassSpecifier relatedClassSpecifier)
        {
            RelatedClassSpecifier = relatedClassSpecifier;
        }

        public RelatedClassSpecifier RelatedClassSpecifier { get; private set; }
    }

    public class SelectCriteria
    {
        private readonly List<IECProperty> m_properties = new List<IECProperty>();
        private readonly List<RelatedInstanceSelectCriteria> m_related = new List<RelatedInstanceSelectCriteria>();

        public SelectCriteria()
        {
            SelectAllProperties = true;
        }

        public bool SelectAllProperties { get; set; }
        public IList<IECProperty> SelectedProperties { get { return m_properties; } }
        public IList<RelatedInstanceSelectCriteria> SelectedRelatedInstances { get { return m_related; } }
    }

    public abstract partial class WhereCriterion
    {
        /// <summary>Whether the instance meets the criterion.</summary>
        public abstract bool Matches(IECInstance instance);
    }

    public class WhereCriteria : List<WhereCriterion>
    {
    }

    /// <summary>A related-instance criterion: the instance is related through the relationship class.</summary>
    public class RelatedCriterion : WhereCriterion
    {
        public RelatedCriterion(RelatedClassSpecifier relatedClassSpecifier)
        {
            RelatedClassSpecifier = relatedClassSpecifier;
        }

        public RelatedClassSpecifier RelatedClassSpecifier { get; private set; }

        public override bool Matches(IECInstance instance)
        {
            foreach (IECRelationshipInstance relationship in instance.GetRelationshipInstances())
                if (relationship.ClassDefinition.Is(RelatedClassSpecifier.RelationshipClass))
                    return true;
            return false;
        }
    }

    /// <summary>A comparison of a property's value with a value, as text (equal, not equal, like with % and _).</summary>
    public class PropertyExpression : WhereCriterion
    {
        public PropertyExpression(string propertyName, string op, string value)
        {
            PropertyName = propertyName;
            Operator = op;
            Value = value;
        }

        public string PropertyName { get; private set; }
        public string Operator { get; private set; }
        public string Value { get; private set; }

        public override bool Matches(IECInstance instance)
        {
            IECPropertyValue value = instance[PropertyName];
            string text = value == null || value.IsNull ? null : value.StringValue;
            switch (Operator)
            {
                case "<>":
                    return text != Value;
                case "LIKE":
                    return text != null && System.Text.RegularExpressions.Regex.IsMatch(text,
                        "^" + System.Text.RegularExpressions.Regex.Escape(Value).Replace("%", ".*").Replace("_", ".") + "$",
                        System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                default:
                    return text == Value;
            }
        }
    }

    public static class EvaluationHelper
    {
        /// <summary>True when the instance meets every criterion of the where clause (an empty or missing clause matches all).</summary>
        public static bool IsMatch(object context, IECInstance instance, WhereCriteria whereClause)
        {
            if (whereClause == null)
                return true;
            foreach (WhereCriterion criterion in whereClause)
                if (!criterion.Matches(instance))
                    return false;
            return true;
        }
    }

    /// <summary>
    /// A query: its search classes, what it selects and its where criteria. Written as XML with the
    /// schema's full name on each class, and read back against the schemas of the connection set in
    /// the parameters (RepositoryConnectionAccessor).
    /// </summary>
    public partial class ECQuery
    {
        private readonly List<SearchClass> m_searchClasses = new List<SearchClass>();
        private SelectCriteria m_selectClause = new SelectCriteria();
        private WhereCriteria m_whereClause = new WhereCriteria();

        public IList<SearchClass> SearchClasses { get { return m_searchClasses; } }
        public SelectCriteria SelectClause { get { return m_selectClause; } }
        public WhereCriteria WhereClause { get { return m_whereClause; } }

        public void AddSearchClass(IECClass ecClass)
        {
            m_searchClasses.Add(new SearchClass(ecClass, true));
        }

        public void WriteXml(XmlWriter writer, IExtendedParameters extendedParameters)
        {
            writer.WriteStartElement("ECQuery");
            foreach (SearchClass searchClass in m_searchClasses)
            {
                writer.WriteStartElement("SearchClass");
                WriteClass(writer, "", searchClass.Class);
                writer.WriteAttributeString("polymorphic", searchClass.IsPolymorphic ? "true" : "false");
                writer.WriteEndElement();
            }
            writer.WriteStartElement("Select");
            writer.WriteAttributeString("all", m_selectClause.SelectAllProperties ? "true" : "false");
            foreach (IECProperty property in m_selectClause.SelectedProperties)
                writer.WriteElementString("Property", property.Name);
            foreach (RelatedInstanceSelectCriteria related in m_selectClause.SelectedRelatedInstances)
                WriteRelated(writer, "RelatedInstances", related.RelatedClassSpecifier);
            writer.WriteEndElement();
            foreach (WhereCriterion criterion in m_whereClause)
            {
                PropertyExpression expression = criterion as PropertyExpression;
                RelatedCriterion relatedCriterion = criterion as RelatedCriterion;
                if (expression != null)
                {
                    writer.WriteStartElement("Where");
                    writer.WriteAttributeString("property", expression.PropertyName);
                    writer.WriteAttributeString("operator", expression.Operator);
                    writer.WriteAttributeString("value", expression.Value);
                    writer.WriteEndElement();
                }
                else if (relatedCriterion != null)
                    WriteRelated(writer, "WhereRelated", relatedCriterion.RelatedClassSpecifier);
            }
            writer.WriteEndElement();
            writer.Flush();
        }

        private static void WriteClass(XmlWriter writer, string prefix, IECClass ecClass)
        {
            writer.WriteAttributeString(prefix + "schema", ecClass.Schema == null ? "" : ecClass.Schema.FullName);
            writer.WriteAttributeString(prefix + "class", ecClass.Name);
        }

        private static void WriteRelated(XmlWriter writer, string element, RelatedClassSpecifier specifier)
        {
            writer.WriteStartElement(element);
            WriteClass(writer, "", specifier.RelationshipClass);
            writer.WriteAttributeString("direction", specifier.RelatedDirection.ToString());
            writer.WriteAttributeString("polymorphic", specifier.IsRelationshipPolyMorphic ? "true" : "false");
            writer.WriteEndElement();
        }

        public void ReadXml(XmlReader reader, IExtendedParameters extendedParameters)
        {
            RepositoryConnection connection;
            NamedValueAccessor<RepositoryConnectionAccessor, RepositoryConnection>.TryGetFrom(extendedParameters, out connection);
            XmlDocument document = new XmlDocument();
            document.XmlResolver = null;
            document.Load(reader);
            XmlElement root = document.DocumentElement;
            if (root == null || root.LocalName != "ECQuery")
                throw new Bentley.Serialization.XmlFormatError("An ECQuery element was expected.");
            m_searchClasses.Clear();
            m_selectClause = new SelectCriteria();
            m_whereClause = new WhereCriteria();
            foreach (XmlNode node in root.ChildNodes)
            {
                XmlElement element = node as XmlElement;
                if (element == null)
                    continue;
                switch (element.LocalName)
                {
                    case "SearchClass":
                        m_searchClasses.Add(new SearchClass(FindClass(connection, element), element.GetAttribute("polymorphic") != "false"));
                        break;
                    case "Select":
                        m_selectClause.SelectAllProperties = element.GetAttribute("all") != "false";
                        foreach (XmlElement child in element.ChildNodes.OfType<XmlElement>())
                        {
                            if (child.LocalName == "Property")
                            {
                                foreach (SearchClass searchClass in m_searchClasses)
                                {
                                    IECProperty property = searchClass.Class[child.InnerText];
                                    if (property != null)
                                    {
                                        m_selectClause.SelectedProperties.Add(property);
                                        break;
                                    }
                                }
                            }
                            else if (child.LocalName == "RelatedInstances")
                                m_selectClause.SelectedRelatedInstances.Add(new RelatedInstanceSelectCriteria(ReadRelated(connection, child)));
                        }
                        break;
                    case "Where":
                        m_whereClause.Add(new PropertyExpression(element.GetAttribute("property"), element.GetAttribute("operator"), element.GetAttribute("value")));
                        break;
                    case "WhereRelated":
                        m_whereClause.Add(new RelatedCriterion(ReadRelated(connection, element)));
                        break;
                }
            }
        }

        private static RelatedClassSpecifier ReadRelated(RepositoryConnection connection, XmlElement element)
        {
            IECRelationshipClass relationshipClass = FindClass(connection, element) as IECRelationshipClass;
            if (relationshipClass == null)
                throw new Bentley.Serialization.XmlFormatError(element.GetAttribute("class") + " is not a relationship class.");
            RelatedInstanceDirection direction = element.GetAttribute("direction") == "Backward" ? RelatedInstanceDirection.Backward : RelatedInstanceDirection.Forward;
            return new RelatedClassSpecifier(relationshipClass, direction, element.GetAttribute("polymorphic") == "true");
        }

        private static IECClass FindClass(RepositoryConnection connection, XmlElement element)
        {
            string schemaName = element.GetAttribute("schema");
            IECSchema schema = connection == null ? null : PersistenceServiceFactory.GetService().GetSchema(connection, schemaName);
            if (schema == null)
                throw new Bentley.ECObjects.ECObjectsException.SchemaNotFound(schemaName);
            IECClass ecClass = schema[element.GetAttribute("class")];
            if (ecClass == null)
                throw new Bentley.Serialization.XmlFormatError("Class " + element.GetAttribute("class") + " is not in schema " + schemaName);
            return ecClass;
        }
    }

    internal static class XmlNodeListOfType
    {
        public static IEnumerable<T> OfType<T>(this XmlNodeList nodes) where T : XmlNode
        {
            foreach (XmlNode node in nodes)
                if (node is T)
                    yield return (T)node;
        }
    }
}

namespace Bentley.Serialization
{
    /// <summary>Reads the objects written as XML by the framework (queries).</summary>
    public static class DynamicXmlSerializer
    {
        public static object Deserialize(XmlReader reader, IExtendedParameters extendedParameters)
        {
            ECQuery query = new ECQuery();
            query.ReadXml(reader, extendedParameters);
            return query;
        }
    }
}

namespace Bentley.EC.Persistence
{
    [Flags]
    public enum WriteModifiers { None = 0 }

    [Flags]
    public enum LoadModifiers { None = 0 }

    /// <summary>The state of an element of a change set; the plain names stand for the same values.</summary>
    public enum ChangeSetElementState
    {
        Persisted = 0,
        New = 1,
        Create = New,
        ModifiedPersisted = 2,
        Modified = ModifiedPersisted,
        DeletedPersisted = 3,
        Deleted = DeletedPersisted
    }

    /// <summary>Instances to create, modify or delete in one commit, in the order added.</summary>
    public class ChangeSet : IEnumerable, IDisposable
    {
        private readonly List<IECInstance> m_instances = new List<IECInstance>();
        private readonly Dictionary<IECInstance, ChangeSetElementState> m_states = new Dictionary<IECInstance, ChangeSetElementState>();

        public void Add(IECInstance instance, ChangeSetElementState state)
        {
            if (!m_states.ContainsKey(instance))
                m_instances.Add(instance);
            m_states[instance] = state;
        }

        public ChangeSetElementState GetState(IECInstance instance)
        {
            ChangeSetElementState state;
            return m_states.TryGetValue(instance, out state) ? state : ChangeSetElementState.Persisted;
        }

        public int Count { get { return m_instances.Count; } }
        public IEnumerator GetEnumerator() { return m_instances.GetEnumerator(); }
        public void Dispose() { }
    }

    public class QueryResults : PageableContainer<IECInstance>
    {
        public QueryResults(RepositoryConnection connection, int count, int pageSize, IPageableContainerDataSupplier<IECInstance> supplier, ECQuery query)
            : base(connection, count, pageSize, supplier)
        {
            Connection = connection;
            Query = query;
        }

        public RepositoryConnection Connection { get; private set; }
        public ECQuery Query { get; private set; }
    }

    /// <summary>The persistence providers of the plug-ins; each call goes to the providers of the connection's plug-in.</summary>
    public class PersistenceService
    {
        private readonly List<Bentley.EC.Plugin.PersistenceProvider> m_providers = new List<Bentley.EC.Plugin.PersistenceProvider>();

        public bool IsProviderRegistered(string ecPluginId)
        {
            return m_providers.Exists(p => p.GetECPluginIdentifier(null).ECPluginID == ecPluginId);
        }

        public void AddProvider(Bentley.EC.Plugin.PersistenceProvider provider)
        {
            m_providers.Add(provider);
        }

        private IEnumerable<Bentley.EC.Plugin.PersistenceProvider> ProvidersFor(RepositoryConnection connection, IExtendedParameters extendedParameters)
        {
            ProviderFilter filter = ProviderFilter.From(extendedParameters);
            foreach (Bentley.EC.Plugin.PersistenceProvider provider in m_providers.ToArray())
            {
                string id = provider.GetECPluginIdentifier(connection.Session).ECPluginID;
                if (id == connection.RepositoryIdentifier.ECPluginID && (filter == null || filter.Accepts(id)))
                    yield return provider;
            }
        }

        /// <summary>The instances of the query from the providers of the connection's plug-in, one container.</summary>
        public QueryResults ExecuteQuery(RepositoryConnection connection, ECQuery query, int pageSize, IExtendedParameters extendedParameters)
        {
            List<IECInstance> instances = new List<IECInstance>();
            foreach (Bentley.EC.Plugin.PersistenceProvider provider in ProvidersFor(connection, extendedParameters))
                using (QueryResults results = provider.ExecuteQuery(connection, query, pageSize, LoadModifiers.None, extendedParameters))
                    if (results != null)
                        instances.AddRange(results);
            return new QueryResults(connection, instances.Count, pageSize, new ForwardCursorDataSupplier<IECInstance>(instances), query);
        }

        /// <summary>The schema of that full name (Name.MM.mm, or the name alone) known to the connection's providers, or null.</summary>
        public IECSchema GetSchema(RepositoryConnection connection, string schemaFullName)
        {
            foreach (Bentley.EC.Plugin.PersistenceProvider provider in ProvidersFor(connection, null))
            {
                IECSchema schema = provider.GetSchema(connection, schemaFullName);
                if (schema != null)
                    return schema;
                string[] names = provider.GetLocalSchemaNames(connection) ?? new string[0];
                foreach (string name in names)
                {
                    schema = provider.GetSchema(connection, name);
                    if (schema != null && (schema.FullName == schemaFullName || schema.Name == schemaFullName))
                        return schema;
                }
            }
            return null;
        }

        /// <summary>Hands the change set to the providers of the connection's plug-in.</summary>
        public void CommitChangeSet(RepositoryConnection connection, ChangeSet changeSet, string comments, IExtendedParameters extendedParameters)
        {
            foreach (Bentley.EC.Plugin.PersistenceProvider provider in ProvidersFor(connection, extendedParameters))
                provider.CommitChangeSet(connection, changeSet, comments, WriteModifiers.None, null, null, null, extendedParameters);
        }

        /// <summary>What the property accessors are read against: the connection's schemas.</summary>
        public object GetSchemaContext(RepositoryConnection connection)
        {
            return GetSchemas(connection);
        }

        /// <summary>The schemas of the connection's providers.</summary>
        public IList<IECSchema> GetSchemas(RepositoryConnection connection)
        {
            List<IECSchema> schemas = new List<IECSchema>();
            foreach (Bentley.EC.Plugin.PersistenceProvider provider in ProvidersFor(connection, null))
                foreach (string name in provider.GetLocalSchemaNames(connection) ?? new string[0])
                {
                    IECSchema schema = provider.GetSchema(connection, name);
                    if (schema != null && !schemas.Contains(schema))
                        schemas.Add(schema);
                }
            return schemas;
        }
    }

    public static class PersistenceServiceFactory
    {
        private static readonly PersistenceService s_service = new PersistenceService();

        public static PersistenceService GetService()
        {
            return s_service;
        }
    }
}

namespace Bentley.ECSystem.Operations
{
    /// <summary>Watches a batch of operations; the stand-in runs batches whole.</summary>
    public class BatchExecutionController<T>
    {
    }
}

namespace Bentley.EC.Plugin
{
    /// <summary>A plug-in's reading and writing of its repositories.</summary>
    public abstract class PersistenceProvider
    {
        public abstract ECPluginIdentifier GetECPluginIdentifier(ECSession session);
        public abstract void CommitChangeSet(RepositoryConnection connection, ChangeSet changeSet, string comments, WriteModifiers writeModifiers, IList<ECOperation> preCommitSequence, IList<ECOperation> postCommitSequence, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters);
        public abstract QueryResults ExecuteQuery(RepositoryConnection connection, ECQuery query, int pageSize, LoadModifiers loadModifiers, IExtendedParameters extendedParameters);
        public abstract string[] GetLocalSchemaNames(RepositoryConnection connection);
        public abstract IECSchema GetSchema(RepositoryConnection connection, string schemaFullName);
        public abstract void ExecuteOperations(RepositoryConnection connection, ECQuery query, string comments, IList<ECOperation> operationSequence, LoadModifiers loadModifiers, WriteModifiers writeModifiers, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters);
        public abstract void ExecuteOperations(RepositoryConnection connection, PageableContainer<IECInstance> container, string comments, IList<ECOperation> operationSequence, LoadModifiers loadModifiers, WriteModifiers writeModifiers, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters);
    }
}
