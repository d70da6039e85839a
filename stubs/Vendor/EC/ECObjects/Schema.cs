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
        string DisplayLabel { get; set; }
        string Description { get; }
    }

    public interface IECClass : IEnumerable<IECProperty>
    {
        string Name { get; }
        string DisplayLabel { get; set; }
        IECSchema Schema { get; }
        IECClass[] BaseClasses { get; }
        void AddBaseClass(IECClass baseClass);
        void Add(IECProperty property);
        /// <summary>The property of that name, or null.</summary>
        IECProperty this[string propertyName] { get; }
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
        ECClass this[string className] { get; }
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

    /// <summary>The cardinalities an end may have.</summary>
    public sealed class RelationshipCardinality : IECRelationshipCardinality
    {
        public static readonly RelationshipCardinality ZeroMany = new RelationshipCardinality(0, int.MaxValue);
        public static readonly RelationshipCardinality OneOne = new RelationshipCardinality(1, 1);

        private RelationshipCardinality(int lowerLimit, int upperLimit)
        {
            LowerLimit = lowerLimit;
            UpperLimit = upperLimit;
        }

        public int LowerLimit { get; private set; }
        public int UpperLimit { get; private set; }
    }

    /// <summary>One end (source or target) of a relationship class.</summary>
    public interface IECRelationshipConstraint
    {
        RelationshipCardinality Cardinality { get; set; }
        /// <summary>True when classes derived from the named ones take part too.</summary>
        bool IsPolymorphic { get; set; }
        IECClass[] Classes { get; }
        void AddClass(IECClass ecClass);
    }

    public interface IECRelationshipClass : IECClass
    {
        StrengthType Strength { get; }
        RelatedInstanceDirection StrengthDirection { get; }
        IECRelationshipConstraint Source { get; }
        IECRelationshipConstraint Target { get; }
    }

    public class ECProperty : IECProperty, IECCustomAttributeContainer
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

        public void SetCustomAttribute(Bentley.ECObjects.Instance.IECInstance attribute)
        {
            ECClassExtensions.AddCustomAttribute(this, attribute);
        }
    }

    public class ECClass : IECClass, IECCustomAttributeContainer
    {
        private readonly List<IECProperty> m_properties = new List<IECProperty>();

        private readonly List<IECClass> m_baseClasses = new List<IECClass>();

        public ECClass(string name)
        {
            Name = name;
        }

        public ECClass(string name, bool isStruct) : this(name)
        {
        }

        public IECClass[] BaseClasses { get { return m_baseClasses.ToArray(); } }

        public void SetCustomAttribute(Bentley.ECObjects.Instance.IECInstance attribute)
        {
            ECClassExtensions.AddCustomAttribute(this, attribute);
        }

        public void AddBaseClass(IECClass baseClass)
        {
            if (!m_baseClasses.Contains(baseClass))
                m_baseClasses.Add(baseClass);
        }

        public string Name { get; private set; }
        public string DisplayLabel { get; set; }
        public IECSchema Schema { get; internal set; }

        public IECProperty this[string propertyName]
        {
            get { return m_properties.Find(p => p.Name == propertyName); }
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

    public class ECRelationshipConstraint : IECRelationshipConstraint
    {
        private readonly List<IECClass> m_classes = new List<IECClass>();

        public bool IsPolymorphic { get; set; } = true;
        public RelationshipCardinality Cardinality { get; set; } = RelationshipCardinality.ZeroMany;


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

        public ECClass this[string className]
        {
            get { return m_classes.Find(c => c.Name == className) as ECClass; }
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

        public void AddClass(IECClass ecClass)
        {
            if (this[ecClass.Name] != null)
                throw new ArgumentException(string.Format(CultureInfo.InvariantCulture, "Schema {0} already has a class {1}.", FullName, ecClass.Name));
            if (ecClass is ECClass)
                ((ECClass)ecClass).Schema = this;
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

        public static bool IsValidAlphaNumericChar(char c)
        {
            return IsValidChar(c);
        }

        private static bool IsValidChar(char c)
        {
            return c < 128 && (char.IsLetterOrDigit(c) || c == '_');
        }
    }
}
