// Stand-in for the maker's Bentley.Collections library: extended parameters (named values handed
// along a call) and typed accessors that keep one value under their type's name in them or beside
// any object.
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace Bentley.Collections
{
    public interface IExtendedParameters : IDictionary<string, object>
    {
    }

    public class ExtendedParameters : Dictionary<string, object>, IExtendedParameters, IAddAndSetNamedValues<object>
    {
        public static IExtendedParameters Create()
        {
            return new ExtendedParameters();
        }
    }

    /// <summary>Named values of an object (its extended data); a missing name reads as null.</summary>
    public class NamedValues : IReadAndRemoveNamedValues<object>, IAddAndSetNamedValues<object>
    {
        private readonly Dictionary<string, object> m_values = new Dictionary<string, object>();

        public object this[string name]
        {
            get { object value; return m_values.TryGetValue(name, out value) ? value : null; }
            set { m_values[name] = value; }
        }

        public void Add(string name, object value) { m_values[name] = value; }
        public bool ContainsKey(string name) { return m_values.ContainsKey(name); }
        public bool Remove(string name) { return m_values.Remove(name); }
        public ICollection<string> Keys { get { return m_values.Keys; } }

        public bool TryGetValueAs<TValue>(string name, out TValue value)
        {
            object raw;
            if (m_values.TryGetValue(name, out raw) && raw is TValue)
            {
                value = (TValue)raw;
                return true;
            }
            value = default(TValue);
            return false;
        }
    }

    /// <summary>Keeps one value of type TValue under TAccessor's name, in extended parameters or beside any other object.</summary>
    public class NamedValueAccessor<TAccessor, TValue>
    {
        private static readonly ConditionalWeakTable<object, NamedValues> s_attached = new ConditionalWeakTable<object, NamedValues>();
        private static readonly string s_name = typeof(TAccessor).FullName;

        internal static NamedValues ValuesOf(object owner)
        {
            return s_attached.GetValue(owner, o => new NamedValues());
        }

        public static void SetIn(object owner, TValue value)
        {
            IDictionary<string, object> parameters = owner as IDictionary<string, object>;
            if (parameters != null)
                parameters[s_name] = value;
            else
                ValuesOf(owner).Add(s_name, value);
        }

        public static bool TryGetFrom(object owner, out TValue value)
        {
            value = default(TValue);
            if (owner == null)
                return false;
            object raw;
            IDictionary<string, object> parameters = owner as IDictionary<string, object>;
            if (parameters != null)
                parameters.TryGetValue(s_name, out raw);
            else
                raw = ValuesOf(owner)[s_name];
            if (!(raw is TValue))
                return false;
            value = (TValue)raw;
            return true;
        }
    }
}
