// Stand-in for the maker's extension directory (Bentley.ECSystem.Extensibility): finds the shared
// implementations of an extension interface among the assemblies loaded in the process.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Bentley.ECSystem.Extensibility
    {
    public static class ExtensionDirectory
        {
        /// <summary>One instance of each public concrete class that implements the type, as an array of that type.</summary>
        public static Array GetSharedImplementationsOf (Type type)
            {
            List<object> found = new List<object> ();
            foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies ())
                {
                Type[] types;
                try { types = assembly.GetTypes (); }
                catch (ReflectionTypeLoadException e) { types = e.Types.Where (t => null != t).ToArray (); }
                foreach (Type candidate in types)
                    if (type.IsAssignableFrom (candidate) && !candidate.IsAbstract && !candidate.IsInterface && null != candidate.GetConstructor (Type.EmptyTypes))
                        found.Add (Activator.CreateInstance (candidate));
                }
            Array result = Array.CreateInstance (type, found.Count);
            for (int ii = 0; ii < found.Count; ii++)
                result.SetValue (found[ii], ii);
            return result;
            }
        }
    }
