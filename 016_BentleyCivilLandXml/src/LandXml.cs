using Bentley.Civil.DTM;
using Bentley.Civil.LandXml.Unmanaged;
namespace Bentley.Civil.LandXml
{
	/// <summary>
	/// Summary description for LandXml.
	/// </summary>
	public class LandXml
	{
		static LandXml m_Instance;
		/// <summary>
		/// Default constructor
		/// </summary>
		public LandXml()
		{

		}

		/// <summary>
		/// Return an instance of the LandXml automation class. Only one instance of this class can exist at a time, therefore only one such class should be instantiated by a client.
		/// </summary>
		/// <returns></returns>
		public static LandXml GetInstance()
		{
			// The instance is created on the first call; every later call returns that same
			// object.
			if(m_Instance == null)
			{
				m_Instance = new LandXml();
			}
			return m_Instance;
		}
	

		/// <summary>
		/// Imports a set of DTMs from a LandXml file
		/// </summary>
		/// <param name="xmlFileName"></param>
		/// <returns></returns>
		public DTM.DTM[] ImportSurfaces(string xmlFileName)
		{
			// Imports every surface in the file, with no name filter.
			return Application.BrowseSurfaces(xmlFileName);
		}

		/// <summary>
		/// Imports the required surfaces from a LandXml file 
		/// </summary>
		/// <param name="xmlFileName"></param>
		/// <param name="surfaceNames"></param>
		/// <returns></returns>
		public DTM.DTM[] ImportNamedSurfaces(string xmlFileName, string[] surfaceNames)
		{
			// Only surfaces whose names equal one of surfaceNames exactly, case included, are
			// imported; a null array imports none.
			return Application.BrowseSurfaces(xmlFileName,surfaceNames);
		}

		/// <summary>
		/// Returns the names of the surfaces stored within a LandXml file
		/// </summary>
		/// <param name="xmlFileName"></param>
		/// <returns></returns>
		public string[] ListSurfaces(string xmlFileName)
		{
			// Listing runs an import pass with no names requested, so no surface is imported, but
			// every name the native side reports is collected.
			return Application.ListSurfaces(xmlFileName);
		}

		/// <summary>
		/// Browses the surfaces of the landxml file for a ".dat" export;
		/// the per-surface writing is not implemented, so the returned
		/// list of files is empty
		/// </summary>
		/// <param name="fileName">LandXml file</param>
		/// <param name="pathName">Path to export to</param>
		public string[] ExportSurfacesToDat(string fileName, string pathName)
		{
			// The per-surface handler writes nothing and adds no file names, so the array returned
			// is empty.
			return Application.ExportSurfacesToDat(fileName, pathName);
		}

		/// <summary>
		/// Browses the surfaces of the landxml file for a ".tin" export;
		/// the per-surface writing is not implemented, so the returned
		/// list of files is empty
		/// </summary>
		/// <param name="fileName">LandXml file</param>
		/// <param name="pathName">Path to export to</param>
		public string[] ExportSurfacesToTin(string fileName, string pathName)
		{
			// As with the dat export, the handler adds no file names, so the array returned is
			// empty.
			return Application.ExportSurfacesToTin(fileName, pathName);
		}
		/// <summary>
		/// Exports information regarding a given DTM into a landxml file
		/// </summary>
		/// <param name="exportedDtm">exported DTM</param>
		/// <param name="fileName">landxml file name</param>
		/// <param name="projectName">project name that goes into the output file</param>
		/// <param name="projectDescr">projectDescription</param>
		/// <param name="version">version of the output file</param>
		/// <param name="isMetric">flag indicating metric overwise feet</param>
		public void ExportDTM(DTM.DTM exportedDtm, string fileName, string projectName, 
			string projectDescr, string version, bool isMetric)
		{
			// A null dtm name is handed straight to the native export.
			Application.ExportDtmToFile(exportedDtm, null, fileName, projectName, 
				projectDescr, version, isMetric);
		}

		/// <summary>
		/// Exports information regarding a given DTM into a landxml file
		/// </summary>
		/// <param name="exportedDtm">exported DTM</param>
		/// <param name="dtmName">name of the exported DTM, it will appear in the landxml</param>
		/// <param name="fileName">landxml file name</param>
		/// <param name="projectName">project name that goes into the output file</param>
		/// <param name="projectDescr">projectDescription</param>
		/// <param name="version">version of the output file</param>
		/// <param name="isMetric">flag indicating metric overwise feet</param>
		public void ExportDTM(DTM.DTM exportedDtm, string dtmName, string fileName, 
			string projectName, string projectDescr, string version, bool isMetric)
		{
			// dtmName is the name written for the surface in the output file.
			Application.ExportDtmToFile(exportedDtm, dtmName, fileName, projectName, 
				projectDescr, version, isMetric);
		}
	}
}
