using System;
using System.Collections.Generic;
using System.Reflection;

namespace Bentley.EC.SQLAdapter
{
    /// <summary>
    /// Finds the implementation of <typeparamref name="T"/> that a mapping names (a table column processor,
    /// a primary key generator) among the loaded assemblies, by its full or plain type name, and keeps one
    /// instance of each.
    /// </summary>
    internal class InterfaceImplementationsManager<T> where T : class
    {
        private static readonly InterfaceImplementationsManager<T> s_instance = new InterfaceImplementationsManager<T>();
        private readonly Dictionary<string, T> m_instances = new Dictionary<string, T>();

        public static InterfaceImplementationsManager<T> Instance
        {
            get { return s_instance; }
        }

        /// <summary>An instance of the implementation of that name; null when no loaded type has it.</summary>
        public T GetImplementationInstance(string name)
        {
            lock (m_instances)
            {
                T instance;
                if (m_instances.TryGetValue(name, out instance))
                    return instance;
                foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())
                {
                    Type[] types;
                    try
                    {
                        types = assembly.GetTypes();
                    }
                    catch (ReflectionTypeLoadException e)
                    {
                        types = e.Types;
                    }
                    foreach (Type type in types)
                    {
                        if (null == type || type.IsAbstract || !typeof(T).IsAssignableFrom(type) || (type.FullName != name && type.Name != name))
                            continue;
                        instance = (T)Activator.CreateInstance(type);
                        m_instances.Add(name, instance);
                        return instance;
                    }
                }
                return null;
            }
        }
    }
}
