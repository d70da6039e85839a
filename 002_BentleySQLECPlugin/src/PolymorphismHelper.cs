using System;
using System.Collections.Generic;
using System.Collections;
using Bentley.ECObjects.Schema;
using Bentley.EC.SchemaMapping;

namespace Bentley.SQLECPlugin
{
    [CLSCompliant(false)]
    public class PolymorphismHelper
    {
        protected ECSchemaAnalyzer _schemaAnalyzer;
        protected ECSchemaMap _schemaMap;
        protected IECSchema _schema;

        public ECSchemaAnalyzer ECSchemaAnalyzer
        {
            get { return _schemaAnalyzer; }
        }

        /// <summary>
        /// Shared static comparer, so class equality in IntersectLists does not depend on object
        /// identity.
        /// </summary>
        static protected ECClassComparer _classComparer = new ECClassComparer();

        public PolymorphismHelper(IECSchema schema, ECSchemaMap schemaMap)
        {
            if (null == schema)
            {
                throw new ArgumentNullException("schema");
            }
            if (null == schemaMap)
            {
                throw new ArgumentNullException("schemaMap");
            }

            _schema = schema;
            _schemaMap = schemaMap;
            // The analyzer is built once per helper; derived class lookups use this snapshot of
            // the schema.
            this._schemaAnalyzer = new ECSchemaAnalyzer(false, _schema);
        }

        /// <summary>
        /// Gets a list of all classes mapped for the class depending on polymorphism state
        /// </summary>
        /// <param name="baseClass">The prototypical class</param>
        /// <param name="isPolymorphic">Polymorphic state</param>
        /// <returns></returns>
        public virtual IECClass[] GetMappedClasses(IECClass baseClass, bool isPolymorphic)
        {
            if (isPolymorphic)
            {
                return GetMappedClasses(baseClass);
            }
            else
            {
                // Non-polymorphic: only the class itself counts, and only when its map state is
                // Mapped; otherwise an empty array is returned, never null.
                ECClassMap cm = _schemaMap.ClassMaps[ECClassMap.ClassFullName(baseClass)];
                if ((cm != null) && (cm.State == States.Active))
                {
                    return new IECClass[] { baseClass};
                }
                else return new IECClass[0];
            }
        }

        /// <summary>
        /// Gets, based on the calling parameters passed in, all the relationship classes that have been
        /// mapped or are eligible to be mapped based on the target and relationship classes and the
        /// polymorphism values.
        /// </summary>
        /// <param name="sourceClass">class on one end of the relationship</param>
        /// <param name="targetClass">class on the other end of the relationship</param>
        /// <param name="relationshipClass">the main relationship calss</param>
        /// <param name="isForward">true for forward navigation, false for backward</param>
        /// <param name="isPolymorphic">true for polymorphic</param>
        /// <returns></returns>
        public virtual IECRelationshipClass[] GetMappedRelationships(IECClass sourceClass, 
            IECClass targetClass, IECRelationshipClass relationshipClass, bool isForward, bool isPolymorphic)
        {
            if (isPolymorphic)
            {
                // In polymorphic mode targetClass is ignored; only the source end and the
                // relationship's derived classes are checked.
                return GetMappedRelationships(sourceClass, relationshipClass, isForward);
            }
            else
            {
                ECClassMap cm = _schemaMap.ClassMaps[ECClassMap.ClassFullName(relationshipClass)];
                if ((cm != null) && (cm.State == States.Active))
                {
                    return new IECRelationshipClass[] { relationshipClass };
                }
                else return new IECRelationshipClass[0];
            }
        }

        /// <summary>
        /// Gets the list of all possible allowable classes on the other end of the target constraint
        /// given the current value
        /// </summary>
        /// <param name="targetConstraint">constraint on the other end of the relationship</param>
        /// <param name="targetClass">the current end</param>
        /// <param name="isPolymorphic">polymorphism requirement</param>
        /// <returns></returns>
        public virtual IECClass[] GetAllowedTargetClasses(IECRelationshipConstraint targetConstraint,
            IECClass targetClass, bool isPolymorphic)
        {
            // Only the first class of the constraint is used; an empty constraint throws here.
            IECClass targetConstraintClass = targetConstraint.GetClasses()[0].Class;

            IECClass[] possibleTargetConstraintClasses = 
                    GetMappedClasses(targetConstraintClass, targetConstraint.IsPolymorphic);
            IECClass[] currentTargetClasses = GetMappedClasses(targetClass, isPolymorphic);

            // The result keeps the order of the constraint side and holds only classes present in
            // both lists.
            return IntersectLists(possibleTargetConstraintClasses, currentTargetClasses);
        }

        /// <summary>
        /// Retrieves mapping information for source and target relationship end-points.
        /// </summary>
        /// <remarks>
        /// Note that ECSqlTable assisted loading requires this because all of the relationship
        /// maps have to have source and target information in SQL Server.
        /// </remarks>
        /// <param name="classMap">passed as instance of RelationshipMap, but be aware that the 
        /// passed object is not really a relationship map, as it expects to be, but really a plain ECClassMap, 
        /// and needs to call the ECClassName method to retrieve the real class name off of the object, since
        /// the object was downcast to the wrong type of ECClassMap</param>
        /// <param name="sourceMap">out - class map at source end of the relationship</param>
        /// <param name="targetMap">out - class map at target end of the relationship</param>
        public void FindAnySourceAndTargetMapping(ECRelationshipMap classMap, out ECClassMap sourceMap, out ECClassMap targetMap)
        {
            sourceMap = null;
            targetMap = null;

            // The cast throws if the name does not resolve to a relationship class in this schema.
            IECRelationshipClass srcTrgEndPoints = (IECRelationshipClass)_schema.GetClass(classMap.ECClassName);
            
            // The first constraint class with any mapped class or subclass wins; its first mapped
            // class gives the map. Maps stay null when none is found.
            foreach (IECRelationshipConstraintClass sourceConstraintClass in srcTrgEndPoints.Source.GetClasses())
            {
                IECClass[] sourceClasses = GetMappedClasses(sourceConstraintClass.Class, true);
                if (0 < sourceClasses.Length)
                {
                    sourceMap = _schemaMap.ClassMaps[ECClassMap.ClassFullName(sourceClasses[0])];
                    break;
                }
            }

            foreach (IECRelationshipConstraintClass targetConstraintClass in srcTrgEndPoints.Target.GetClasses())
            {
                IECClass[] targetClasses = GetMappedClasses(targetConstraintClass.Class, true);
                if (0 < targetClasses.Length)
                {
                    targetMap = _schemaMap.ClassMaps[ECClassMap.ClassFullName(targetClasses[0])];
                    break;
                }
            }
        }

        /// <summary>
        /// True when the class or one of the classes derived from it is selectable through the provider.
        /// </summary>
        public static bool IsSelectablePolymorphically(IECClass ecClass, ECSchemaAnalyzer schemaAnalyzer,
            Bentley.EC.Plugin.PersistenceProvider provider, Bentley.ECSystem.Repository.RepositoryConnection connection,
            Bentley.Collections.IExtendedParameters extendedParameters)
        {
            List<IECClass> classes = schemaAnalyzer.GetClassDescriptor(ecClass.Schema.Name, ecClass.Name).GetDerivedClasses();
            classes.Insert(0, ecClass);
            string[] assertions = { Bentley.EC.Persistence.PersistenceServicePolicy.PolicyAssertionNames.Selectable };
            foreach (IECClass lClass in classes)
            {
                var policy = new Bentley.EC.Persistence.PersistenceServicePolicy();
                provider.GetClassPolicy(policy, connection, lClass, assertions, extendedParameters);
                if (null != policy.Selectable && policy.Selectable.Value)
                    return true;
            }
            return false;
        }

        #region Protected Methods

        /// <summary>
        /// Gets the passed in base class, if it is mapped, together with all of its mapped derived
        /// classes that are of the same kind (relationship class or not) as the base class.
        /// </summary>
        /// <param name="baseClass">The class on which to base the results.</param>
        /// <returns>The mapped classes</returns>
        protected IECClass[] GetMappedClasses(IECClass baseClass)
        {
            // if we are dealing with relationship classes derived from a base class excempt from mapping, 
            // (for example IFile) we don't want other subclasses of that class (such as IFolder) map to a single common relationship table
            bool isRelClassBase = baseClass is IECRelationshipClass;

            ECSchemaAnalyzer.ECClassDescriptor classDescriptor = _schemaAnalyzer.GetClassDescriptor(baseClass.Schema.Name, baseClass.Name);
            List<IECClass> classes = classDescriptor.GetDerivedClasses();

            ArrayList ret = new ArrayList(classes.Count + 1);

            ECClassMap rootClassMap = _schemaMap.ClassMaps[ECClassMap.ClassFullName(baseClass)];
            if ((rootClassMap != null) && (rootClassMap.State == States.Active))
            {
                // The base class comes first when mapped, so callers taking index 0 prefer it over
                // its subclasses.
                ret.Add(baseClass);
            }

            foreach (IECClass lClass in classes)
            {
                // Ensure derived class has the same ECClass type
                IECRelationshipClass descendentRelClass = lClass as IECRelationshipClass;
                // Keeps a derived class only when it is of the same kind as the base.
                if ((descendentRelClass != null && isRelClassBase != false) || (descendentRelClass == null && isRelClassBase == false))
                {
                    ECClassMap classNameMap = _schemaMap.ClassMaps[ECClassMap.ClassFullName(lClass)];

                    if ((classNameMap != null) && (classNameMap.State == States.Active))
                    {
                        // The check stops duplicate entries when the derived list repeats a class.
                        if (!ret.Contains(lClass))
                        {
                            ret.Add(lClass);
                        }
                    }
                }
            }

            return (IECClass[])ret.ToArray(typeof(IECClass));
        }

        /// <summary>
        /// Returns all relationship classes that are derived from a given relationship class and is 
        /// mapped for a given source class
        /// </summary>
        /// <param name="sourceClass">The source class object</param>
        /// <param name="relationshipClass">relationship class</param>
        /// <param name="isForward">Boolean to identify forward or backward relationship</param>
        /// <returns>The mapped classes</returns>
        protected IECRelationshipClass[] GetMappedRelationships(IECClass sourceClass, IECRelationshipClass relationshipClass, 
            bool isForward)
        {
            IECClass[] classes = GetMappedClasses(relationshipClass);
            ArrayList ret = new ArrayList(classes.Length);

            foreach(IECClass lClass in classes)
            {
                IECRelationshipClass relClass = (IECRelationshipClass)lClass;
                // Relationships with an empty source or target constraint are never returned.
                if (relClass.Source.GetClassCount() > 0 && relClass.Target.GetClassCount() > 0)
                {
                    // Set the constraint to the end we are matching.
                    IECRelationshipConstraint constraint = (isForward) ? relClass.Source : relClass.Target;
                    foreach(IECRelationshipConstraintClass constraintClass in constraint.GetClasses())
                    {
                        IECClass matchClass = constraintClass.Class;
                        // A polymorphic constraint accepts subclasses through Is; otherwise the
                        // class must be the same object.
                        if ((constraint.IsPolymorphic && sourceClass.Is(matchClass))
                            || (!constraint.IsPolymorphic && sourceClass == matchClass))
                        {
                            ret.Add(relClass);
                            break;
                        }
                    }
                }
            }

            return (IECRelationshipClass[])ret.ToArray(typeof(IECRelationshipClass));
        }


        #endregion

        #region Private Methods
        private static IECClass[] IntersectLists(IECClass[] a, IECClass[] b)
        {
            ArrayList retArray = new ArrayList();

            // Null or empty input on either side gives an empty array, never null.
            if (a == null || b == null || a.Length == 0 || b.Length == 0)
            {
                return new IECClass[0];
            }

            foreach (IECClass lClassFromLeft in a)
            {
                foreach (IECClass lClassFromRight in b)
                {
                    if (_classComparer.Equals(lClassFromLeft, lClassFromRight))
                    {
                        retArray.Add(lClassFromLeft);
                        break;
                    }
                }
            }

            return (IECClass[])retArray.ToArray(typeof(IECClass));
        }
        #endregion
    }
}
