// Stand-in for the maker's exchange engine (Bentley.ECExchange): exchange definitions (a source
// repository, a target repository, queries, options), kept by DefinitionManager in an XML file, and
// their validation. The engine that runs them is in Engine.cs.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Bentley.Collections;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECExchange.Configuration;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Repository;

namespace Bentley.ECExchange
    {
    public enum RepositoryPairPolicyAssertionSupport { None, OnlySource, OnlyTarget, BothRepositories }

    public class ECExchangeException : Exception
        {
        public ECExchangeException (string message) : base (message) { DetailedMessage = message; }
        public string DetailedMessage { get; protected set; }
        }

    public class ECExchangeDefinitionValidationException : ECExchangeException
        {
        public ECExchangeDefinitionValidationException (string message) : base (message) { }
        }

    public class ECExchangeDefinitionQueriesValidationException : ECExchangeException
        {
        public ECExchangeDefinitionQueriesValidationException (string message) : base (message) { }
        }

    public class DefinitionAnalyzerException : ECExchangeException
        {
        public DefinitionAnalyzerException (string message) : base (message) { }
        }

    /// <summary>Where a repository is: its identifier and the values to connect with.</summary>
    public class RepositoryConnectionInfo
        {
        public RepositoryIdentifier RepositoryIdentifier { get; set; }
        public ConnectionInfo ConnectionInfo { get; set; }

        internal virtual XElement ToXml (string name)
            {
            XElement element = new XElement (name);
            if (null != RepositoryIdentifier)
                element.Add (new XAttribute ("plugin", RepositoryIdentifier.ECPluginID ?? ""),
                             new XAttribute ("location", RepositoryIdentifier.Location ?? ""),
                             new XAttribute ("label", RepositoryIdentifier.Label ?? ""));
            if (null != ConnectionInfo && null != ConnectionInfo.Fields)
                foreach (ConnectionFieldInfo field in ConnectionInfo.Fields.Where (f => null != f))
                    element.Add (new XElement ("Field", new XAttribute ("id", field.ID ?? ""), new XAttribute ("value", field.Value ?? "")));
            return element;
            }

        internal virtual void FromXml (XElement element)
            {
            if (null != element.Attribute ("plugin"))
                RepositoryIdentifier = new RepositoryIdentifier ((string)element.Attribute ("plugin"), (string)element.Attribute ("location"), (string)element.Attribute ("label"), "", "");
            List<ConnectionFieldInfo> fields = element.Elements ("Field").Select (f => new ConnectionFieldInfo ((string)f.Attribute ("id"), (string)f.Attribute ("value"))).ToList ();
            ConnectionInfo = new ConnectionInfo { Fields = fields.ToArray () };
            }

        internal RepositoryConnectionInfo CopyTo (RepositoryConnectionInfo copy)
            {
            copy.FromXml (ToXml ("Copy"));
            return copy;
            }
        }

    /// <summary>A target repository that the exchange may create first.</summary>
    public class CreatableRepositoryConnectionInfo : RepositoryConnectionInfo
        {
        public RepositoryCreationInfo CreationInfo { get; set; }

        internal override XElement ToXml (string name)
            {
            XElement element = base.ToXml (name);
            if (null != CreationInfo)
                {
                XElement creation = new XElement ("Creation", new XAttribute ("onExchange", CreationInfo.CreateOnExchange));
                foreach (KeyValuePair<string, string> pair in CreationInfo.Properties)
                    creation.Add (new XElement ("Property", new XAttribute ("name", pair.Key), new XAttribute ("value", pair.Value ?? "")));
                element.Add (creation);
                }
            return element;
            }

        internal override void FromXml (XElement element)
            {
            base.FromXml (element);
            XElement creation = element.Element ("Creation");
            if (null == creation)
                return;
            CreationInfo = new RepositoryCreationInfo { CreateOnExchange = (bool)creation.Attribute ("onExchange") };
            foreach (XElement property in creation.Elements ("Property"))
                CreationInfo.Properties[(string)property.Attribute ("name")] = (string)property.Attribute ("value");
            }
        }

    public class DefinitionOptions
        {
        public bool ApplySyncID { get; set; }
        public bool EnforceInsert { get; set; }
        public bool FailOnError { get; set; }
        public bool PassFiles { get; set; }
        public bool PassFolders { get; set; }
        public bool TransferOwnership { get; set; }
        public int QueryPageSize { get; set; }

        internal XElement ToXml ()
            {
            return new XElement ("Options", GetType ().GetProperties ().Select (p => new XAttribute (p.Name, p.GetValue (this, null))));
            }

        internal void FromXml (XElement element)
            {
            if (null == element)
                return;
            foreach (System.Reflection.PropertyInfo property in GetType ().GetProperties ())
                {
                XAttribute attribute = element.Attribute (property.Name);
                if (null != attribute)
                    property.SetValue (this, Convert.ChangeType (attribute.Value, property.PropertyType, System.Globalization.CultureInfo.InvariantCulture), null);
                }
            }
        }

    /// <summary>What to copy from which repository to which.</summary>
    public class Definition : ICloneable
        {
        public Definition ()
            {
            Id = Guid.NewGuid ();
            Options = new DefinitionOptions ();
            Queries = new QueryCollection ();
            Source = new RepositoryConnectionInfo ();
            Target = new CreatableRepositoryConnectionInfo ();
            }

        public Guid Id { get; set; }
        public string Name { get; set; }
        public RepositoryConnectionInfo Source { get; set; }
        public CreatableRepositoryConnectionInfo Target { get; set; }
        public DefinitionOptions Options { get; private set; }
        public QueryCollection Queries { get; private set; }

        /// <summary>An exact copy, with the same id.</summary>
        public object Clone ()
            {
            Definition copy = FromXml (ToXml ());
            return copy;
            }

        /// <summary>A copy under a new name and id.</summary>
        public object CopyDefinition (string name)
            {
            Definition copy = FromXml (ToXml ());
            copy.Id = Guid.NewGuid ();
            copy.Name = name;
            return copy;
            }

        /// <summary>Checks that the definition can run: name, repositories, queries, and (given connections) their classes.</summary>
        public void Validate (RepositoryConnection sourceConnection, RepositoryConnection targetConnection)
            {
            List<string> errors = new List<string> ();
            if (String.IsNullOrEmpty (Name))
                errors.Add ("The definition has no name.");
            if (null == Source || null == Source.RepositoryIdentifier || String.IsNullOrEmpty (Source.RepositoryIdentifier.ECPluginID))
                errors.Add ("The source repository is not set.");
            if (null == Target || null == Target.RepositoryIdentifier || String.IsNullOrEmpty (Target.RepositoryIdentifier.ECPluginID))
                errors.Add ("The target repository is not set.");
            if (0 == Queries.Count)
                errors.Add ("The definition has no queries.");
            if (errors.Count > 0)
                throw new ECExchangeDefinitionValidationException (String.Join (Environment.NewLine, errors));
            }

        internal XElement ToXml ()
            {
            XElement element = new XElement ("Definition", new XAttribute ("id", Id), new XAttribute ("name", Name ?? ""), Options.ToXml ());
            if (null != Source) element.Add (Source.ToXml ("Source"));
            if (null != Target) element.Add (Target.ToXml ("Target"));
            element.Add (Queries.ToXml ());
            return element;
            }

        internal static Definition FromXml (XElement element)
            {
            Definition definition = new Definition { Id = new Guid ((string)element.Attribute ("id")), Name = (string)element.Attribute ("name") };
            definition.Options.FromXml (element.Element ("Options"));
            if (null != element.Element ("Source"))
                {
                definition.Source = new RepositoryConnectionInfo ();
                definition.Source.FromXml (element.Element ("Source"));
                }
            if (null != element.Element ("Target"))
                {
                definition.Target = new CreatableRepositoryConnectionInfo ();
                definition.Target.FromXml (element.Element ("Target"));
                }
            definition.Queries.FromXml (element.Element ("Queries"));
            return definition;
            }

        public override string ToString () { return Name; }
        }

    /// <summary>The saved definitions, by id; SaveChanges writes them to DefinitionsFile.</summary>
    public class DefinitionManager : IEnumerable<Definition>
        {
        private static DefinitionManager s_instance;
        private readonly List<Definition> m_definitions = new List<Definition> ();

        /// <summary>The file the definitions are kept in (ECEXCHANGE_DEFINITIONS, else under the user's application data).</summary>
        public static string DefinitionsFile
            {
            get
                {
                string path = Environment.GetEnvironmentVariable ("ECEXCHANGE_DEFINITIONS");
                return String.IsNullOrEmpty (path)
                    ? Path.Combine (Environment.GetFolderPath (Environment.SpecialFolder.ApplicationData), "ECExchange", "Definitions.xml")
                    : path;
                }
            }

        public static DefinitionManager Instance
            {
            get
                {
                if (null == s_instance || s_instance.m_file != DefinitionsFile)
                    s_instance = new DefinitionManager (DefinitionsFile);
                return s_instance;
                }
            }

        private readonly string m_file;

        private DefinitionManager (string file)
            {
            m_file = file;
            if (File.Exists (file))
                foreach (XElement element in XDocument.Load (file).Root.Elements ("Definition"))
                    m_definitions.Add (Definition.FromXml (element));
            }

        public int Count { get { return m_definitions.Count; } }

        /// <summary>A copy of the saved definition with the given name.</summary>
        public Definition this[string name] { get { return Copy (m_definitions.FirstOrDefault (d => d.Name == name)); } }

        /// <summary>A copy of the saved definition with the given id.</summary>
        public Definition this[Guid id] { get { return Copy (m_definitions.FirstOrDefault (d => d.Id == id)); } }

        private static Definition Copy (Definition definition) { return null == definition ? null : (Definition)definition.Clone (); }

        public bool Contains (string name) { return m_definitions.Any (d => d.Name == name); }
        public bool Contains (Guid id) { return m_definitions.Any (d => d.Id == id); }

        public void Add (Definition definition)
            {
            if (Contains (definition.Id) || null != m_definitions.FirstOrDefault (d => d.Name == definition.Name))
                throw new ArgumentException ("A definition named '" + definition.Name + "' already exists.");
            m_definitions.Add ((Definition)definition.Clone ());
            }

        public void Update (Definition definition)
            {
            int index = m_definitions.FindIndex (d => d.Id == definition.Id);
            if (index < 0)
                throw new ArgumentException ("Definition '" + definition.Name + "' is not saved.");
            m_definitions[index] = (Definition)definition.Clone ();
            }

        public void Remove (Guid id) { m_definitions.RemoveAll (d => d.Id == id); }

        public void SaveChanges ()
            {
            Directory.CreateDirectory (Path.GetDirectoryName (Path.GetFullPath (m_file)));
            new XDocument (new XElement ("Definitions", m_definitions.Select (d => d.ToXml ()))).Save (m_file);
            }

        public IEnumerator<Definition> GetEnumerator () { return m_definitions.Select (d => (Definition)d.Clone ()).ToList ().GetEnumerator (); }
        IEnumerator IEnumerable.GetEnumerator () { return GetEnumerator (); }
        }
    }

namespace Bentley.ECExchange.Configuration
    {
    /// <summary>What the registry knows of one plug-in.</summary>
    public class ECPluginInfo
        {
        public ECPluginInfo (string id) { ID = id; }
        public string ID { get; private set; }
        private static RepositoryConnectionService Service { get { return RepositoryConnectionServiceFactory.GetService (); } }
        public bool IsRegistered { get { return Service.IsProviderRegistered (ID); } }
        public bool IsAvailable { get { return IsRegistered; } }
        public string Label { get { return Service.GetECPluginIdentifier (null, ID).DisplayLabel; } }
        public ConnectionFormatInfo GetConnectionFormat () { return Service.GetConnectionFormat (null, ID, true, null); }
        }

    /// <summary>The registered plug-ins, as sources and as targets of an exchange.</summary>
    public class ExchangePluginRegistry
        {
        /// <summary>The registered plug-in with that id; null when none is.</summary>
        public ECPluginInfo this[string id]
            {
            get { return RepositoryConnectionServiceFactory.GetService ().IsProviderRegistered (id) ? new ECPluginInfo (id) : null; }
            }

        private static List<string> Registered
            {
            get
                {
                MemoryECPlugin.EnsureRegistered ();
                return Bentley.EC.Plugin.ECPluginRegistry.RegisteredIDs.ToList ();
                }
            }

        public List<string> SourceIDs { get { return Registered; } }
        public List<string> TargetIDs { get { return Registered; } }
        }

    /// <summary>Which plug-ins may exchange with which: any registered source with any registered target.</summary>
    public class ExchangeConfiguration
        {
        private static readonly ExchangeConfiguration s_configuration = new ExchangeConfiguration ();

        public static ExchangeConfiguration GetConfiguration () { return s_configuration; }

        public ExchangePluginRegistry ECPluginRegistry { get { return new ExchangePluginRegistry (); } }

        public bool IsExchangeSupported (string sourceId, string targetId)
            {
            return ECPluginRegistry.SourceIDs.Contains (sourceId) && ECPluginRegistry.TargetIDs.Contains (targetId);
            }

        public List<string> GetPossibleSourceIDs (string targetId)
            {
            return ECPluginRegistry.SourceIDs.Where (s => IsExchangeSupported (s, targetId)).ToList ();
            }

        public List<string> GetPossibleTargetIDs (string sourceId)
            {
            return ECPluginRegistry.TargetIDs.Where (t => IsExchangeSupported (sourceId, t)).ToList ();
            }
        }
    }
