// Stand-in for the maker's collections library (Bentley.Collections): the named-value bag that
// EC services take as "extended parameters", and the typed accessors that put values in it.
using System.Collections.Generic;

namespace Bentley.Collections
    {
    public interface IExtendedParameters : IAddAndSetNamedValues<object>
        {
        }

    public class ExtendedParameters : OptimizedDictionary<object>, IExtendedParameters
        {
        public static IExtendedParameters Create () { return new ExtendedParameters (); }

        object IAddAndSetNamedValues<object>.this[string name] { set { this[name] = value; } }
        }

    /// <summary>Reads and writes the value named after TAccessor in a named-value bag.</summary>
    public class NamedValueAccessor<TAccessor, TValue>
        {
        private static string Name { get { return typeof (TAccessor).FullName; } }

        public static void SetIn (IAddAndSetNamedValues<object> container, TValue value)
            {
            container[Name] = value;
            }

        public static bool TryGetFrom (object container, out TValue value)
            {
            IReadAndRemoveNamedValues<object> values = container as IReadAndRemoveNamedValues<object>;
            if (null != values && values.ContainsKey (Name) && values[Name] is TValue)
                {
                value = (TValue)values[Name];
                return true;
                }
            value = default (TValue);
            return false;
            }
        }
    }
