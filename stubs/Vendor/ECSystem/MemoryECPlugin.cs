// Stand-in for an EC plug-in of the maker's framework: repositories held in memory for the life of
// the process, one per location. Every repository carries the sample schema "Exchange" (projects,
// boreholes and the relationship between them); a location whose name contains "sample" starts
// with sample instances, any other starts empty.
using System;
using System.Collections.Generic;
using Bentley.ECObjects;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;

namespace Bentley.ECSystem.Repository
    {
    public class MemoryECPlugin : ECPlugin
        {
        public const string PluginID = "Bentley.ECMemoryPlugin";
        public const string LocationField = "Location";
        private static readonly Dictionary<string, ECRepository> s_repositories = new Dictionary<string, ECRepository> (StringComparer.OrdinalIgnoreCase);

        public override string ID { get { return PluginID; } }
        public override string Label { get { return "In-memory repository"; } }
        public override bool CanCreate { get { return true; } }
        public override ConnectionFormatInfo ConnectionFormat
            {
            get { return new ConnectionFormatInfo (new ConnectionFormatFieldInfo (LocationField, "Location", false)); }
            }

        private static string LocationOf (RepositoryIdentifier identifier, ConnectionInfo connectionInfo)
            {
            string location = null == connectionInfo ? null : connectionInfo.GetValue (LocationField);
            return String.IsNullOrEmpty (location) ? identifier.Location : location;
            }

        public override ECRepository Open (RepositoryIdentifier identifier, ConnectionInfo connectionInfo)
            {
            string location = LocationOf (identifier, connectionInfo);
            if (String.IsNullOrEmpty (location))
                throw new ArgumentException ("The repository has no location.");
            lock (s_repositories)
                {
                ECRepository repository;
                if (!s_repositories.TryGetValue (location, out repository))
                    s_repositories[location] = repository = CreateRepository (location);
                return repository;
                }
            }

        public override ECRepository Create (RepositoryIdentifier identifier, ConnectionInfo connectionInfo, IDictionary<string, string> creationProperties)
            {
            string location = LocationOf (identifier, connectionInfo);
            lock (s_repositories)
                return s_repositories[location] = CreateRepository (location);
            }

        private static ECRepository CreateRepository (string location)
            {
            ECRepository repository = new ECRepository (location);
            ECSchema schema = CreateSampleSchema ();
            repository.Schemas.Add (schema);
            if (location.IndexOf ("sample", StringComparison.OrdinalIgnoreCase) >= 0)
                {
                ECInstance project = new ECInstance (schema["Project"]) { InstanceId = "P1" };
                project["Name"].NativeValue = "Harbour extension";
                repository.Put (project);
                for (int ii = 1; ii <= 3; ii++)
                    {
                    ECInstance borehole = new ECInstance (schema["Borehole"]) { InstanceId = "BH" + ii };
                    borehole["Name"].NativeValue = "BH-" + ii;
                    borehole["Depth"].NativeValue = 10.0 * ii;
                    repository.Put (borehole);
                    ECRelationshipInstance rel = new ECRelationshipInstance ((IECRelationshipClass)schema["ProjectHasBoreholes"], project, borehole) { InstanceId = "P1-BH" + ii };
                    repository.Put (rel);
                    }
                }
            return repository;
            }

        public static ECSchema CreateSampleSchema ()
            {
            ECSchema schema = new ECSchema ("Exchange", 1, 0, "ex");
            ECClass project = new ECClass ("Project");
            project.Add (new ECProperty ("Name", ECObjects.ECObjects.StringType));
            schema.AddClass (project);
            ECClass borehole = new ECClass ("Borehole");
            borehole.Add (new ECProperty ("Name", ECObjects.ECObjects.StringType));
            borehole.Add (new ECProperty ("Depth", ECObjects.ECObjects.DoubleType));
            schema.AddClass (borehole);
            ECRelationshipClass rel = new ECRelationshipClass ("ProjectHasBoreholes") { Strength = StrengthType.Holding };
            ((ECRelationshipConstraint)rel.Source).AddClass (project);
            ((ECRelationshipConstraint)rel.Target).AddClass (borehole);
            schema.AddClass (rel);
            return schema;
            }
        }
    }
