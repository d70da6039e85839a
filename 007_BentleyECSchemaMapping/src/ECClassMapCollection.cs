/*
 * Keeps ECClassMap and ECRelationshipMap objects together in one hashtable keyed by each map's
 * FullName. Add and the indexer setter keep each key equal to its map's FullName and reject
 * duplicates or nulls. GetClass and GetRelationship look maps up by full name and throw when the
 * stored map is of the other kind. The sorted-name methods split the same table by map kind, and
 * enumeration yields the maps themselves.
 */
using System;
using System.Collections;
using System.Globalization;

using Bentley.EC.Persistence.Query;

namespace Bentley.EC.SchemaMapping
    {
    [CLSCompliant(false)]
    public class ECClassMapCollection : IEnumerable
        {
        /// <summary>
        /// Single store for both class and relationship maps; relationship maps are told apart only
        /// by their runtime type.
        /// </summary>
        readonly Hashtable _classMaps = new Hashtable();

        public void Add(ECClassMap ecClassMap)
            {
            // The emptiness check is on ECClassName, while the key used below is FullName.
            if (String.IsNullOrEmpty(ecClassMap.ECClassName))
                throw new ArgumentException(LocalizedStrings.AddedClassMapShouldNotHaveAnEmptyName,
                                            "ecClassMap");

            // Duplicates are found by full name before Hashtable.Add, which would also throw on an
            // existing key.
            if (ContainsMap(ecClassMap.FullName))
                throw new Exception(string.Format(CultureInfo.InvariantCulture, LocalizedStrings.ClassMapWithName0AlreadyExists, ecClassMap.ECClassName));
            _classMaps.Add(ecClassMap.FullName, ecClassMap);
            }

        public void Remove(string fullName)
            {
            // The indexer returns null for an unknown name, and that null becomes an exception
            // here.
            ECClassMap ecClassMap = this[fullName];
            if (ecClassMap == null)
                throw new Exception(string.Format(CultureInfo.InvariantCulture, LocalizedStrings.ClassMapWithName0DoesnTExist,
                            fullName));

            _classMaps.Remove(fullName);
            }

        public void Clear()
            {
            _classMaps.Clear();
            }

        public ECClassMap this[string fullName]
            {
            get
                {
                // Hashtable yields null for a missing key, so callers test the result for null.
                return ((ECClassMap)_classMaps[fullName]);
                }
            set
                {
                if (value != null)
                    {
                    // Keeps each key equal to its map's FullName; for example, setting key "A" to
                    // a map whose FullName is "B" throws.
                    if (fullName != value.FullName)
                        throw new Exception(
                            string.Format(CultureInfo.InvariantCulture, LocalizedStrings.IsNotAnAppropriateIndexFor1MappingUseECClassMapFullName,
                                            fullName, value.FullName));

                    // Unlike Add, this replaces an existing entry as well as adding a new one.
                    _classMaps[fullName] = value;
                    }
                else
                    throw new Exception(string.Format(CultureInfo.InvariantCulture, LocalizedStrings.TryingToSet0MappingToNULL, fullName));
                }
            }

        public ECClassMap GetClass(string fullName)
            {
            ECClassMap ecClass = this[fullName];
            // A missing name yields null, and only a name that holds a relationship map throws.
            if (ecClass == null)
                return null;

            if (ecClass is ECRelationshipMap)
                throw new Exception(
                    string.Format(CultureInfo.InvariantCulture, LocalizedStrings.ClassMapWithName0IsARelationshipMap, fullName));


            return ecClass;
            }

        public ECRelationshipMap GetRelationship(string fullName)
            {
            ECClassMap ecClass = this[fullName];
            if (ecClass == null)
                return null;

            // invalid index used, it is not a ECRelationship
            if (ecClass is ECRelationshipMap)
                return (ECRelationshipMap)ecClass;

            throw new Exception(
                string.Format(CultureInfo.InvariantCulture, LocalizedStrings.RelationshipMapWithName0IsAClassMap, fullName));

            }

        /// <summary>
        /// Returns array list with sorted ECClass full names from A to Z
        /// </summary>
        public ArrayList GetClassesFullNamesSortedAZ()
            {
            ArrayList classNames = new ArrayList();
            foreach (ECClassMap ecClassMap in _classMaps.Values)
                if (ecClassMap is ECRelationshipMap == false)
                    classNames.Add(ecClassMap.FullName);

            // Sorts the names with the default comparer for strings.
            classNames.Sort();
            return classNames;
            }

        public ArrayList GetRelationshipsFullNamesSortedAZ()
            {
            ArrayList classNames = new ArrayList();
            foreach (ECClassMap ecClassMap in _classMaps.Values)
                if (ecClassMap is ECRelationshipMap)
                    classNames.Add(ecClassMap.FullName);

            classNames.Sort();
            return classNames;
            }

        public int Count
            {
            get { return _classMaps.Count; }
            }

        public bool ContainsMap(string fullName)
            {
            // Null or empty names return false before Hashtable.Contains is reached, since it
            // throws on a null key.
            return (!String.IsNullOrEmpty(fullName) && _classMaps.Contains(fullName));
            }

        #region IEnumerable Members

        /// <summary>
        /// Enumerates the stored maps in hashtable order, which is not sorted.
        /// </summary>
        public IEnumerator GetEnumerator()
            {
            return _classMaps.Values.GetEnumerator();
            }

        #endregion
        }
    }
