using System;
using System.Collections.Generic;
using System.Xml;
using System.IO;
using System.Reflection;
using Bentley.ECSystem.Configuration;

namespace Bentley.EC.ReportingServices
{
    /// <summary>
    /// This static class stands for the configuration file of the Reporting Services
    /// </summary>
    /// 
    public static class Configurations
    {
        private static string m_reportLocation = "";
        private static SortedList<String, IReportDefinition> m_reportDefinitions = new SortedList<string, IReportDefinition>();
        private const string ReportNameAttributeName = "name";
        private const string AssemblyPathAttributeName = "AssemblyPath";
        private const string TemplateFactoryClassAttributeName = "TemplateFactoryClass";
        private const string IsDefaultAttributeName = "IsDefault";
        private const string ShowExportMenuOption = "ShowExportMenuOption";
        private const string ElementTagName = "Extension";

        private static IReportDefinition m_defaultExtension;

        /// <summary>
        /// Get or set the Report location
        /// </summary>
        public static string ReportLocation
        {
            get { return m_reportLocation; }
            set { m_reportLocation = value; }
        }

        /// <summary>
        /// Get the Report Definitions stored in the configuration file
        /// </summary>
        public static SortedList<String, IReportDefinition> ReportDefinitions
        {
            get { return m_reportDefinitions; }
        }

        /// <summary>
        /// Get the Default Extension stored in the configuration file
        /// </summary>
        public static IReportDefinition DefaultExtension
        {
            get { return m_defaultExtension; }
        }

        /// <summary>
        /// Set all properties of configuration
        /// </summary>
        public static void SetConfigurationValues()
        {
            // The configuration file is the executing assembly's full path with its extension
            // replaced by ".xml", so it always sits beside the assembly.
            string configurationFileName = GetExtensionDefinitionFile();
            FileInfo executingAssemblyFileInfo = new FileInfo(configurationFileName);
            string executingDirectory = executingAssemblyFileInfo.DirectoryName;
            // This check runs after the FileInfo is built from the same name, so an empty name has
            // already thrown there before it can return.
            if ((configurationFileName == null) || (configurationFileName.Length == 0))
                return;

            // The list is replaced, not cleared, so a reload drops earlier definitions, but only
            // once the name check has passed.
            m_reportDefinitions = new SortedList<string, IReportDefinition>();

            //read the configuration file from the storage
            XmlDocument xmlDoc = new XmlDocument();
            FileStream fs = null;
            if (!File.Exists(configurationFileName))
                return;
            try
            {
                fs = new FileStream(configurationFileName, FileMode.Open, FileAccess.Read);
                xmlDoc.Load(fs);
            }
            finally
            {
                fs.Close();
            }

            // When several ECReportLocation elements exist, each one overwrites the location, so
            // the last one in document order wins.
            XmlNodeList allEcReportLocationNodes = xmlDoc.GetElementsByTagName("ECReportLocation");
            string appSettingFileLocation = Bentley.ECSystem.Configuration.ConfigurationRoot.GetAppSetting("ECReportingReportLocation");
            foreach (XmlNode node in allEcReportLocationNodes)
            {
                // The FileName attribute is resolved against the ECReportingReportLocation app
                // setting, not the assembly directory.
                m_reportLocation = expandPath(node.Attributes["FileName"].Value, appSettingFileLocation);
            }

            XmlNodeList allElements = xmlDoc.GetElementsByTagName(ElementTagName);
            foreach (XmlNode eachNode in allElements)
            {
                ReportDefinition extDef = new ReportDefinition();
                extDef.Name = eachNode.Attributes[ReportNameAttributeName].Value;
                // The assembly path is resolved against the directory holding the configuration
                // file.
                extDef.AssemblyPath = expandPath(eachNode.Attributes[AssemblyPathAttributeName].Value, executingDirectory);
                extDef.TemplateFactoryClass = eachNode.Attributes[TemplateFactoryClassAttributeName].Value;
                bool boolValue = false;
                // The attribute must be present, because its Value is read without a null check. A
                // value that doesn't parse counts as not default. If several extensions are marked
                // true, the last one becomes the default.
                if (bool.TryParse(eachNode.Attributes[IsDefaultAttributeName].Value, out boolValue))
                {
                    if( boolValue )
                        m_defaultExtension = extDef;
                }

                // ShowExportMenuOption
                XmlAttribute xmlAttrib = eachNode.Attributes[ShowExportMenuOption];
                // This attribute is optional and compared case-insensitively, so only a present
                // "true" in any casing enables the export option.
                if ((xmlAttrib != null) && string.Equals(xmlAttrib.Value, "true", StringComparison.OrdinalIgnoreCase))
                {
                    extDef.ShowExportMenuOption = true;
                }

                // Names are unique keys, so the first extension with a given name is kept and
                // later duplicates are silently ignored.
                if (!m_reportDefinitions.ContainsKey(extDef.Name))
                    m_reportDefinitions.Add(extDef.Name, extDef);
            }
        }

        /// <summary>
        /// Get a report definition from a template factory class name.
        /// </summary>
        /// <param name="templateFactoryClass"></param>
        /// <returns></returns>
        public static ReportDefinition GetReportDefinition(string templateFactoryClass)
        {
            // Definitions are scanned in sorted name order, and the first whose factory class
            // matches exactly wins. Entries that are not ReportDefinition are skipped.
            foreach (IReportDefinition definition in m_reportDefinitions.Values)
            {
                ReportDefinition reportDefinition = definition as ReportDefinition;
                if (reportDefinition != null)
                {
                    if (templateFactoryClass == reportDefinition.TemplateFactoryClass)
                        return reportDefinition;
                }

            }
            return null;
        }

        /// <summary>
        /// The combined path is tried first. When no file exists there, a path is built from the
        /// leading parts of currentLocation instead.
        /// </summary>
        private static string expandPath(string fileNameValue, string currentLocation)
        {
            string extensionFileFullName = System.IO.Path.Combine(currentLocation, fileNameValue);
            // check to see if extension definition file exists
            if (System.IO.File.Exists(extensionFileFullName))
                return extensionFileFullName;
            //evaluate a relative path
            return EvaluateRelativePath(currentLocation, fileNameValue);

        }

        /// <summary>
        /// Evaluate a path for the file name of the given file path,
        /// based on the leading parts of the main directory path
        /// </summary>
        /// <param name="mainDirPath">Main directory full path</param>
        /// <param name="absoluteFilePath">path of target file</param>
        /// <returns>Evaluated path</returns>
        public static string EvaluateRelativePath(string mainDirPath, string absoluteFilePath)
        {
            // Both paths are split on the platform separator after trimming separators from the
            // ends, so leading and trailing separators add no empty parts.
            string[] firstPathParts = mainDirPath.Trim(Path.DirectorySeparatorChar).Split(Path.DirectorySeparatorChar);
            string[] secondPathParts = absoluteFilePath.Trim(Path.DirectorySeparatorChar).Split(Path.DirectorySeparatorChar);

            int firstPartsCount = firstPathParts.Length;
            int secondPartsCount = secondPathParts.Length;
            // Each part of the second path beyond its last one consumes one trailing part of the
            // main path. For example, main "C:\a\b\c" (4 parts) with "..\..\x.xml" (3 parts) keeps
            // 4 - 3 + 1 = 2 parts, giving "C:\a\x.xml". Only the count of leading parts matters,
            // not their text.
            int keptPartsCount = firstPartsCount - secondPartsCount + 1;

            string newPath = String.Empty;
            for (int i = 0; i < keptPartsCount; i++)
            {
                newPath += firstPathParts[i];
                newPath += Path.DirectorySeparatorChar;
            }
            // Only the final part (the file name) of the second path is kept. Any directory names
            // in it are dropped.
            return Path.Combine(newPath, secondPathParts[secondPartsCount - 1]);
        }

        /// <summary>
        /// Get full name of the extension definition file
        /// </summary>
        /// <returns>Full name of the extension definition file</returns>
        private static string GetExtensionDefinitionFile()
        {
            string thisAssemblyFilePath = Assembly.GetExecutingAssembly().Location;
            FileInfo thisAssemblyFileInfo = new FileInfo(thisAssemblyFilePath);
            // Replace changes every occurrence of the extension text in the full path, not just
            // the one at the end.
            return thisAssemblyFileInfo.FullName.Replace(thisAssemblyFileInfo.Extension, ".xml");
        }
    }
}
