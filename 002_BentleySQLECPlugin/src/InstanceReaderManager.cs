/*
 * Turns EC queries into reader requests against the session's SQL persistence provider, first
 * resolving the requested class or relationship into its mapped classes through the polymorphism
 * helper. Where criteria are converted into a token sequence and reused for every provider call
 * made with them. ID lists of IDChunkSize or more are split into chunks, so each provider call
 * gets at most that many IDs. Results are the concatenation of readers from all provider calls;
 * nothing is merged or de-duplicated here.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Bentley.EC.Persistence.Query;
using Bentley.EC.SchemaMapping;
using Bentley.EC.SQLAdapter;
using Bentley.Exceptions;
using Bentley.ECObjects.Schema;

namespace Bentley.SQLECPlugin
{
    internal class InstanceReaderManager
    {
        private readonly SQLPersistenceProvider m_sqlPersistenceProvider;
        private readonly PolymorphismHelper m_polymorphicHelper;
        private readonly ECQuery m_ecQuery;

        /// <summary>
        /// This serves as both the chunking threshold and the chunk size; DivideToChunks divides by
        /// it, so it is expected to be positive.
        /// </summary>
        public int IDChunkSize
        {
            set { m_idChunkSize = value; }
            get { return m_idChunkSize; }
        }

        private int m_idChunkSize = 20;

        public InstanceReaderManager(SQLSession sqlSession, ECQuery ecQuery)
        {
            m_sqlPersistenceProvider = sqlSession.SQLPersistenceProvider;
            m_polymorphicHelper = sqlSession.PolymorphismHelper;
            m_ecQuery = ecQuery;
        }

        public List<IInstanceReader> GetInstances(IECClass ecClass, bool isPolymorphic, WhereCriteria whereCriteria, params object[] instanceIDs)
        {
            if (ecClass is IECRelationshipClass)
                throw new NotSupportedException(LocalizedStrings.DirectSelectingOfRelationshipsIsCurrentlyNotSupportedBySQLECPlugin);

            // A polymorphic request may yield several mapped classes, and all of their full names
            // go into each provider call.
            var mappedClasses = m_polymorphicHelper.GetMappedClasses(ecClass, isPolymorphic);

            if (mappedClasses.Length == 0)
            {
                throw new SQLPersistenceProviderException(string.Format(CultureInfo.InvariantCulture, LocalizedStrings.QueryFor0ClassIsNotSupportedBecauseThereIsNoAppropriateActiveMapping + LocalizedStrings.UseClassEditorMappingAddInToDefineMapping,
                    ecClass.Name));
            }

            var tokens = WhereClauseSequenceBuilder.WhereCriteriaToTokenSequence(whereCriteria, m_sqlPersistenceProvider.ModifyWhereClauseDelegate, m_ecQuery);
            var classList = ClassesToNames(mappedClasses);

            List<IInstanceReader> instances;

            // A list shorter than the chunk size, or no IDs at all, goes in one call; a list of
            // exactly IDChunkSize IDs takes the chunked path and yields one chunk.
            if ((instanceIDs == null) || (instanceIDs.Length < m_idChunkSize))
            {
                instances = m_sqlPersistenceProvider.GetInstances(tokens, instanceIDs, classList);
            }
            else
            {
                // Every chunk reuses the same tokens and class list, so each returned reader
                // covers only that chunk's IDs under the same filter.
                var chunks = DivideToChunks(instanceIDs);
                instances = new List<IInstanceReader>();
                foreach (var chunk in chunks)
                {
                    var instancesInChunk = m_sqlPersistenceProvider.GetInstances(tokens, chunk, classList);
                    instances.AddRange(instancesInChunk);
                }
            }
            return instances;
        }

        /// <summary>
        /// Returns one reader per combination of mapped relationship, allowed related class and ID
        /// chunk, each paired with the related class it reads so results can be grouped by that
        /// class.
        /// </summary>
        public List<KeyValuePair<IECClass, IInstanceReader>> GetRelationshipInstances(IECClass sourceClass, RelatedInstanceSelectCriteria relatedInstanceSelectCriteria, WhereCriteria whereCriteria, params object[] sourceInstanceIDs)
        {
            if (sourceClass == null)
            {
                throw new ArgumentNullException(LocalizedStrings.SourceClassShouldNotBeNull);
            }

            if (relatedInstanceSelectCriteria == null)
            {
                throw new ArgumentNullException(LocalizedStrings.SourceClassShouldNotBeNull);
            }

            var relationShipClass = relatedInstanceSelectCriteria.RelatedClassSpecifier.RelationshipClass;
            var relatedClass = relatedInstanceSelectCriteria.RelatedClassSpecifier.RelatedClass;
            var direcltionIsForward = relatedInstanceSelectCriteria.RelatedClassSpecifier.RelatedDirection == RelatedInstanceDirection.Forward;
            var isPolymorphRelationship = relatedInstanceSelectCriteria.RelatedClassSpecifier.IsRelationshipPolyMorphic;
            var isPolymorphRelated = relatedInstanceSelectCriteria.RelatedClassSpecifier.IsRelatedPolyMorphic;

            var mappedRelationships = m_polymorphicHelper.GetMappedRelationships(sourceClass, relatedClass, relationShipClass, direcltionIsForward, isPolymorphRelationship);

            if (mappedRelationships.Length == 0)
            {
                // Unlike GetInstances, finding no mapped relationship is not an error here; the
                // caller gets an empty list.
                return new List<KeyValuePair<IECClass, IInstanceReader>>();
            }

            var result = new List<KeyValuePair<IECClass, IInstanceReader>>();

            foreach (var relationship in mappedRelationships)
            {
                // Forward navigation takes the related end from the relationship's target
                // constraint, backward navigation from its source.
                var constraint = (direcltionIsForward) ? relationship.Target : relationship.Source;

                // A relationship whose related end has no allowed mapped class aborts the whole
                // call, even if other relationships were already processed.
                var allowedTargetClasses = m_polymorphicHelper.GetAllowedTargetClasses(constraint, relatedClass, isPolymorphRelated);

                if (allowedTargetClasses.Length == 0)
                {
                    throw new SQLPersistenceProviderException(
                        string.Format(CultureInfo.InvariantCulture,
                            LocalizedStrings.QueryFor0TargetClassIsNotSupportedBecauseThereIsNoAppropriateActiveMapping + LocalizedStrings.UseClassEditorMappingAddInToDefineMapping,
                            relatedClass.Name));
                }

                var tokens = WhereClauseSequenceBuilder.WhereCriteriaToTokenSequence(whereCriteria, m_sqlPersistenceProvider.ModifyWhereClauseDelegate, m_ecQuery);

                foreach (var targetClass in allowedTargetClasses)
                {
                    // The same threshold as in GetInstances applies: fewer than IDChunkSize source
                    // IDs, or none, produce a single reader per target class.
                    if ((sourceInstanceIDs == null) || (sourceInstanceIDs.Length < m_idChunkSize))
                    {
                        var reader = m_sqlPersistenceProvider.GetRelationshipInstances(relationship.ClassFullName(),
                            sourceClass.ClassFullName(), targetClass.ClassFullName(), tokens, direcltionIsForward,
                            sourceInstanceIDs);

                        result.Add(new KeyValuePair<IECClass, IInstanceReader>(targetClass, reader));
                        continue;
                    }

                    var chunks = DivideToChunks(sourceInstanceIDs);
                    foreach (var chunk in chunks)
                    {
                        var chunkReader = m_sqlPersistenceProvider.GetRelationshipInstances(relationship.ClassFullName(),
                            sourceClass.ClassFullName(), targetClass.ClassFullName(), tokens, direcltionIsForward, chunk);

                        result.Add(new KeyValuePair<IECClass, IInstanceReader>(targetClass, chunkReader));                        
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Maps the classes to their full names in input order and throws for a null array.
        /// </summary>
        private static string[] ClassesToNames(params IECClass[] iecClasses)
        {
            if (iecClasses == null)
                throw new ArgumentNullException("iecClasses");

            var arr = new string[iecClasses.Length];
            var i = 0;

            foreach (var ecClass in iecClasses)
            {
                arr[i++] = ecClass.ClassFullName();
            }

            return arr;
        }

        /// <summary>
        /// Example with 45 IDs and chunk size 20: chunksCount = ceil(2.25) = 3, and the loop copies
        /// [0,20), [20,40) and [40,45), leaving i = 3.
        /// </summary>
        private object[][] DivideToChunks(object[] IDs)
        {
            var chunksCount = (int)Math.Ceiling((double)IDs.Length / m_idChunkSize);
            var result = new object[chunksCount][];

            var currentIndex = 0;
            var endIndex = Math.Min(IDs.Length, m_idChunkSize);
            var i = 0;

            // The loop ends after the final partial chunk, because endIndex stays capped at
            // IDs.Length and currentIndex then catches up with it.
            while (currentIndex != endIndex && endIndex <= IDs.Length)
            {
                var chunkSize = endIndex - currentIndex;
                result[i] = new object[chunkSize];

                Array.Copy(IDs, currentIndex, result[i], 0, chunkSize);

                currentIndex = endIndex;
                endIndex = Math.Min(IDs.Length, endIndex + m_idChunkSize);
                i++;
            }

            // This is a consistency check: the number of chunks built must equal the count
            // computed up front, otherwise a ProgrammerException is thrown.
            if (chunksCount != i)
            {
                throw new ProgrammerException(LocalizedStrings.DivisionToChunksWorksImproperly);
            }

            return result;
        }
    }
}
