/*
 * Holds one reporting extension entry: its name, its assembly path, its template factory class
 * name and whether to show an export menu option. Configurations creates these with the
 * parameterless constructor and setters while reading the extension XML file. It keys them by Name
 * and looks them up by TemplateFactoryClass.
 */
namespace Bentley.EC.ReportingServices
{
    public class ReportDefinition : IReportDefinition
    {
        private string m_name;
        private string m_assemblyPath;
        private string m_templateFactoryClass;
        private bool m_showExportMenuOption;

        /// <summary>
        /// This constructor leaves ShowExportMenuOption false, so it has to be set separately.
        /// </summary>
        public ReportDefinition(string name, string assemblyPath, string templateFactoryClass)
        {
            m_name = name;
            m_assemblyPath = assemblyPath;
            m_templateFactoryClass = templateFactoryClass;
        }

        public ReportDefinition()
        {
        }

        public string Name
        {
            get
            {
                return m_name;
            }
            set
            {
                m_name = value;
            }
        }

        public string AssemblyPath
        {
            get
            {
                return m_assemblyPath;
            }
            set
            {
                m_assemblyPath = value;
            }
        }

        public string TemplateFactoryClass
        {
            get
            {
                return m_templateFactoryClass;
            }
            set
            {
                m_templateFactoryClass = value;
            }
        }

        /// <summary>
        /// Configurations sets this only when the ShowExportMenuOption attribute equals "true",
        /// ignoring case.
        /// </summary>
        public bool ShowExportMenuOption
        {
            get
            {
                return m_showExportMenuOption;
            }
            set
            {
                m_showExportMenuOption = value;
            }
        }
    }
}
