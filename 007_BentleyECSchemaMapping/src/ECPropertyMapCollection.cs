/*
 * Holds property maps keyed by their ECPropertyName in a Hashtable, so each name appears once; Add
 * and Remove throw on a duplicate or unknown name, while the indexer can add or replace under any
 * key.
 */
using System;
using System.Collections;

namespace Bentley.EC.SchemaMapping 
{
	[CLSCompliant(false)]
	public class ECPropertyMapCollection : IEnumerable
	{

		#region Fields

		private readonly Hashtable _propertyMaps = new Hashtable();

		#endregion

		public void Add(ECPropertyMap ecPropertyMap)
		{
			// A null or empty name is rejected here before it could become a Hashtable key.
			if (string.IsNullOrEmpty(ecPropertyMap.ECPropertyName))
				throw new ArgumentException(LocalizedStrings.AddedPropertyMapShouldNotHaveAnEmptyName, "ecPropertyMap");
			if (ContainsMap(ecPropertyMap.ECPropertyName))
				throw new Exception(string.Format(System.Globalization.CultureInfo.InvariantCulture, LocalizedStrings.PropertyMapWithName0AlreadyExists, ecPropertyMap.ECPropertyName));
			_propertyMaps.Add(ecPropertyMap.ECPropertyName, ecPropertyMap);
		}

		public void Remove(string ecPropertyName)
		{
			ECPropertyMap ecPropertyMap = this[ecPropertyName];
			if (ecPropertyMap == null)
				throw new Exception(string.Format(System.Globalization.CultureInfo.InvariantCulture, LocalizedStrings.PropertyMapWithName0DoesnTExist, ecPropertyName));
			_propertyMaps.Remove(ecPropertyName);
		}

		public void Clear()
		{
			_propertyMaps.Clear();
		}

		/// <summary>
		/// property name
		/// </summary>
		public ECPropertyMap this[string ecPropertyName]
		{
			// Hashtable returns null for an unknown key, so the getter yields null rather than
			// throwing; Remove relies on this to detect a missing map.
			get { return (ECPropertyMap)_propertyMaps[ecPropertyName]; }
			set
			{
				if (value != null)
					_propertyMaps[ecPropertyName] = value;
				else 
					throw new Exception(string.Format(System.Globalization.CultureInfo.InvariantCulture, LocalizedStrings.TryingToSetToNullPropertyMapWithName0, ecPropertyName)); 
			}
		}

		public int Count
		{
			get { return _propertyMaps.Count; }
		}

		public bool ContainsMap(string ecPropertyName)
		{
			return _propertyMaps.Contains(ecPropertyName);
		}

		#region IEnumerable Members

		public IEnumerator GetEnumerator()
		{
			// Yields the maps themselves, not their name keys, in Hashtable order, which need not
			// match the order they were added.
			return _propertyMaps.Values.GetEnumerator();
		}

		#endregion
	}
}
