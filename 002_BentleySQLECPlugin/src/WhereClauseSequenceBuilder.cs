/*
 * Turns a WhereCriteria tree from an ECQuery into a bracketed SQL TokenSequence. Each criterion is
 * dispatched by its exact runtime type. Instance-ID expressions become an INSTANCE_ID comparison
 * and property expressions a property comparison. Nested WhereCriteria recurse into another
 * bracketed group, and other types go to the caller's custom processor. Operators map to
 * ValueComparisonOperation, and right-hand values are flattened into a list for AppendValuesList.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using Bentley.EC.SchemaMapping;
using Bentley.EC.SchemaMapping.SQLBuilder;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;

namespace Bentley.SQLECPlugin
    {
    [CLSCompliant(false)]
    public static class WhereClauseSequenceBuilder
        {
        ///<summary>
        /// Build the contents of the WHERE clause based on the criteria specified in the ECQuery.
        ///</summary>
        /// <param name="customProcessor">Method provided by consumer which parses IWhereCriteria object into SQL.</param>
        public static TokenSequence WhereCriteriaToTokenSequence(WhereCriteria whereCriteria, ModifyWhereClause customProcessor, ECQuery ecQuery)
            {
            // With criteria A, B and C joined by And and then Or, the result is "( A And B Or C
            // )"; each nested group gets its own brackets. Null or empty criteria give an empty
            // sequence with no brackets.
            TokenSequence tokenSeqAllCriteria = new TokenSequence();
            if (null == whereCriteria || 0 == whereCriteria.Count)
                {
                return tokenSeqAllCriteria;
                }

            // convert each criterion into local language and append with logical operators
            for (int i = 0; i < whereCriteria.Count; i++)
                {
                tokenSeqAllCriteria.AppendSequence(WhereCriterionToTokenSequence(whereCriteria[i], customProcessor, ecQuery));

                // don't append logical operator after the last criterion
                if (i == (whereCriteria.Count - 1))
                    {
                    continue;
                    }

                // append logical operator
                LogicalOperator logicalOp = whereCriteria.GetLogicalOperatorAfter(i);
                tokenSeqAllCriteria.AppendLogicalOperator(logicalOp.ToString());
                }

            // wrap whole where clause criteria in outside brackets
            TokenSequence resultTokenSeq = new TokenSequence();

            // Brackets are added only when something was produced, so a group that converts to no
            // tokens leaves nothing behind.
            if (0 < tokenSeqAllCriteria.Length)
                {
                resultTokenSeq.AppendOpenBracket();
                resultTokenSeq.AppendSequence(tokenSeqAllCriteria);
                resultTokenSeq.AppendCloseBracket();
                }

            return resultTokenSeq;
            }


        /// <summary>
        /// Exact types are compared with ==, so subclasses of the listed types do not match here
        /// and reach customProcessor or the final exception. ECInstanceIdExpression is tested
        /// before the generic expression types.
        /// </summary>
        private static TokenSequence WhereCriterionToTokenSequence(WhereCriterion whereCriterion, 
            ModifyWhereClause customProcessor, ECQuery ecQuery)
            {
            Type whereCriterionType = whereCriterion.GetType();
            if (whereCriterionType == typeof (ECInstanceIdExpression))
                {
                return InstanceIDExpressionToTokenSequence(whereCriterion as ECInstanceIdExpression);
                }

            if (whereCriterionType == typeof(PropertyExpression) || whereCriterionType == typeof(Expression))
                {
                return PropertyExpressionToTokenSequence(whereCriterion as Expression);
                }

            if (whereCriterionType == typeof(RelatedCriterion))
                {
                throw new NotImplementedException(LocalizedStrings
                    .ProcessingOfRelatedCriterionIsNotImplementedYet);
                }

            if (whereCriterionType == typeof(WhereCriteria))
                {
                return WhereCriteriaToTokenSequence(whereCriterion as WhereCriteria, customProcessor, ecQuery);
                }

            // The processor receives the criterion and the whole query, and its sequence is used
            // as it is.
            if (customProcessor != null)
                {
                return customProcessor(whereCriterion, ecQuery);
                }

            throw new NotImplementedException(String.Format(CultureInfo.InvariantCulture, LocalizedStrings
                .UnknownTypeOfExpressionFound0, whereCriterion));
            }

        private static TokenSequence InstanceIDExpressionToTokenSequence (ECInstanceIdExpression expression)
            {
            // Only the ECInstanceID left side is accepted, and IDs can only be matched for
            // equality or set membership.
            if (expression.LeftSideString != ECInstanceIdExpression.LHS_ECInstanceID)
                {
                throw new UnsupportedWhereClauseExpressionException(expression, String.Format(CultureInfo.InvariantCulture, LocalizedStrings
                                                    .LeftSideOfExpressionIsNotEqualTo0, ECInstanceIdExpression.LHS_ECInstanceID));
                }

            if (expression.Operator != RelationalOperator.Equal &&
                expression.Operator != RelationalOperator.EqualTo &&
                expression.Operator != RelationalOperator.In)
                {
                throw new UnsupportedWhereClauseExpressionException(expression, String.Format(CultureInfo.InvariantCulture, LocalizedStrings
                                                    .Operator0IsNotSupportedForECInstanceIDExpression, expression.Operator));
                }

            // retrieve the list of Instance IDs for the query lookup 
            var expressionValues = new List<object>(expression.InstanceIdSet);

            // The column name is the literal INSTANCE_ID; Equal and EqualTo map to EQUAL and In
            // maps to ANY_OF.
            return BuildWhereForMultiFieldMap("INSTANCE_ID", expression.Operator, expressionValues);
            }

        private static TokenSequence PropertyExpressionToTokenSequence(Expression expression)
            {
            string propName;
            PropertyExpression propExpression = expression as PropertyExpression;
            if (null != propExpression)
                {
                // A PropertyExpression names its property through LeftSideProperty; a plain
                // Expression's left side may be an IECProperty or a non-empty string.
                propName = propExpression.LeftSideProperty.Name;
                }
            else
                {
                propName = GetPropertyNameFromLeftSide(expression.LeftSide);
                }

            var propValues = GetValuesFromRightSide(expression.RightSide);

            return BuildWhereForMultiFieldMap(propName, expression.Operator, propValues);
            }

        /// <summary>
        /// Equal and EqualTo both give EQUAL. Any other operator not listed throws
        /// ArgumentException, which is also how unsupported operators in property expressions are
        /// rejected.
        /// </summary>
        private static ValueComparisonOperation RelationalOperator2ValueComparisonOperation (RelationalOperator ro)
            {
            switch (ro)
                {
                case RelationalOperator.EqualTo:
                    {
                    return ValueComparisonOperation.EQUAL;
                    }
                case RelationalOperator.In:
                    {
                    return ValueComparisonOperation.ANY_OF;
                    }  
                case RelationalOperator.Equal:
                    {
                    return ValueComparisonOperation.EQUAL;
                    }
                case RelationalOperator.NotEqual:
                    {
                    return ValueComparisonOperation.NOT_EQUAL;
                    }     
                case RelationalOperator.GreaterThan:
                    {
                    return ValueComparisonOperation.GREATER_THAN;
                    }        
                case RelationalOperator.LessThan:
                    {
                    return ValueComparisonOperation.LESS_THAN;
                    }       
                case RelationalOperator.GreaterThanEqualTo:
                    {
                    return ValueComparisonOperation.GREATER_OR_EQUAL_TO;
                    }
                case RelationalOperator.LessThanEqualTo:
                    {
                    return ValueComparisonOperation.LESS_OR_EQUAL_TO;
                    }
                default:
                    {
                    throw new ArgumentException(String.Format(CultureInfo.InvariantCulture, LocalizedStrings
                                                                .SqlECPluginDoesnTSupportRelationalOperatorValue0, ro));
                    }
                }
            }

        /// <summary>
        /// Emits name, operator and value list, so Width GreaterThan [5] becomes Width,
        /// GREATER_THAN, (5). Single values and In lists take the same shape.
        /// </summary>
        private static TokenSequence BuildWhereForMultiFieldMap (string name, RelationalOperator op, List<object> values)
            {
            TokenSequence tokenSeqText = new TokenSequence();

            tokenSeqText.AppendPropertyReference(name);
            tokenSeqText.AppendRelationalOperator(RelationalOperator2ValueComparisonOperation(op));
            tokenSeqText.AppendValuesList(values);

            return tokenSeqText;
            }


        private static string GetPropertyNameFromLeftSide (object p)
            {
            IECProperty lhsProperty = p as IECProperty;
            if (null != lhsProperty)
                {
                return lhsProperty.Name;
                }

            string lhsString = p as string;
            if (!String.IsNullOrEmpty(lhsString))
                {
                return lhsString;
                }

            // Null, an empty string or any other type ends here.
            throw new UnsupportedWhereClauseExpressionException(p, LocalizedStrings
                .LeftSideOfExpressionIsUnknown);
            }

        private static List<object> GetValuesFromRightSide (object p)
            {
            List<object> returnList = new List<object>();
            IECPropertyValue pv = p as IECPropertyValue;
            if (null != pv)
                {
                // A property value is unwrapped to a plain value by ECTypeConverter.
                returnList.Add(ECTypeConverter.FromECPropertyValue(pv));
                return returnList;
                }

            // The string check comes before IEnumerable because a string enumerates its
            // characters, which would turn "abc" into 'a', 'b', 'c'.
            if (p is string)
                {
                returnList.Add(p);
                return returnList;
                }

            IEnumerable pList = p as IEnumerable;
            // Each element is copied as it is, and an empty sequence gives an empty list.
            if (pList != null)
                {
                foreach (object pItem in pList)
                    {
                    returnList.Add(pItem);
                    }
                return returnList;
                }

            // Anything else, including null, becomes a single-element list.
            returnList.Add(p);
            return returnList;
            }
        }
    }
