// Stand-in for the maker's EC persistence framework (Bentley.EC.Persistence.Query): the query (search
// classes, where criteria, selected properties and related instances, max results), its criteria and
// their evaluation against an instance, and the query written as XML and read back against a
// connection's schemas.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml;
using Bentley.Collections;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Repository;

namespace Bentley.EC.Persistence.Query
{
    /// <summary>A class to search, with or without the classes derived from it.</summary>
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

    /// <summary>A query over the classes of a repository.</summary>
    public partial class ECQuery
    {
        public ECQuery(params IECClass[] searchClasses)
        {
            SearchClasses = new List<SearchClass>();
            foreach (IECClass ecClass in searchClasses)
                SearchClasses.Add(new SearchClass(ecClass, false));
            WhereClause = new WhereCriteria();
            SelectClause = new SelectCriteria();
            MaxResults = -1;
        }

        public List<SearchClass> SearchClasses { get; private set; }
        public WhereCriteria WhereClause { get; set; }
        public SelectCriteria SelectClause { get; set; }
        /// <summary>At most this many instances; -1 for all.</summary>
        public int MaxResults { get; set; }

        public void AddSearchClass(IECClass ecClass)
        {
            SearchClasses.Add(new SearchClass(ecClass, true));
        }

        public void WriteXml(XmlWriter writer, IExtendedParameters extendedParameters)
        {
            writer.WriteStartElement("ECQuery");
            foreach (SearchClass searchClass in SearchClasses)
            {
                writer.WriteStartElement("SearchClass");
                WriteClass(writer, "", searchClass.Class);
                writer.WriteAttributeString("polymorphic", searchClass.IsPolymorphic ? "true" : "false");
                writer.WriteEndElement();
            }
            writer.WriteStartElement("Select");
            writer.WriteAttributeString("all", SelectClause.SelectAllProperties ? "true" : "false");
            foreach (IECProperty property in SelectClause.SelectedProperties)
                writer.WriteElementString("Property", property.Name);
            foreach (RelatedInstanceSelectCriteria related in SelectClause.SelectedRelatedInstances)
                WriteRelated(writer, "RelatedInstances", related.RelatedClassSpecifier);
            writer.WriteEndElement();
            foreach (WhereCriterion criterion in WhereClause)
            {
                PropertyExpression expression = criterion as PropertyExpression;
                RelatedCriterion relatedCriterion = criterion as RelatedCriterion;
                if (expression != null)
                {
                    writer.WriteStartElement("Where");
                    writer.WriteAttributeString("property", expression.PropertyName);
                    writer.WriteAttributeString("operator", expression.OperatorText);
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
            object schemaContext;
            QueryDeserializationSchemaContext.TryGetFrom(extendedParameters, out schemaContext);
            m_schemaContext = schemaContext as IEnumerable<IECSchema>;
            XmlDocument document = new XmlDocument();
            document.XmlResolver = null;
            document.Load(reader);
            XmlElement root = document.DocumentElement;
            if (root == null || root.LocalName != "ECQuery")
                throw new Bentley.Serialization.XmlFormatError("An ECQuery element was expected.");
            SearchClasses.Clear();
            SelectClause = new SelectCriteria();
            WhereClause = new WhereCriteria();
            foreach (XmlNode node in root.ChildNodes)
            {
                XmlElement element = node as XmlElement;
                if (element == null)
                    continue;
                switch (element.LocalName)
                {
                    case "SearchClass":
                        SearchClasses.Add(new SearchClass(FindClass(connection, element), element.GetAttribute("polymorphic") != "false"));
                        break;
                    case "Select":
                        SelectClause.SelectAllProperties = element.GetAttribute("all") != "false";
                        foreach (XmlElement child in element.ChildNodes.OfType<XmlElement>())
                        {
                            if (child.LocalName == "Property")
                            {
                                foreach (SearchClass searchClass in SearchClasses)
                                {
                                    IECProperty property = searchClass.Class[child.InnerText];
                                    if (property != null)
                                    {
                                        SelectClause.SelectedProperties.Add(property);
                                        break;
                                    }
                                }
                            }
                            else if (child.LocalName == "RelatedInstances")
                                SelectClause.SelectedRelatedInstances.Add(new RelatedInstanceSelectCriteria(ReadRelated(connection, child)));
                        }
                        break;
                    case "Where":
                        WhereClause.Add(new PropertyExpression(element.GetAttribute("property"), element.GetAttribute("operator"), element.GetAttribute("value")));
                        break;
                    case "WhereRelated":
                        WhereClause.Add(new RelatedCriterion(ReadRelated(connection, element)));
                        break;
                }
            }
        }

        private static QueryRelatedClassSpecifier ReadRelated(RepositoryConnection connection, XmlElement element)
        {
            IECRelationshipClass relationshipClass = FindClass(connection, element) as IECRelationshipClass;
            if (relationshipClass == null)
                throw new Bentley.Serialization.XmlFormatError(element.GetAttribute("class") + " is not a relationship class.");
            RelatedInstanceDirection direction = element.GetAttribute("direction") == "Backward" ? RelatedInstanceDirection.Backward : RelatedInstanceDirection.Forward;
            return new QueryRelatedClassSpecifier(relationshipClass, direction, element.GetAttribute("polymorphic") == "true");
        }

        [ThreadStatic]
        private static IEnumerable<IECSchema> m_schemaContext;

        private static IECClass FindClass(RepositoryConnection connection, XmlElement element)
        {
            string schemaName = element.GetAttribute("schema");
            IECSchema schema = connection == null ? null : PersistenceServiceFactory.GetService().GetSchema(connection, schemaName);
            if (schema == null && m_schemaContext != null)
                schema = System.Linq.Enumerable.FirstOrDefault(m_schemaContext, s => s.Name == schemaName || s.FullName == schemaName);
            if (schema == null)
                throw new Bentley.ECObjects.ECObjectsException.SchemaNotFound(schemaName);
            IECClass ecClass = schema[element.GetAttribute("class")];
            if (ecClass == null)
                throw new Bentley.Serialization.XmlFormatError("Class " + element.GetAttribute("class") + " is not in schema " + schemaName);
            return ecClass;
        }
    }

    /// <summary>One criterion of a query's where clause (an expression, or a group of criteria).</summary>
    public abstract class WhereCriterion
    {
        /// <summary>Whether the instance meets the criterion.</summary>
        public abstract bool Matches(IECInstance instance);
    }

    public enum LogicalOperator { AND, OR }

    public enum RelationalOperator { Equal, EqualTo, NotEqual, GreaterThan, LessThan, GreaterThanEqualTo, LessThanEqualTo, In, Like }

    /// <summary>Criteria joined by logical operators (AND when none is given).</summary>
    public class WhereCriteria : WhereCriterion, IEnumerable<WhereCriterion>
    {
        private readonly List<WhereCriterion> m_criteria = new List<WhereCriterion>();
        private readonly List<LogicalOperator> m_operators = new List<LogicalOperator>();

        public int Count { get { return m_criteria.Count; } }
        public WhereCriterion this[int index] { get { return m_criteria[index]; } }

        public void Add(WhereCriterion criterion)
        {
            Add(LogicalOperator.AND, criterion);
        }

        /// <summary>Adds a criterion joined to the one before by the operator.</summary>
        public void Add(LogicalOperator logicalOperator, WhereCriterion criterion)
        {
            if (m_criteria.Count > 0)
                m_operators.Add(logicalOperator);
            m_criteria.Add(criterion);
        }

        public LogicalOperator GetLogicalOperatorAfter(int index)
        {
            return m_operators[index];
        }

        /// <summary>The criteria joined by their operators, AND before OR; an empty group matches all.</summary>
        public override bool Matches(IECInstance instance)
        {
            if (m_criteria.Count == 0)
                return true;
            bool any = false, all = m_criteria[0].Matches(instance);
            for (int i = 1; i < m_criteria.Count; i++)
            {
                if (m_operators[i - 1] == LogicalOperator.OR)
                {
                    any |= all;
                    all = true;
                }
                all = all && m_criteria[i].Matches(instance);
            }
            return any || all;
        }

        public IEnumerator<WhereCriterion> GetEnumerator()
        {
            return m_criteria.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    /// <summary>Left side (a property or its name) compared with the right side (a value or a list).</summary>
    public class Expression : WhereCriterion
    {
        public Expression(object leftSide, RelationalOperator op, object rightSide)
        {
            LeftSide = leftSide;
            Operator = op;
            RightSide = rightSide;
        }

        public object LeftSide { get; private set; }
        public RelationalOperator Operator { get; private set; }
        public object RightSide { get; private set; }

        /// <summary>The name of the property on the left side.</summary>
        public string PropertyName
        {
            get { return LeftSide is IECProperty ? ((IECProperty)LeftSide).Name : Convert.ToString(LeftSide, CultureInfo.InvariantCulture); }
        }

        /// <summary>Numbers compared as numbers, other values as invariant text, LIKE with % and _; a null value matches no comparison.</summary>
        public override bool Matches(IECInstance instance)
        {
            IECPropertyValue value = instance.FindPropertyValue(PropertyName, false, false, false);
            object actual = value == null ? null : value.NativeValue;
            if (Operator == RelationalOperator.In)
            {
                foreach (object item in (IEnumerable)RightSide)
                    if (Compare(actual, item) == 0)
                        return true;
                return false;
            }
            if (Operator == RelationalOperator.Like)
                return actual != null && System.Text.RegularExpressions.Regex.IsMatch(Convert.ToString(actual, CultureInfo.InvariantCulture),
                    "^" + System.Text.RegularExpressions.Regex.Escape(Convert.ToString(RightSide, CultureInfo.InvariantCulture)).Replace("%", ".*").Replace("_", ".") + "$",
                    System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            int? order = Compare(actual, RightSide);
            switch (Operator)
            {
                case RelationalOperator.Equal:
                case RelationalOperator.EqualTo: return order == 0;
                case RelationalOperator.NotEqual: return order != 0;
                case RelationalOperator.GreaterThan: return order > 0;
                case RelationalOperator.LessThan: return order < 0;
                case RelationalOperator.GreaterThanEqualTo: return order >= 0;
                default: return order <= 0;
            }
        }

        private static int? Compare(object actual, object expected)
        {
            if (actual == null || expected == null)
                return null;
            double a, b;
            if (double.TryParse(Convert.ToString(actual, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, out a)
                && double.TryParse(Convert.ToString(expected, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, out b))
                return a.CompareTo(b);
            return string.CompareOrdinal(Convert.ToString(actual, CultureInfo.InvariantCulture), Convert.ToString(expected, CultureInfo.InvariantCulture));
        }
    }

    public class PropertyExpression : Expression
    {
        public PropertyExpression(RelationalOperator op, IECProperty property, object value) : base(property, op, value)
        {
        }

        /// <summary>A comparison written as text: "=", "&lt;&gt;" or "LIKE".</summary>
        public PropertyExpression(string propertyName, string op, string value) : base(propertyName, OperatorOf(op), value)
        {
        }

        public IECProperty LeftSideProperty { get { return LeftSide as IECProperty; } }
        public string Value { get { return Convert.ToString(RightSide, CultureInfo.InvariantCulture); } }

        /// <summary>The operator as the XML form writes it.</summary>
        public string OperatorText
        {
            get { return Operator == RelationalOperator.NotEqual ? "<>" : Operator == RelationalOperator.Like ? "LIKE" : "="; }
        }

        private static RelationalOperator OperatorOf(string op)
        {
            return op == "<>" ? RelationalOperator.NotEqual : op == "LIKE" ? RelationalOperator.Like : RelationalOperator.EqualTo;
        }
    }

    /// <summary>Instances whose id is one of the given ones.</summary>
    public class ECInstanceIdExpression : WhereCriterion
    {
        public const string LHS_ECInstanceID = "ECInstanceId";

        public ECInstanceIdExpression(params string[] instanceIds)
        {
            InstanceIdSet = instanceIds;
        }

        public string LeftSideString { get { return LHS_ECInstanceID; } }
        public RelationalOperator Operator { get { return RelationalOperator.In; } }
        public string[] InstanceIdSet { get; private set; }

        public override bool Matches(IECInstance instance)
        {
            return Array.IndexOf(InstanceIdSet, instance.InstanceId) >= 0;
        }
    }

    /// <summary>Which relationship to follow from an instance, in which direction, to which class.</summary>
    public class RelatedClassSpecifier
    {
        public RelatedClassSpecifier(IECRelationshipClass relationshipClass, RelatedInstanceDirection direction, IECClass relatedClass)
        {
            RelationshipClass = relationshipClass;
            RelatedDirection = direction;
            RelatedClass = relatedClass;
        }

        public RelatedClassSpecifier(IECRelationshipClass relationshipClass, RelatedInstanceDirection direction, bool isRelationshipPolyMorphic)
        {
            RelationshipClass = relationshipClass;
            RelatedDirection = direction;
            IsRelationshipPolyMorphic = isRelationshipPolyMorphic;
        }

        public IECRelationshipClass RelationshipClass { get; private set; }
        public RelatedInstanceDirection RelatedDirection { get; private set; }
        public IECClass RelatedClass { get; private set; }
        public bool IsRelationshipPolyMorphic { get; set; }
        public bool IsRelatedPolyMorphic { get; set; }
    }

    public class QueryRelatedClassSpecifier : RelatedClassSpecifier
    {
        public QueryRelatedClassSpecifier(IECRelationshipClass relationshipClass, RelatedInstanceDirection direction, IECClass relatedClass)
            : base(relationshipClass, direction, relatedClass)
        {
        }

        public QueryRelatedClassSpecifier(IECRelationshipClass relationshipClass, RelatedInstanceDirection direction, bool isRelationshipPolyMorphic)
            : base(relationshipClass, direction, isRelationshipPolyMorphic)
        {
        }
    }

    /// <summary>The properties to select, and the related instances to select with each instance.</summary>
    public class SelectCriteria
    {
        public SelectCriteria()
        {
            SelectAllProperties = true;
            SelectedProperties = new List<IECProperty>();
            SelectedRelatedInstances = new List<RelatedInstanceSelectCriteria>();
        }

        public bool SelectAllProperties { get; set; }
        public List<IECProperty> SelectedProperties { get; private set; }
        public List<RelatedInstanceSelectCriteria> SelectedRelatedInstances { get; private set; }
    }

    public class RelatedInstanceSelectCriteria : SelectCriteria
    {
        public RelatedInstanceSelectCriteria(QueryRelatedClassSpecifier relatedClassSpecifier) : this(relatedClassSpecifier, true)
        {
        }

        public RelatedInstanceSelectCriteria(QueryRelatedClassSpecifier relatedClassSpecifier, bool selectAllProperties)
        {
            RelatedClassSpecifier = relatedClassSpecifier;
            SelectAllProperties = selectAllProperties;
        }

        public QueryRelatedClassSpecifier RelatedClassSpecifier { get; private set; }
    }

    /// <summary>A criterion on the instances related through a relationship.</summary>
    public class RelatedCriterion : WhereCriterion
    {
        public RelatedCriterion(QueryRelatedClassSpecifier relatedClassSpecifier) : this(relatedClassSpecifier, null, null)
        {
        }

        public RelatedCriterion(QueryRelatedClassSpecifier relatedClassSpecifier, WhereCriteria relationshipWhereCriteria, WhereCriteria relatedWhereCriteria)
        {
            RelatedClassSpecifier = relatedClassSpecifier;
            RelationshipWhereCriteria = relationshipWhereCriteria;
            RelatedWhereCriteria = relatedWhereCriteria;
        }

        public QueryRelatedClassSpecifier RelatedClassSpecifier { get; private set; }
        public WhereCriteria RelationshipWhereCriteria { get; private set; }
        public WhereCriteria RelatedWhereCriteria { get; private set; }

        /// <summary>The instance is related through the relationship class.</summary>
        public override bool Matches(IECInstance instance)
        {
            foreach (IECRelationshipInstance relationship in instance.GetRelationshipInstances())
                if (relationship.ClassDefinition.Is(RelatedClassSpecifier.RelationshipClass))
                    return true;
            return false;
        }
    }

    /// <summary>Evaluates where criteria against an instance held in memory.</summary>
    public static class EvaluationHelper
    {
        /// <summary>True when the instance meets the where clause (an empty or missing clause matches all).</summary>
        public static bool IsMatch(object context, IECInstance instance, WhereCriteria criteria)
        {
            return criteria == null || criteria.Matches(instance);
        }
    }

    /// <summary>Reads which classes an instance-count query names (ECSchemaName and ECClassName compared for equality).</summary>
    public static class InstanceCountHelper
    {
        public static bool IsClassConstrained(RepositoryConnection connection, WhereCriteria criteria, out IECClass[] ecClasses)
        {
            ecClasses = null;
            string schemaName = null, className = null;
            for (int i = 0; criteria != null && i < criteria.Count; i++)
            {
                Expression expression = criteria[i] as Expression;
                if (expression == null || (expression.Operator != RelationalOperator.Equal && expression.Operator != RelationalOperator.EqualTo)
                    || (i > 0 && criteria.GetLogicalOperatorAfter(i - 1) != LogicalOperator.AND))
                    continue;
                string name = expression.LeftSide is IECProperty ? ((IECProperty)expression.LeftSide).Name : Convert.ToString(expression.LeftSide, CultureInfo.InvariantCulture);
                if (name == "ECSchemaName")
                    schemaName = Convert.ToString(expression.RightSide, CultureInfo.InvariantCulture);
                else if (name == "ECClassName")
                    className = Convert.ToString(expression.RightSide, CultureInfo.InvariantCulture);
            }
            if (schemaName == null || className == null)
                return false;
            IECSchema schema = Bentley.EC.Persistence.PersistenceServiceFactory.GetService().GetSchema(connection, schemaName);
            IECClass ecClass = schema == null ? null : schema.GetClass(className);
            ecClasses = ecClass == null ? new IECClass[0] : new[] { ecClass };
            return true;
        }
    }
}

namespace Bentley.Serialization
{
    using Bentley.EC.Persistence.Query;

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

