// Stand-in for the maker's collections library (Bentley.Collections): the named-value bag that
// EC services take as "extended parameters", and the typed accessors that put values in it.
using System.Collections.Generic;

namespace Bentley.Collections
    {
    public interface IAddAndSetNamedValues<T>
        {
        void SetValue (string name, T value);
        bool TryGetValue (string name, out T value);
        }

    public interface IExtendedParameters : IAddAndSetNamedValues<object>
        {
        }

    public class ExtendedParameters : IExtendedParameters
        {
        private readonly Dictionary<string, object> m_values = new Dictionary<string, object> ();

        public static IExtendedParameters Create () { return new ExtendedParameters (); }

        public void SetValue (string name, object value) { m_values[name] = value; }
        public bool TryGetValue (string name, out object value) { return m_values.TryGetValue (name, out value); }
        }

    /// <summary>Reads and writes the value named after TAccessor in a named-value bag.</summary>
    public class NamedValueAccessor<TAccessor, TValue>
        {
        private static string Name { get { return typeof (TAccessor).FullName; } }

        public static void SetIn (IAddAndSetNamedValues<object> container, TValue value)
            {
            container.SetValue (Name, value);
            }

        public static bool TryGetFrom (IAddAndSetNamedValues<object> container, out TValue value)
            {
            object stored;
            if (null != container && container.TryGetValue (Name, out stored) && stored is TValue)
                {
                value = (TValue)stored;
                return true;
                }
            value = default (TValue);
            return false;
            }
        }
    }
