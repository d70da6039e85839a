// Stand-in for the maker's EC framework (Bentley.ECObjects.Schema): schemas, classes, properties and
// relationship classes held in memory, with the members the parts call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;

namespace Bentley.ECObjects.Schema
{
    /// <summary>The type of a property (the primitive types are handed out by ECObjects).</summary>
    public interface IECType
    {
        string Name { get; }
    }

    public interface IECProperty
    {
        string Name { get; }
        IECType Type { get; }
        string DisplayLabel { get; }
        string Description { get; }
    }

    public interface IECClass : IEnumerable<IECProperty>
    {
        string Name { get; }
        string DisplayLabel { get; }
        IECSchema Schema { get; }
        /// <summary>The property of that name, or null.</summary>
        IECProperty this[string propertyName] { get; }
        /// <summary>True for the class itself and for a class derived from the given one.</summary>
        bool Is(IECClass ecClass);
        /// <summary>A new, empty instance of the class (a relationship instance for a relationship class).</summary>
        Bentley.ECObjects.Instance.IECInstance CreateInstance();
    }

    /// <summary>A primitive type and the CLR type its values are held as.</summary>
    public interface IECPrimitiveType : IECType
    {
        Type NativeCLRType { get; }
    }

    public interface IECSchema
    {
        string Name { get; }
        /// <summary>Name.MM.mm, e.g. "Demo.01.00".</summary>
        string FullName { get; }
        int VersionMajor { get; }
        int VersionMinor { get; }
        string NamespacePrefix { get; }
        string DisplayLabel { get; }
        /// <summary>The class of that name, or null.</summary>
        IECClass this[string className] { get; }
        IECClass GetClass(string className);
        IECClass[] GetClasses();
        IECSchema[] GetReferencedSchemas();
        void RemoveClass(IECClass ecClass);
    }

    public enum StrengthType { Referencing, Holding, Embedding }

    public enum RelatedInstanceDirection { Forward, Backward }

    /// <summary>How many instances one end may relate to; int.MaxValue for "many".</summary>
    public interface IECRelationshipCardinality
    {
        int LowerLimit { get; }
        int UpperLimit { get; }
    }

    /// <summary>A class that a relationship end names.</summary>
    public interface IECRelationshipConstraintClass
    {
        IECClass Class { get; }
    }

    /// <summary>One end (source or target) of a relationship class.</summary>
    public interface IECRelationshipConstraint
    {
        IECClass[] Classes { get; }
        void AddClass(IECClass ecClass);
        IECRelationshipConstraintClass[] GetClasses();
        int GetClassCount();
        /// <summary>True when classes derived from the named ones take part too.</summary>
        bool IsPolymorphic { get; }
        IECRelationshipCardinality Cardinality { get; }
    }

    public interface IECRelationshipClass : IECClass
    {
        StrengthType Strength { get; }
        RelatedInstanceDirection StrengthDirection { get; }
        IECRelationshipConstraint Source { get; }
        IECRelationshipConstraint Target { get; }
    }

    public class ECProperty : IECProperty
    {
        public ECProperty(string name, IECType type)
        {
            Name = name;
            Type = type;
        }

        public string Name { get; private set; }
        public IECType Type { get; private set; }
        public string DisplayLabel { get; set; }
        public string Description { get; set; }
    }

    public class ECClass : IECClass
    {
        private readonly List<IECProperty> m_properties = new List<IECProperty>();

        public ECClass(string name)
        {
            Name = name;
        }

        public string Name { get; private set; }
        public string DisplayLabel { get; set; }
        public IECSchema Schema { get; internal set; }

        public IECProperty this[string propertyName]
        {
            get { return m_properties.Find(p => p.Name == propertyName); }
        }

        /// <summary>The classes this one derives from.</summary>
        public List<IECClass> BaseClasses { get; } = new List<IECClass>();

        public bool Is(IECClass ecClass)
        {
            if (ECClassHelper.AreEqual(this, ecClass))
                return true;
            foreach (IECClass baseClass in BaseClasses)
                if (baseClass.Is(ecClass))
                    return true;
            return false;
        }

        public virtual Bentley.ECObjects.Instance.IECInstance CreateInstance()
        {
            return new Bentley.ECObjects.Instance.ECInstance(this);
        }

        public void Add(IECProperty property)
        {
            if (this[property.Name] != null)
                throw new ArgumentException(string.Format(CultureInfo.InvariantCulture, "Class {0} already has a property {1}.", Name, property.Name));
            m_properties.Add(property);
        }

        public IEnumerator<IECProperty> GetEnumerator()
        {
            return m_properties.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        public override string ToString()
        {
            return Name;
        }
    }

    public class ECRelationshipCardinality : IECRelationshipCardinality
    {
        public ECRelationshipCardinality(int lowerLimit, int upperLimit)
        {
            LowerLimit = lowerLimit;
            UpperLimit = upperLimit;
        }

        public int LowerLimit { get; private set; }
        public int UpperLimit { get; private set; }
    }

    public class ECRelationshipConstraint : IECRelationshipConstraint
    {
        private sealed class ConstraintClass : IECRelationshipConstraintClass
        {
            public ConstraintClass(IECClass ecClass) { Class = ecClass; }
            public IECClass Class { get; private set; }
        }

        private readonly List<IECClass> m_classes = new List<IECClass>();

        public bool IsPolymorphic { get; set; } = true;
        public IECRelationshipCardinality Cardinality { get; set; } = new ECRelationshipCardinality(0, int.MaxValue);

        public IECRelationshipConstraintClass[] GetClasses()
        {
            return m_classes.ConvertAll(c => (IECRelationshipConstraintClass)new ConstraintClass(c)).ToArray();
        }

        public int GetClassCount()
        {
            return m_classes.Count;
        }

        public IECClass[] Classes
        {
            get { return m_classes.ToArray(); }
        }

        public void AddClass(IECClass ecClass)
        {
            if (!m_classes.Contains(ecClass))
                m_classes.Add(ecClass);
        }
    }

    public class ECRelationshipClass : ECClass, IECRelationshipClass
    {
        private readonly ECRelationshipConstraint m_source = new ECRelationshipConstraint();
        private readonly ECRelationshipConstraint m_target = new ECRelationshipConstraint();

        public ECRelationshipClass(string name) : base(name)
        {
        }

        public StrengthType Strength { get; set; }
        public RelatedInstanceDirection StrengthDirection { get; set; }
        public IECRelationshipConstraint Source { get { return m_source; } }
        public IECRelationshipConstraint Target { get { return m_target; } }

        public override Bentley.ECObjects.Instance.IECInstance CreateInstance()
        {
            return new Bentley.ECObjects.Instance.ECRelationshipInstance(this);
        }
    }

    public class ECSchema : IECSchema
    {
        private readonly List<IECClass> m_classes = new List<IECClass>();
        private readonly List<IECSchema> m_references = new List<IECSchema>();

        public ECSchema(string name, int versionMajor, int versionMinor, string namespacePrefix)
        {
            Name = name;
            VersionMajor = versionMajor;
            VersionMinor = versionMinor;
            NamespacePrefix = namespacePrefix;
        }

        public string Name { get; private set; }
        public int VersionMajor { get; private set; }
        public int VersionMinor { get; private set; }
        public string NamespacePrefix { get; private set; }
        public string DisplayLabel { get; set; }

        public string FullName
        {
            get { return string.Format(CultureInfo.InvariantCulture, "{0}.{1:00}.{2:00}", Name, VersionMajor, VersionMinor); }
        }

        public IECClass this[string className]
        {
            get { return m_classes.Find(c => c.Name == className); }
        }

        public IECClass GetClass(string className)
        {
            return this[className];
        }

        public IECClass[] GetClasses()
        {
            return m_classes.ToArray();
        }

        public IECSchema[] GetReferencedSchemas()
        {
            return m_references.ToArray();
        }

        public void AddClass(ECClass ecClass)
        {
            if (this[ecClass.Name] != null)
                throw new ArgumentException(string.Format(CultureInfo.InvariantCulture, "Schema {0} already has a class {1}.", FullName, ecClass.Name));
            ecClass.Schema = this;
            m_classes.Add(ecClass);
        }

        public void RemoveClass(IECClass ecClass)
        {
            m_classes.Remove(ecClass);
        }

        public override string ToString()
        {
            return FullName;
        }
    }

    /// <summary>Compares classes by schema and name (two loads of one schema give equal classes).</summary>
    public static class ECClassHelper
    {
        public static bool AreEqual(IECClass a, IECClass b)
        {
            if (ReferenceEquals(a, b))
                return true;
            if (a == null || b == null || a.Name != b.Name)
                return false;
            return (a.Schema == null ? null : a.Schema.FullName) == (b.Schema == null ? null : b.Schema.FullName);
        }
    }

    public class ECClassComparer : IEqualityComparer<IECClass>
    {
        public bool Equals(IECClass x, IECClass y)
        {
            return ECClassHelper.AreEqual(x, y);
        }

        public int GetHashCode(IECClass obj)
        {
            return obj == null ? 0 : obj.Name.GetHashCode();
        }
    }

    /// <summary>
    /// EC names: a letter or '_' first, then letters, digits and '_'. Other characters are encoded
    /// as __xHHHH__ (their UTF-16 code), so an encoded name can be told from a plain one.
    /// </summary>
    public static class ECNameValidation
    {
        public static bool IsValid(string name)
        {
            if (string.IsNullOrEmpty(name) || !(char.IsLetter(name[0]) || name[0] == '_'))
                return false;
            foreach (char c in name)
                if (!IsValidChar(c))
                    return false;
            return true;
        }

        public static void EncodeToValidName(ref string name)
        {
            if (string.IsNullOrEmpty(name))
            {
                name = "_";
                return;
            }
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            for (int i = 0; i < name.Length; i++)
            {
                char c = name[i];
                if (IsValidChar(c) && !(i == 0 && char.IsDigit(c)))
                    sb.Append(c);
                else
                    sb.AppendFormat(CultureInfo.InvariantCulture, "__x{0:X4}__", (int)c);
            }
            name = sb.ToString();
        }

        private static bool IsValidChar(char c)
        {
            return c < 128 && (char.IsLetterOrDigit(c) || c == '_');
        }
    }
}
