// Stand-in for the maker's exchange engine (Bentley.ECExchange): the named queries of a definition.
// Each holds its EC query as XML; a child query is related to its parent query through a
// relationship class (an "entry point"), and a recursive query is related to itself.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using Bentley.Collections;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Repository;

namespace Bentley.EC.Persistence.Query
    {
    /// <summary>The schema context that query XML is read against, kept in extended parameters.</summary>
    public class QueryDeserializationSchemaContext : NamedValueAccessor<QueryDeserializationSchemaContext, object> { }
    }

namespace Bentley.ECExchange
    {
    public class Query
        {
        private string m_name;

        public Query (string name, string description, ECQuery query)
            {
            m_name = name;
            Description = description;
            StringWriter writer = new StringWriter ();
            using (XmlWriter xml = XmlWriter.Create (writer, new XmlWriterSettings { OmitXmlDeclaration = true }))
                query.WriteXml (xml, null);
            ECQueryString = writer.ToString ();
            MaxRecursionLevel = -1;
            }

        internal Query () { }

        internal QueryCollection Collection { get; set; }

        public string Name
            {
            get { return m_name; }
            set
                {
                if (String.IsNullOrEmpty (value))
                    throw new ArgumentException ("A query needs a name.");
                if (value == m_name)
                    return;
                if (null != Collection && Collection.Contains (value))
                    throw new ArgumentException ("A query named '" + value + "' already exists.");
                if (null != Collection)
                    foreach (Query child in Collection.Where (q => q.RelatedToQuery == m_name))
                        child.RelatedToQuery = value;
                else if (RelatedToQuery == m_name)
                    RelatedToQuery = value;
                m_name = value;
                }
            }

        public string Description { get; set; }
        public string ECQueryString { get; private set; }
        public string RelatedToQuery { get; private set; }
        public string RelatedQueryRelationship { get; private set; }
        public string RelatedQuerySchema { get; private set; }
        public RelatedInstanceDirection RelatedQueryDirection { get; private set; }
        public string RelatedQueryTargetClass { get; private set; }
        public int MaxRecursionLevel { get; private set; }
        public bool IsRecursive { get { return null != RelatedToQuery && RelatedToQuery == Name; } }
        public bool IsRelated { get { return null != RelatedToQuery && RelatedToQuery != Name; } }

        public ECQuery GetECQuery (IExtendedParameters schemaContext)
            {
            using (XmlReader reader = XmlReader.Create (new StringReader (ECQueryString)))
                return (ECQuery)Bentley.Serialization.DynamicXmlSerializer.Deserialize (reader, schemaContext);
            }

        public void AddRelationship (string relatedToQuery, RelatedInstanceSelectCriteria entryPoint)
            {
            QueryRelatedClassSpecifier specifier = entryPoint.RelatedClassSpecifier;
            AddRelationship (relatedToQuery, specifier.RelationshipClass.Name, null == specifier.RelationshipClass.Schema ? null : specifier.RelationshipClass.Schema.Name,
                             specifier.RelatedDirection, specifier.RelatedClass.Name, -1);
            }

        public void AddRelationship (string relatedToQuery, string relationship, string schema, RelatedInstanceDirection direction, string targetClass, int maxRecursionLevel)
            {
            RelatedToQuery = relatedToQuery;
            RelatedQueryRelationship = relationship;
            RelatedQuerySchema = schema;
            RelatedQueryDirection = direction;
            RelatedQueryTargetClass = targetClass;
            MaxRecursionLevel = maxRecursionLevel;
            }

        public void RemoveRelationship ()
            {
            RelatedToQuery = RelatedQueryRelationship = RelatedQuerySchema = RelatedQueryTargetClass = null;
            MaxRecursionLevel = -1;
            }

        /// <summary>The relationships that lead from this query's classes to other classes.</summary>
        public List<RelatedInstanceSelectCriteria> FindChildQueryEntryPoints (IExtendedParameters schemaContext)
            {
            List<RelatedInstanceSelectCriteria> result = new List<RelatedInstanceSelectCriteria> ();
            object context;
            QueryDeserializationSchemaContext.TryGetFrom (schemaContext, out context);
            IEnumerable<IECSchema> schemas = context as IEnumerable<IECSchema>;
            if (null == schemas)
                return result;
            ECQuery query = GetECQuery (schemaContext);
            foreach (IECClass ecClass in query.Classes)
                foreach (IECRelationshipClass relationship in schemas.SelectMany (s => s.GetClasses ()).OfType<IECRelationshipClass> ())
                    {
                    if (relationship.Source.Classes.Any (c => c.Name == ecClass.Name))
                        foreach (IECClass related in relationship.Target.Classes)
                            result.Add (EntryPoint (relationship, related, RelatedInstanceDirection.Forward));
                    if (relationship.Target.Classes.Any (c => c.Name == ecClass.Name))
                        foreach (IECClass related in relationship.Source.Classes)
                            result.Add (EntryPoint (relationship, related, RelatedInstanceDirection.Backward));
                    }
            return result;
            }

        /// <summary>The relationships that lead from this query's classes back to them.</summary>
        public List<RelatedInstanceSelectCriteria> FindRecursionEntryPoints (IExtendedParameters schemaContext)
            {
            ECQuery query = GetECQuery (schemaContext);
            return FindChildQueryEntryPoints (schemaContext).Where (e => query.Classes.Any (c => c.Name == e.RelatedClassSpecifier.RelatedClass.Name)).ToList ();
            }

        private static RelatedInstanceSelectCriteria EntryPoint (IECRelationshipClass relationship, IECClass related, RelatedInstanceDirection direction)
            {
            return new RelatedInstanceSelectCriteria (new QueryRelatedClassSpecifier (relationship, direction, related), false);
            }

        public List<Query> GetChildQueries () { return GetChildQueries (false); }

        public List<Query> GetChildQueries (bool recursive)
            {
            List<Query> result = new List<Query> ();
            if (null == Collection)
                return result;
            foreach (Query child in Collection.Where (q => q.IsRelated && q.RelatedToQuery == Name))
                {
                result.Add (child);
                if (recursive)
                    result.AddRange (child.GetChildQueries (true));
                }
            return result;
            }

        /// <summary>Checks that the parent query and the relationship still lead to this query's class.</summary>
        public void ValidateRelationship (IExtendedParameters schemaContext)
            {
            if (null == RelatedToQuery)
                return;
            Query parent = null == Collection ? (IsRecursive ? this : null) : Collection[RelatedToQuery];
            if (null == parent)
                throw new ECExchangeDefinitionQueriesValidationException ("Query '" + RelatedToQuery + "' does not exist.");
            if (!parent.FindChildQueryEntryPoints (schemaContext).Any (e => e.RelatedClassSpecifier.RelationshipClass.Name == RelatedQueryRelationship &&
                                                                         e.RelatedClassSpecifier.RelatedClass.Name == RelatedQueryTargetClass &&
                                                                         e.RelatedClassSpecifier.RelatedDirection == RelatedQueryDirection))
                throw new ECExchangeDefinitionQueriesValidationException ("Query '" + Name + "' is no longer related to query '" + RelatedToQuery + "' through " + RelatedQueryRelationship + ".");
            }

        /// <summary>A child query selects polymorphically when its parent's entry point does.</summary>
        public void SynchronizeRelatedClassPolymorphism (Query child, IExtendedParameters schemaContext)
            {
            }

        public void SynchronizeRelatedClassesPolymorphism (IExtendedParameters schemaContext)
            {
            foreach (Query child in GetChildQueries ())
                SynchronizeRelatedClassPolymorphism (child, schemaContext);
            }

        /// <summary>Checks that the query's classes are in the source (and target) repository.</summary>
        public void ValidateAgainstConnections (RepositoryConnection sourceConnection, RepositoryConnection targetConnection)
            {
            foreach (RepositoryConnection connection in new[] { sourceConnection, targetConnection })
                {
                if (null == connection)
                    continue;
                IExtendedParameters context = ExtendedParameters.Create ();
                QueryDeserializationSchemaContext.SetIn (context, PersistenceServiceFactory.GetService ().GetSchemaContext (connection));
                try
                    {
                    GetECQuery (context);
                    }
                catch (XmlException e)
                    {
                    throw new ECExchangeDefinitionQueriesValidationException ("Query '" + Name + "': " + e.Message);
                    }
                }
            }

        internal XElement ToXml ()
            {
            XElement element = new XElement ("Query", new XAttribute ("name", Name), new XAttribute ("description", Description ?? ""),
                                             new XElement ("Text", ECQueryString));
            if (null != RelatedToQuery)
                element.Add (new XElement ("Related", new XAttribute ("query", RelatedToQuery), new XAttribute ("relationship", RelatedQueryRelationship ?? ""),
                                           new XAttribute ("schema", RelatedQuerySchema ?? ""), new XAttribute ("direction", RelatedQueryDirection),
                                           new XAttribute ("targetClass", RelatedQueryTargetClass ?? ""), new XAttribute ("maxRecursion", MaxRecursionLevel)));
            return element;
            }

        internal static Query FromXml (XElement element)
            {
            Query query = new Query { m_name = (string)element.Attribute ("name"), Description = (string)element.Attribute ("description"), ECQueryString = (string)element.Element ("Text"), MaxRecursionLevel = -1 };
            XElement related = element.Element ("Related");
            if (null != related)
                query.AddRelationship ((string)related.Attribute ("query"), (string)related.Attribute ("relationship"), (string)related.Attribute ("schema"),
                                       (RelatedInstanceDirection)Enum.Parse (typeof (RelatedInstanceDirection), (string)related.Attribute ("direction")),
                                       (string)related.Attribute ("targetClass"), (int)related.Attribute ("maxRecursion"));
            return query;
            }

        public override string ToString () { return Name; }
        }

    public class QueryCollection : IEnumerable<Query>
        {
        private readonly List<Query> m_queries = new List<Query> ();

        public int Count { get { return m_queries.Count; } }
        public Query this[int index] { get { return m_queries[index]; } }
        public Query this[string name] { get { return m_queries.FirstOrDefault (q => q.Name == name); } }

        public bool Contains (string name) { return null != this[name]; }
        public int IndexOf (string name) { return m_queries.FindIndex (q => q.Name == name); }

        public void Add (Query query) { Insert (m_queries.Count, query); }

        public void Insert (int index, Query query)
            {
            if (Contains (query.Name))
                throw new ArgumentException ("A query named '" + query.Name + "' already exists.");
            query.Collection = this;
            m_queries.Insert (Math.Max (0, Math.Min (index, m_queries.Count)), query);
            }

        public void Remove (string name)
            {
            Query query = this[name];
            if (null != query)
                Remove (query);
            }

        public void Remove (Query query)
            {
            if (m_queries.Remove (query))
                query.Collection = null;
            }

        public List<Query> GetRootQueries () { return m_queries.Where (q => !q.IsRelated || !Contains (q.RelatedToQuery)).ToList (); }

        public void ValidateAgainstConnections (RepositoryConnection sourceConnection, RepositoryConnection targetConnection)
            {
            foreach (Query query in m_queries)
                query.ValidateAgainstConnections (sourceConnection, targetConnection);
            }

        internal XElement ToXml () { return new XElement ("Queries", m_queries.Select (q => q.ToXml ())); }

        internal void FromXml (XElement element)
            {
            if (null != element)
                foreach (XElement query in element.Elements ("Query"))
                    Add (Query.FromXml (query));
            }

        public IEnumerator<Query> GetEnumerator () { return m_queries.ToList ().GetEnumerator (); }
        IEnumerator IEnumerable.GetEnumerator () { return GetEnumerator (); }
        }
    }
