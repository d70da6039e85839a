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

    /// <summary>Keeps one value of type TValue under TAccessor's name, in extended parameters or beside any other object.</summary>
    public class NamedValueAccessor<TAccessor, TValue>
    {
        private static readonly ConditionalWeakTable<object, OptimizedDictionary<object>> s_attached = new ConditionalWeakTable<object, OptimizedDictionary<object>>();
        private static readonly string s_name = typeof(TAccessor).FullName;

        internal static OptimizedDictionary<object> ValuesOf(object owner)
        {
            return s_attached.GetValue(owner, o => new OptimizedDictionary<object>());
        }

        public static void SetIn(object owner, TValue value)
        {
            IDictionary<string, object> parameters = owner as IDictionary<string, object>;
            if (parameters != null)
                parameters[s_name] = value;
            else
                ValuesOf(owner)[s_name] = value;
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
