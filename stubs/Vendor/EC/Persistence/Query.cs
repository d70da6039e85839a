// Stand-in for the maker's EC persistence framework (Bentley.EC.Persistence.Query): the query (search
// classes, where criteria, selected properties and related instances, max results), its criteria, and
// their evaluation against an instance.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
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
        public bool IsPolymorphic { get; private set; }
    }

    /// <summary>A query over the classes of a repository.</summary>
    public class ECQuery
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
    }

    /// <summary>One criterion of a query's where clause (an expression, or a group of criteria).</summary>
    public abstract class WhereCriterion
    {
    }

    public enum LogicalOperator { AND, OR }

    public enum RelationalOperator { Equal, EqualTo, NotEqual, GreaterThan, LessThan, GreaterThanEqualTo, LessThanEqualTo, In }

    /// <summary>Criteria joined by logical operators (AND when none is given).</summary>
    public class WhereCriteria : WhereCriterion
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
    }

    public class PropertyExpression : Expression
    {
        public PropertyExpression(RelationalOperator op, IECProperty property, object value) : base(property, op, value)
        {
        }

        public IECProperty LeftSideProperty { get { return (IECProperty)LeftSide; } }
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
        public RelatedCriterion(QueryRelatedClassSpecifier relatedClassSpecifier, WhereCriteria relationshipWhereCriteria, WhereCriteria relatedWhereCriteria)
        {
            RelatedClassSpecifier = relatedClassSpecifier;
            RelationshipWhereCriteria = relationshipWhereCriteria;
            RelatedWhereCriteria = relatedWhereCriteria;
        }

        public QueryRelatedClassSpecifier RelatedClassSpecifier { get; private set; }
        public WhereCriteria RelationshipWhereCriteria { get; private set; }
        public WhereCriteria RelatedWhereCriteria { get; private set; }
    }

    /// <summary>Evaluates where criteria against an instance held in memory.</summary>
    public static class EvaluationHelper
    {
        public static bool IsMatch(object context, IECInstance instance, WhereCriteria criteria)
        {
            if (criteria == null || criteria.Count == 0)
                return true;
            bool result = IsMatch(instance, criteria[0]);
            for (int i = 1; i < criteria.Count; i++)
            {
                bool next = IsMatch(instance, criteria[i]);
                result = criteria.GetLogicalOperatorAfter(i - 1) == LogicalOperator.AND ? result && next : result || next;
            }
            return result;
        }

        private static bool IsMatch(IECInstance instance, WhereCriterion criterion)
        {
            if (criterion is WhereCriteria)
                return IsMatch(null, instance, (WhereCriteria)criterion);
            if (criterion is ECInstanceIdExpression)
                return Array.IndexOf(((ECInstanceIdExpression)criterion).InstanceIdSet, instance.InstanceId) >= 0;
            Expression expression = criterion as Expression;
            if (expression == null)
                throw new NotSupportedException("Criterion " + criterion.GetType().Name + " cannot be evaluated in memory.");
            string name = expression.LeftSide is IECProperty ? ((IECProperty)expression.LeftSide).Name : Convert.ToString(expression.LeftSide, CultureInfo.InvariantCulture);
            IECPropertyValue value = instance.FindPropertyValue(name, false, false, false);
            object actual = value == null ? null : value.NativeValue;
            if (expression.Operator == RelationalOperator.In)
            {
                foreach (object item in (IEnumerable)expression.RightSide)
                    if (Compare(actual, item) == 0)
                        return true;
                return false;
            }
            int? order = Compare(actual, expression.RightSide);
            switch (expression.Operator)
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

        /// <summary>Numbers compared as numbers, anything else as invariant text; null when either side is null.</summary>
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
