// Stand-in for the maker's Bentley.Collections library: named values kept beside an object (its
// extended data), created on first write so that an object with none holds no dictionary.
using System.Collections.Generic;

namespace Bentley.Collections
{
    /// <summary>Writes named values.</summary>
    public interface IAddAndSetNamedValues<T>
    {
        T this[string name] { set; }
        void Add(string name, T value);
    }

    /// <summary>Reads and removes named values.</summary>
    public interface IReadAndRemoveNamedValues<T>
    {
        T this[string name] { get; }
        bool ContainsKey(string name);
        ICollection<string> Keys { get; }
        bool Remove(string name);
        /// <summary>The value of that name when it is a TValue.</summary>
        bool TryGetValueAs<TValue>(string name, out TValue value);
    }

    /// <summary>An object that carries extended data.</summary>
    public interface IExtendable
    {
        IAddAndSetNamedValues<object> ExtendedDataValueSetter { get; }
        IReadAndRemoveNamedValues<object> ExtendedData { get; }
    }

    /// <summary>
    /// Named values; a missing name reads as the default. The static accessors hand out a view that
    /// creates the dictionary only when written.
    /// </summary>
    public class OptimizedDictionary<T> : Dictionary<string, T>, IReadAndRemoveNamedValues<T>, IAddAndSetNamedValues<T>
    {
        private static readonly OptimizedDictionary<T> s_empty = new OptimizedDictionary<T>();

        public new T this[string name]
        {
            get { T value; TryGetValue(name, out value); return value; }
            set { base[name] = value; }
        }

        ICollection<string> IReadAndRemoveNamedValues<T>.Keys
        {
            get { return Keys; }
        }

        public bool TryGetValueAs<TValue>(string name, out TValue value)
        {
            T raw;
            if (TryGetValue(name, out raw) && raw is TValue)
            {
                value = (TValue)(object)raw;
                return true;
            }
            value = default(TValue);
            return false;
        }

        public static IAddAndSetNamedValues<T> GetToAddAndSetNamedValues(ref OptimizedDictionary<T> values)
        {
            if (values == null)
                values = new OptimizedDictionary<T>();
            return values;
        }

        /// <summary>The values to read; an empty, shared view while none was written.</summary>
        public static IReadAndRemoveNamedValues<T> GetToReadAndRemoveNamedValues(OptimizedDictionary<T> values)
        {
            if (values == null)
            {
                s_empty.Clear();
                return s_empty;
            }
            return values;
        }
    }
}
