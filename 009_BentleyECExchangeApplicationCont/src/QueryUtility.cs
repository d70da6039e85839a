/*
 * Collects schema names and builds or matches queries for the related-instance selections of an EC
 * query. RetrieveUsedSchemaNames reads the query's own classes, then recurses through nested
 * related-instance selections so that related and relationship classes at any depth add their
 * schemas. GreateSimpleChildQuery turns one selection into a standalone query on its related
 * class, within what the class policy allows. FindUsedEntryPoins pairs saved related queries with
 * selection criteria.
 */
using System;
using System.Collections.Generic;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECExchange;



namespace Bentley.ECExchangeApplication.Controls
    {
    abstract class QueryUtility
        {
        public static List<string> RetrieveUsedSchemaNames (ECQuery ecQuery)
            {
            List<String> usedSchemas = new List<string>();
            // Names keep first-seen order, and the Contains check stops a schema used by several
            // classes from being added twice.
            foreach (ECObjects.Schema.IECClass tempClass in ecQuery.Classes)
                {
                if (!usedSchemas.Contains(tempClass.Schema.Name))
                    {
                    usedSchemas.Add(tempClass.Schema.Name);
                    }
                }
            foreach (RelatedInstanceSelectCriteria relSelect in ecQuery.SelectClause.SelectedRelatedInstances)
                {
                RetrieveUsedSchemas(relSelect, usedSchemas);
                }
            return usedSchemas;
            }

        /// <summary>
        /// Adds the related class's schema and the relationship class's schema, then recurses into
        /// nested selections, sharing one list so names stay unique across all levels.
        /// </summary>
        private static void RetrieveUsedSchemas( RelatedInstanceSelectCriteria relSelect, List<String> schemas)
            {
            ECObjects.Schema.IECClass relatedClass = relSelect.RelatedClassSpecifier.RelatedClass;
            if (!schemas.Contains(relatedClass.Schema.Name))
                {
                schemas.Add(relatedClass.Schema.Name);
                }
            ECObjects.Schema.IECClass relationship = relSelect.RelatedClassSpecifier.RelationshipClass;
            if (!schemas.Contains(relationship.Schema.Name))
                {
                schemas.Add(relationship.Schema.Name);
                }
            foreach (Bentley.EC.Persistence.Query.RelatedInstanceSelectCriteria iterSelect in relSelect.SelectedRelatedInstances)
                {
                RetrieveUsedSchemas(iterSelect, schemas);
                }
            }

        public static ECQuery GreateSimpleChildQuery(Bentley.ECSystem.Repository.RepositoryConnection connection, RelatedInstanceSelectCriteria relation)
            {
            ECObjects.Schema.IECClass relatedClass = relation.RelatedClassSpecifier.RelatedClass;
            // Polymorphism starts from the selection's own flag and is overridden below only when
            // the policy rules out one form of selection.
            ECQuery query = QueryHelper.CreateQuery(relatedClass.Schema, relation.RelatedClassSpecifier.IsRelatedPolyMorphic, relatedClass.Name);

            PersistenceServicePolicy policy = PersistenceServiceFactory.GetService().GetClassPolicy(connection, relatedClass, null);
            // If only polymorphic selection is supported, the query is forced polymorphic; if
            // polymorphic selection is unsupported, it is forced non-polymorphic; when both are
            // supported the original flag stands.
            if (policy.SelectablePolymorphically.Supported && !policy.Selectable.Supported)
                {
                query.SearchClasses[0].IsPolymorphic = true;
                }
            else if (!policy.SelectablePolymorphically.Supported)
                {
                query.SearchClasses[0].IsPolymorphic = false;
                }
            return query;
            }

        public static List<RelatedInstanceSelectCriteria> FindUsedEntryPoins(List<RelatedInstanceSelectCriteria> allRelationships, List<Query> relatedQueries)
            {
            List<RelatedInstanceSelectCriteria> usedEntryPoins = new List<RelatedInstanceSelectCriteria>();
            foreach (Query query in relatedQueries)
                {
                // A match needs the same relationship name, target class name and direction. The
                // break keeps only the first matching criterion per query, a query with no match
                // adds nothing, and two queries matching one criterion add it twice.
                foreach (RelatedInstanceSelectCriteria select in allRelationships)
                    {
                    if (query.RelatedQueryRelationship == select.RelatedClassSpecifier.RelationshipClass.Name &&
                        query.RelatedQueryTargetClass == select.RelatedClassSpecifier.RelatedClass.Name &&
                        query.RelatedQueryDirection == select.RelatedClassSpecifier.RelatedDirection)
                        {
                        usedEntryPoins.Add(select);
                        break;
                        }
                    }
                }
            return usedEntryPoins;
            }


        }
    }
