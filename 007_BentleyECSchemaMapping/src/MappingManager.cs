using System;
using System.IO;
using System.Globalization;
using System.Collections.Specialized;
using System.Collections;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Diagnostics;
using Bentley.EC.DBStructure;
using Bentley.Logging;

namespace Bentley.EC.SchemaMapping
    {
    /// <summary>
    /// Singleton. The custom paths, the target application list and the mapping document are static
    /// and shared; the mapping tables belong to the single instance created under _lock.
    /// </summary>
    [CLSCompliant(false)]
    public class MappingManager
        {
        private const string _csDirectorySuffix = "_mapping";
        private const string _csSeparator = ".";
        private const string _csSchemaExtension = ".ecschema.xml";
        private const string _csMappingExtension = ".mapping.xml";
        /// <summary>
        /// Width of each version part after padding, so "1.0" is stored and compared as "01.00".
        /// </summary>
        private const int _versionWidth = 2;

        /// <summary>
        /// Custom paths are appended after the ECSCHEMA_PATH entries in GetSchemaPaths. Entries
        /// whose directory no longer exists are dropped from this list there.
        /// </summary>
        private static readonly StringCollection m_customDirs = new StringCollection();
        /// <summary>
        /// Entries are only ever added, so this keeps applications whose mappings were later
        /// removed or are no longer found on disk.
        /// </summary>
        private static readonly StringCollection _targetApplications = new StringCollection();
        private static MappingManager _instance = null;
        private static readonly MappingDocument _mappingDocument = new MappingDocument();
        private static ILogger _logger;

        /// <summary>
        /// Keyed by mapping name, e.g. "SchemaMapDemo.01.00_Photon.04.22". Rebuilt by
        /// LoadMappingInfo whenever at least one schema path is found.
        /// </summary>
        private readonly Dictionary<string, MappingInfo> m_mappings = new Dictionary<string, MappingInfo>();
        /// <summary>
        /// Schema name to its "&lt;path&gt;\&lt;schema&gt;_mapping" folder. The first schema path
        /// that holds the schema wins.
        /// </summary>
        private readonly Dictionary<string, string> m_mappingDirs = new Dictionary<string, string>();

        private static readonly object _lock = new object();
        public StringCollection TargetApplications
            {
            get
                {
                return MappingManager._targetApplications;
                }
            }
        public static ILogger Logger
            {
            set 
                {
                _logger = value;
                }
            }

        /// <summary>
        /// The constructor takes no parameters and provides no arguments.
        /// </summary>
        private MappingManager()
            {
            // Building the singleton scans the disk once, so an empty or unset ECSCHEMA_PATH
            // leaves the instance with no mappings and only a trace message.
            LoadMappingInfo();
            }
        /// <summary>
        /// The public entry point to the singleton class.
        /// </summary>
        public static MappingManager Instance
            {
            get 
                {
                    lock (_lock)
                    {
                        if (_instance == null)
                        {
                            _instance = new MappingManager();
                        }
                        return _instance;
                    }
                }
            }

        /// <summary>
        /// Load a mapping from a specified .mapping file
        /// </summary>
        /// <param name="mappingName">The name of the mapping to be loaded</param>
        /// <param name="schemaMap">Returns the SchemaMap contained in the mapping</param>
        /// <param name="database">Database is set in order to resolve DBTable references in the mapping</param>
        public void LoadMapping(string mappingName, out ECSchemaMap schemaMap, DatabaseCollection database)
            {
            // Rescans first, so a mapping file added on disk since the last call can be loaded by
            // name.
            LoadMappingInfo();            
            MappingInfo mappingInfo;
            if (!m_mappings.TryGetValue(mappingName, out mappingInfo))
                throw new Exception(String.Format(CultureInfo.InvariantCulture, LocalizedStrings.MappingWithTheName0WasNotFoundLoadingFailed, mappingName));

            schemaMap = null;

            string mappingFileName = string.Empty;
            try
                {
                mappingFileName = ConstructMappingFileName(mappingInfo);
                Stream file = new FileStream(mappingFileName, System.IO.FileMode.Open, System.IO.FileAccess.Read);
                // The schema name and version come from the parsed file name, not from the file
                // content; CheckSchemaMapVersion then compares the loaded version with the file
                // name's.
                _mappingDocument.LoadDocument(file, mappingInfo.SchemaName, mappingInfo.Version, out schemaMap, database);
                }

            catch (Exception exception)
                {
                throw new Exception(String.Format(CultureInfo.InvariantCulture, LocalizedStrings.FailedToLoadMapping01, mappingFileName, exception.Message));
                }
            // Reached only after success, as the catch throws.
            CheckSchemaMapVersion(schemaMap, mappingInfo.Version);
            }

        /// <summary>
        /// Export a mapping with a new name
        /// </summary>
        public void ExportMapping(ECSchemaMap schemaMap, DatabaseCollection database, string mappingFileName)
            {
            MappingInfo exportInfo = new MappingInfo();
            exportInfo.SchemaName = schemaMap.ECSchemaFullName;
            exportInfo.TargetApplication = schemaMap.Application;
            exportInfo.Version = schemaMap.Version;

            // Only a registered mapping can be exported. The file itself may go to any path, and
            // missing folders are created.
            if (!m_mappings.ContainsKey(exportInfo.MappingName))
                throw new Exception(String.Format(CultureInfo.InvariantCulture, LocalizedStrings.MappingWithTheName0WasNotFoundSavingFailed, exportInfo.MappingName));

            string directory = Path.GetDirectoryName(mappingFileName);
            if (!Directory.Exists(directory))
                Directory.CreateDirectory(directory);

            Stream file = new FileStream(mappingFileName, System.IO.FileMode.Create, System.IO.FileAccess.Write);
            _mappingDocument.SaveDocument(file, schemaMap, database);
            }

        /// <summary>
        /// Save the mapping with the specified SchemaMap. SchemaMap application, schemaname, and mapping version
        /// info will dictate the name used for saving the mapping, e.g. the schema SchemaMapDemo.01.00, with 
        /// application 'Photon' and Version 04.22 will produce a mapping file called SchemaMapDemo.01.00_Photon.04.22.mapping.xml
        /// Use this method exclusively for exporting mappings here and there, in other cases use the overload
        /// which does not take a targetdirectory as a parameter.
        /// </summary>
        public void SaveMappingAs(ECSchemaMap schemaMap, DatabaseCollection database, string targetDirectory)
            {
            MappingInfo saveInfo = new MappingInfo();
            saveInfo.SchemaName = schemaMap.ECSchemaFullName;
            saveInfo.TargetApplication = schemaMap.Application;
            saveInfo.Version = schemaMap.Version;
            // Builds "<targetDirectory>\<schema>_<application>.<version>.mapping.xml". No
            // registration is needed or done here.
            string mappingFilename = targetDirectory + @"\" + saveInfo.MappingName + _csMappingExtension;
            if (!System.IO.Directory.Exists(targetDirectory))
                {
                System.IO.Directory.CreateDirectory(targetDirectory);
                }
            Stream file = new FileStream(mappingFilename, System.IO.FileMode.Create, System.IO.FileAccess.Write);
            _mappingDocument.SaveDocument(file, schemaMap, database);
            }

        /// <summary>
        /// Save the specified SchemaMap and DatabaseCollection - this method will look for an existing mapping to overwrite,
        /// it will look in the paths as specified by the ECSCHEMA_PATH environment variable
        /// </summary>
        public void SaveMapping(ECSchemaMap schemaMap, DatabaseCollection database)
            {
            SaveMapping(schemaMap, database, string.Empty);
            }

        /// <summary>
        /// Save the specified SchemaMap and DatabaseCollection - this method will look for an existing mapping to overwrite,
        /// it will look in the specified path if provided, otherwise it will look in the paths as specified by the 
        /// ECSCHEMA_PATH environment variable
        /// </summary>
        public void SaveMapping(ECSchemaMap schemaMap, DatabaseCollection database, string schemaPath)
            {
            MappingInfo mappingInfo = new MappingInfo();
            mappingInfo.SchemaName = schemaMap.ECSchemaFullName;
            mappingInfo.TargetApplication = schemaMap.Application;
            mappingInfo.Version = schemaMap.Version;

            string mappingName = mappingInfo.MappingName;
            // The registered entry replaces the locally built one, so its Directory decides where
            // the file is written.
            if (!m_mappings.TryGetValue(mappingName, out mappingInfo))
                throw new Exception(String.Format(CultureInfo.InvariantCulture, LocalizedStrings.MappingWithTheName0WasNotFoundSavingFailed, mappingName));

            ExportMapping(schemaMap, database, ConstructMappingFileName(mappingInfo, schemaPath));
            }

        /// <summary>
        /// Load a mapping from a file by providing the path of a mapping
        /// </summary>
        /// <param name="fullMappingPath">Full path to the mapping file to be loaded</param>
        /// <param name="mapping">Returns the Mapping contained in the mapping file</param>
        /// <param name="database">Returns the DatabaseCollection contained in the mapping</param>
        public void LoadMappingFromFile(string fullMappingPath, out ECSchemaMap mapping, out DatabaseCollection database)
            {
            // The file name must follow the "<schema>_<application>.<NN.NN>" pattern, since schema
            // name and version are taken from it rather than from the file.
            MappingInfo mappingInfo = ParseMappingFileName(Path.GetFileName(fullMappingPath));
            Stream file = new FileStream(fullMappingPath, System.IO.FileMode.Open, System.IO.FileAccess.Read);
            // A new collection is always returned; any database content comes only from the file.
            database = new DatabaseCollection();
            _mappingDocument.LoadDocument(file, mappingInfo.SchemaName, mappingInfo.Version, out mapping, database);
            }

        /// <summary>
        /// Check existence of mapping
        /// </summary>
        /// <returns>True if the mapping exists, otherwise false</returns>
        public bool MappingExists(string schemaName, string targetApplication, string version)
            {
            MappingInfo mappingInfo = GetMappingInfo(schemaName, targetApplication, version);
            // Only checks the in-memory table from the last scan and does not rescan the disk.
            return m_mappings.ContainsKey(mappingInfo.MappingName);
            }

        /// <summary>
        /// For mappings that already exist return the directory in which the mapping is found
        /// </summary>
        /// <param name="mappingName">The name of the mapping to look for</param>
        /// <returns>The full path of the directory containing the mapping, null if the mapping doesn't exist</returns>
        public string GetMappingDirectory(string mappingName)
            {
            if (m_mappings.ContainsKey(mappingName))
                {
                return m_mappings[mappingName].Directory;
                }
            else
                {
                return null;
                }
            }

        /// <summary>
        /// Public method to create a totally new mapping, use this method
        /// sparingly because the typical use cases are taken care of
        /// elsewhere
        /// </summary>
        public void CreateMapping(string schemaName, string targetApplication, string version)
            {
            // reload the mappings from the file, in case extra mappings were added externally
            LoadMappingInfo();

            MappingInfo mappingInfo = GetMappingInfo(schemaName, targetApplication, version);
            // The rescan above lets files added externally count as existing. Registration only
            // adds to memory; no file is written here.
            if (MappingExists(schemaName, targetApplication, version))
                {
                throw new Exception(String.Format(CultureInfo.InvariantCulture, LocalizedStrings.MappingWithTheName0AlreadyExists, mappingInfo.MappingName));                
                }
            RegisterMappingInfo(mappingInfo);
            }

        /// <summary>
        /// Remove the mapping, renaming its file to a backup file if it exists
        /// </summary>
        public void RemoveMapping(string mappingName)
            {
            MappingInfo mappingInfo;
            if (!m_mappings.TryGetValue(mappingName, out mappingInfo))
                throw new Exception(String.Format(CultureInfo.InvariantCulture, LocalizedStrings.MappingWithTheName0WasNotFound, mappingName));

            string mappingFileName = ConstructMappingFileName(mappingInfo);
            // The file is renamed to ".bak", never deleted. If the rename fails, for example
            // because a ".bak" already exists, the error is ignored and the mapping is still
            // unregistered.
            if (File.Exists(mappingFileName))
                {
                try 
                {
                File.Move(mappingFileName, mappingFileName + ".bak");
                }
                catch (Exception){}
                }
            UnregisterMappingInfo(mappingInfo);
            }

        /// <summary>
        /// This method will look at the currently loaded mappings and return all mappings
        /// that target the specified application for the specified schema name
        /// </summary>
        /// <param name="schemaName">The name of the schema for which to get the mappings</param>
        /// <param name="targetApplication">The application for which to filter the mappings</param>
        /// <returns>Mappings for the specified schema and application</returns>
        public StringCollection GetMappings(string schemaName, string targetApplication)
            {
            return GetMappings(schemaName, targetApplication, string.Empty); 
            }

        /// <summary>
        /// This method will look at the currently loaded mappings and return all mappings
        /// that target the specified application for the specified schema name
        /// </summary>
        /// <param name="schemaName">The name of the schema for which to get the mappings</param>
        /// <param name="targetApplication">The application for which to filter the mappings</param>
        /// <returns>Mappings for the specified schema and application</returns>
        public StringCollection GetMappings(string schemaName, string targetApplication, string inSchemaPaths)
            {
            // A non-empty inSchemaPaths replaces ECSCHEMA_PATH for this scan. The rebuilt table
            // stays in effect for later calls until the next scan.
            LoadMappingInfo(inSchemaPaths);            
            StringCollection returnMappings = new StringCollection();
            foreach (MappingInfo mapping in m_mappings.Values)
                {
                if (mapping != null && mapping.SchemaName == schemaName && mapping.TargetApplication == targetApplication)
                    returnMappings.Add(mapping.MappingName);
                }
            return returnMappings;
            }

        /// <summary>
        /// This method will look at the currently loaded mappings and return all of the TargetApplications 
        /// that are used by the different mappings for the specified schema
        /// </summary>
        /// <param name="schemaName">The name of the schema for which to get the mappings</param>
        /// <returns>A list of TargetApplications for all mappings of the specified schema</returns>
        public StringCollection GetMappedTargetApplications(string schemaName)
            {
            LoadMappingInfo();            
            ArrayList returnApplications = new ArrayList();
            foreach (MappingInfo mapping in m_mappings.Values)
                {
                if (mapping != null && mapping.SchemaName == schemaName && !returnApplications.Contains(mapping.TargetApplication))
                    returnApplications.Add(mapping.TargetApplication);
                }
            // Sorted with the default comparer, and each application appears only once.
            returnApplications.Sort();
            StringCollection returnCollection = new StringCollection();
            returnCollection.AddRange((string[])returnApplications.ToArray(typeof(string)));
            return returnCollection;
            }

        /// <summary>
        /// This method will look at the currently loaded mappings and return all of the schemas that are used by mappings
        /// </summary>
        public StringCollection GetMappedSchemas()
            {
            LoadMappingInfo();            
            // Each schema name appears once, in dictionary enumeration order.
            return MappedSchemas;
            }
        private StringCollection MappedSchemas
            {
            get
                {
                StringCollection returnList = new StringCollection();
                foreach (MappingInfo mapping in m_mappings.Values)
                    {
                    if (mapping != null && mapping.SchemaName != null && !returnList.Contains(mapping.SchemaName))
                        returnList.Add(mapping.SchemaName);
                    }
                return returnList;
                }
            }

        public void GetRecommendedMappingVersions(string schemaName, string mappingApplication, out string verMajor, out string verMinor)
            {
            GetRecommendedMappingVersions(schemaName, mappingApplication, out verMajor, out verMinor, string.Empty);
            }

        /// <summary>
        /// find the highest version mapping of the specified scehama and application and increment the minor version by 1
        /// if there is no existing mapping then use the valules 1.0
        /// </summary>
        /// <param name="schemaName">The name of the schema for which to find the highest version mapping</param>
        /// <param name="mappingApplication">The name of the mappingApplication for which to find the highest version mapping</param>
        /// <param name="verMajor">The found version major of the highest version mapping, 1 if no existsing mappings found</param>
        /// <param name="verMinor">The found select minor of the highest version mappting plus one, 0 if no existing mappings found</param>
        public void GetRecommendedMappingVersions(string schemaName, string mappingApplication, out string verMajor, out string verMinor, string inSchemaPath)
            {
            // These defaults are returned unchanged when no mapping exists for the schema and
            // application.
            verMajor = "1";
            verMinor = "0";

            StringCollection mappingCollection = GetMappings(schemaName, mappingApplication, inSchemaPath);
            if (mappingCollection.Count == 0)
                return;

            int useMajor = 0;
            int useMinor = 0;

            foreach (string name in mappingCollection)
                {
                MappingInfo info;
                if (m_mappings.TryGetValue(name, out info))
                    {
                    string version = info.Version;
                    char[] delim = { '.' };
                    // Versions are stored padded, such as "02.03", so parts[0] and parts[1] always
                    // exist for names that passed the MappingName pattern.
                    string[] parts = version.Split(delim);
                    int major = Int32.Parse(parts[0], System.Globalization.CultureInfo.InvariantCulture);
                    int minor = Int32.Parse(parts[1], System.Globalization.CultureInfo.InvariantCulture);
                    // Highest major wins, then highest minor. For example, "01.09" and "02.03"
                    // give 2 and 3, and the result is "2" and "4".
                    if (major > useMajor ||
                       (major == useMajor && minor > useMinor))
                        {
                        useMajor = major;
                        useMinor = minor;
                        }
                    }
                }

            // increment with one
            useMinor++;
            // Returned unpadded ("4", not "04"). The Version setter pads it again when the value
            // is later assigned.
            verMajor = useMajor.ToString(System.Globalization.CultureInfo.InvariantCulture);
            verMinor = useMinor.ToString(System.Globalization.CultureInfo.InvariantCulture);
            }

        /// <summary>
        /// Add a path in which to look for ECSchemas or mappings
        /// </summary>
        public void AddCustomMappingPath(string customPath)
            {
            // Duplicates and paths that do not exist at the time of the call are silently ignored.
            if (!m_customDirs.Contains(customPath) && Directory.Exists(customPath))
                {
                m_customDirs.Add(customPath);
                }
            }

        /// <summary>
        /// Remove a path in which to look for ECSchemas or mappings
        /// </summary>
        public void RemoveCustomMappingPath(string customPath)
            {
            if (m_customDirs.Contains(customPath))
                {
                m_customDirs.Remove(customPath);
                }
            }

        /// <summary>
        /// Retrieve custom mapping paths
        /// </summary>
        public string[] GetCustomMappingPaths()
            {
            int count = m_customDirs.Count;
            string[] returnCollection = new string[count];
            for (int i = 0; i < count; i++)
                {
                returnCollection[i] = m_customDirs[i];
                }
            return returnCollection;
            }

#region Private Methods

        /// <summary>
        /// Load all mapping info from the paths provides by the environment
        /// </summary>
        private void LoadMappingInfo()
            {            
            LoadMappingInfo(string.Empty);
            }

        private void LoadMappingInfo(string inSchemaPaths)
            {
            StringCollection schemaPaths = GetSchemaPaths(inSchemaPaths);
            StringCollection schemaFiles = new StringCollection();

            // Existing tables are kept when no path is configured, so a missing ECSCHEMA_PATH does
            // not wipe mappings loaded earlier.
            if (schemaPaths.Count > 0)
                {
                m_mappings.Clear();
                m_mappingDirs.Clear();

                // loop over the schemapaths to find all the files containing schemas
                foreach (string path in schemaPaths)
                    {
                    // Mappings in "<schema>_mapping" subfolders are registered before the loose
                    // files in the second pass, so for the same name the subfolder copy wins.
                    FindMappings(path);
                    if (Directory.Exists(path))
                        {
                        string[] schemaFilePaths = Directory.GetFiles(path, "*" + _csSchemaExtension);
                        foreach (string name in schemaFilePaths)
                            {
                            schemaFiles.Add(Path.GetFileName(name));
                            }
                        }
                    }

                // loop over the schemapaths to find all the files containing mappings, verify that there is a corresponding schema before adding the mappings                    
                foreach (string path in schemaPaths)
                    {
                    if (Directory.Exists(path))
                        {
                        string[] mappingFilePaths = Directory.GetFiles(path, "*" + _csMappingExtension);
                        foreach (string name in mappingFilePaths)
                            {
                            string mappingFile = Path.GetFileName(name);
                            // TrimEnd strips trailing characters that occur in ".mapping.xml", not
                            // the suffix as a unit. This stops at the version's final digit, e.g.
                            // "A.01.00_App.01.02.mapping.xml" becomes "A.01.00_App.01.02".
                            string mappingName = mappingFile.TrimEnd(_csMappingExtension.ToCharArray());
                            MappingInfo info = new MappingInfo();
                            info.MappingName = mappingName;
                            info.Directory = path;
                            // A loose mapping file counts only if its schema file exists in one of
                            // the schema paths. A name that fails the pattern leaves SchemaName
                            // null and is skipped.
                            if (info.MappingName != null && !m_mappings.ContainsKey(info.MappingName) && schemaFiles.Contains(info.SchemaName + _csSchemaExtension))
                                {
                                RegisterMappingInfo(info);
                                }
                            }
                        }
                    }
                }
            else
                {
                Trace.WriteLine(LocalizedStrings.ECSCHEMAPATHVariableIsNotSet, "ERROR");
                }
            }

        /// <summary>
        /// gets the correct mapping info given the version format 0.0
        /// </summary>
        private static MappingInfo GetMappingInfo(string schemaName, string targetApplication, string version)
            {
            MappingInfo returnInfo = new MappingInfo();
            returnInfo.SchemaName = schemaName;
            returnInfo.TargetApplication = targetApplication;
            returnInfo.Version = version;
            return returnInfo;
            }

        /// <summary>
        /// Checks that the loaded map actually has the version that was expected from the mapping file name
        /// </summary>
        static private void CheckSchemaMapVersion(ECSchemaMap schemaMap, string version )
            {
            if ( null == schemaMap )
                {
                throw new ArgumentNullException("schemaMap");
                }
            if ( null == version )
                {
                throw new ArgumentNullException("version");
                }
            // Compared after padding, so "1.0" and "01.00" are equal.
            if ( ZeroPaddedVersion(schemaMap.Version) != ZeroPaddedVersion(version) )
                {
                throw new Exception( 
                    String.Format( CultureInfo.InvariantCulture, 
                                LocalizedStrings.ECSchemaMapVersionIs0VersionInFilename1,
                                schemaMap.Version, version));
                }
            }

        /// <summary>
        /// Given a version in the format "0.0" or "0.00" this method will 
        /// create a string that will have the form XX.XX, where the major and
        /// minor versions have leading zeroes if necessary
        /// </summary>
        static private string ZeroPaddedVersion(string version)
            {
            char[] delim = { '.' };
            // Throws IndexOutOfRangeException when there is no '.'. Parts wider than two digits
            // are kept, e.g. "123.4" becomes "123.04".
            string[] parts = version.Split(delim);
            string major = parts[0].PadLeft(_versionWidth, '0');
            string minor = parts[1].PadLeft(_versionWidth, '0');
            return major + "." + minor;
            }

        /// <summary>
        /// Load all mappings from a given directory
        /// </summary>
        /// <param name="schemaPath">Path containing .ecschema.xml and .mapping.xml files</param>
        private void FindMappings(string schemaPath)
            {
            string[] schemaFiles;
            try
                {
                 // An unreadable or missing path is logged, when a logger is set, and skipped
                 // instead of failing the whole scan.
                 schemaFiles = Directory.GetFiles(schemaPath, "*" + _csSchemaExtension);
                }
            catch (Exception e)
                {
                if ( null != _logger )
                    {
                    _logger.error( e.Message );
                    }
                return;
                }
            foreach (string schemaFile in schemaFiles)
                {
                string schemaName = Path.GetFileNameWithoutExtension(schemaFile);
                // Called twice to strip both ".xml" and ".ecschema", e.g.
                // "Demo.01.00.ecschema.xml" becomes "Demo.01.00".
                schemaName = Path.GetFileNameWithoutExtension(schemaName);
                string mappingsDir = schemaPath + @"\" + schemaName + _csDirectorySuffix;
                // The same schema in a later path is ignored, so its mapping folder there is never
                // scanned.
                if (!m_mappingDirs.ContainsKey(schemaName))
                    {
                    m_mappingDirs.Add(schemaName, mappingsDir);
                    if (Directory.Exists(mappingsDir))
                        {
                        string[] mappingFiles = Directory.GetFiles(mappingsDir, "*" + _csMappingExtension);
                        foreach (string mappingFile in mappingFiles)
                            {
                            string mappingFileName = Path.GetFileName(mappingFile);
                            string mappingName = mappingFileName.TrimEnd(_csMappingExtension.ToCharArray());
                            MappingInfo info = new MappingInfo();
                            info.MappingName = mappingName;
                            info.Directory = mappingsDir;
                            // Mapping files in a schema's folder that belong to another schema, or
                            // that fail to parse, are skipped.
                            if (schemaName == info.SchemaName)
                                {
                                RegisterMappingInfo(info);
                                }
                            }
                        }
                    }
                }
            }

        /// <summary>
        /// Construct the mappingfilename given a mapping info object
        /// </summary>
        private string ConstructMappingFileName(MappingInfo mappingInfo)
            {
            return ConstructMappingFileName(mappingInfo, string.Empty);
            }

        /// <summary>
        /// Construct the mappingfilename given a mapping info object
        /// </summary>
        private string ConstructMappingFileName(MappingInfo mappingInfo, string inSchemaPaths)
            {
            string mappingDir;
            // Lookup order: the directory the mapping was found in, then the known mapping folder
            // of the schema, then "<first schema path>\<schema>_mapping".
            if (!string.IsNullOrEmpty(mappingInfo.Directory))
                {
                mappingDir = mappingInfo.Directory;
                }
            else if (!m_mappingDirs.TryGetValue(mappingInfo.SchemaName, out mappingDir))
                {
                StringCollection schemaPaths = GetSchemaPaths(inSchemaPaths);
                // Throws when no schema path is configured at all.
                mappingDir = schemaPaths[0] + @"\" + mappingInfo.SchemaName + _csDirectorySuffix;
                }
            return mappingDir + @"\" + mappingInfo.MappingName + _csMappingExtension;
            }

        /// <summary>
        /// Register mapping info so we know we have a valid mapping for this schema
        /// </summary>
        private void RegisterMappingInfo(MappingInfo mappingInfo)
            {
            if (mappingInfo == null || mappingInfo.MappingName == null)
                return;
            
            // Dictionary.Add throws on a duplicate name. Callers check for existing names first,
            // or rely on the one-folder-per-schema rule.
            m_mappings.Add(mappingInfo.MappingName, mappingInfo);

            if (!_targetApplications.Contains(mappingInfo.TargetApplication))
                {
                _targetApplications.Add(mappingInfo.TargetApplication);
                }
            }

        private void UnregisterMappingInfo(MappingInfo mappingInfo)
            {
            m_mappings.Remove(mappingInfo.MappingName);
            }

        private static StringCollection GetSchemaPaths()
            {
            return GetSchemaPaths(string.Empty);
            }
        /// <summary>
        /// Get an array of schema paths from the provided environment variables
        /// </summary>
        private static StringCollection GetSchemaPaths(string inSchemaPath)
            {
            string schemaPath;
            if (String.IsNullOrEmpty(inSchemaPath))
                {
                schemaPath = Environment.GetEnvironmentVariable("ECSCHEMA_PATH");
                }
            else
                {
                schemaPath = inSchemaPath;
                }

            StringCollection schemaPaths = new StringCollection();

            if (null != schemaPath)
                {
                char[] delim = { ';' };
                // Paths are separated by ';'; empty segments such as those from ";;" or a trailing
                // ';' are dropped.
                string[] ecSchemaPaths = schemaPath.Split(delim);

                foreach (string path in ecSchemaPaths)
                    {
                    if (!String.IsNullOrEmpty(path))
                        schemaPaths.Add(path);
                    }
                }

            // add the custom paths
            StringCollection outdatedPaths = new StringCollection();
            // Directories are checked on every call. Custom paths that have disappeared are
            // removed from the shared static list as a side effect.
            foreach (string path in m_customDirs)
                {
                if (Directory.Exists(path))
                    schemaPaths.Add(path);
                else
                    outdatedPaths.Add(path);
                }

            // remove outdated paths
            foreach (string path in outdatedPaths)
                {
                m_customDirs.Remove(path);
                }

            return schemaPaths;
            }

        /// <summary>
        /// Parse schema name, application name and version number out of a file name string
        /// </summary>
        private static MappingInfo ParseMappingFileName(string fullMappingName)
            {
            try
                {
                MappingInfo returnVal = new MappingInfo();
                // Expected form "<schema>_<application>.<NN.NN>...". The schema name ends at the
                // first '_' and the application at the next '.'.
                returnVal.SchemaName = fullMappingName.Substring(0, fullMappingName.IndexOf("_"));
                fullMappingName = fullMappingName.Substring(returnVal.SchemaName.Length + 1);
                returnVal.TargetApplication = fullMappingName.Substring(0, fullMappingName.IndexOf("."));
                fullMappingName = fullMappingName.Substring(returnVal.TargetApplication.Length + 1);
                // Takes exactly five characters, so it relies on a padded version such as "04.22".
                // A name with fewer characters left raises ArgumentOutOfRangeException, reported
                // below as unparseable.
                returnVal.Version = fullMappingName.Substring(0, 5);

                if (!String.IsNullOrEmpty(returnVal.Version) && !String.IsNullOrEmpty(returnVal.SchemaName) && !String.IsNullOrEmpty(returnVal.TargetApplication))
                    return returnVal;
                else
                    throw new Exception(String.Format(CultureInfo.InvariantCulture, LocalizedStrings.MappingFileNameCannotBeParsed, fullMappingName));
                }
            catch (ArgumentOutOfRangeException)
                {
                throw new Exception(String.Format(CultureInfo.InvariantCulture, LocalizedStrings.MappingFileNameCannotBeParsed, fullMappingName));
                }
            }

        /// <summary>
        /// Mapping name, schema, application and version are kept in sync through the MappingName
        /// setter and getter. Directory is set only for mappings found on disk.
        /// </summary>
        internal class MappingInfo
            {
            private string _schemaName;
            private string _targetApplication;
            private string _version;
            private string _directory;

            public string MappingName
                {
                get
                    {
                    // Null until all three parts are set. Callers use null to skip unparseable
                    // names.
                    if (SchemaName == null || TargetApplication == null || Version == null)
                        {
                        return null;
                        }
                    else
                        {
                        // For example, schema "Demo.01.00", application "Photon" and version
                        // "04.22" give "Demo.01.00_Photon.04.22".
                        return SchemaName + @"_" + TargetApplication + @"." + Version;
                        }
                    }
                set
                    {
                    // parse the mapping name into its constituents
                    Match m = Regex.Match(value, @"\A(\w+\.\d+.\d+)_(\w+)\.(\d+.\d+)\Z", RegexOptions.None);
                    // A value that does not match leaves all fields unchanged and throws nothing.
                    if (m.Success && m.Groups.Count == 4)
                        {
                        SchemaName = m.Groups[1].Value;
                        TargetApplication = m.Groups[2].Value;
                        Version = m.Groups[3].Value;
                        }
                    }
                }
            public string SchemaName
                {
                get
                    {
                    return _schemaName;
                    }
                set
                    {
                    _schemaName = value;
                    }
                }
            public string TargetApplication
                {
                get
                    {
                    return _targetApplication;
                    }
                set
                    {
                    _targetApplication = value;
                    }
                }
            public string Version 
                {
                get
                    {
                    return _version;
                    }
                set
                    {
                    // Every stored version is padded, e.g. "4.2" becomes "04.02". A null or
                    // dotless value throws.
                    _version = ZeroPaddedVersion(value);
                    }
                }
            public string Directory 
                {
                get
                    {
                    return _directory;
                    }
                set
                    {
                    _directory = value;
                    }
                }
            }
#endregion
        }
    }
