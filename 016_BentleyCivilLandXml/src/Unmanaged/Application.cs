using System;
using System.Collections;
using System.Runtime.InteropServices;
using Bentley.Civil.DTM;

namespace Bentley.Civil.LandXml.Unmanaged
{
	/// <summary>
	/// Summary description for Application.
	/// </summary>
	internal class Application
	{
		static private ArrayList m_FileTable = new ArrayList(0);
		static private ArrayList m_DtmInputTable = new ArrayList(0);
		static private ArrayList m_requiredSurfaces = new ArrayList();
		static private ArrayList m_surfaceList = new ArrayList();
		static private string m_PathName;
		/// <summary>
		/// Failure function
		/// </summary>
		/// <param name="hResult"></param>
		/// <returns></returns>
		internal static uint Failed (int hResult) { return LandXmlNative.Exports.IsFailure(hResult); }
		/// <summary>
		/// Check the HRESULT and throw exception accordingly
		/// </summary>
		/// <param name="hResult"></param>
		internal static void CheckHRESULT(Int32 hResult)
		{
			// A nonzero result from the native check means the HRESULT is a failure. The generic
			// exception thrown here is caught by the callers and replaced with one chosen from
			// errorId.
			if (0 != Failed(hResult))
			{
				throw new Exception("DLL call failed");
			}
		}

		//exportDtmToFile
		/// <summary>
		/// Export the DTM to landxml
		/// </summary>
		/// <param name="exportedDtm"></param>
		/// <param name="dtmName"></param>
		/// <param name="fileName"></param>
		/// <param name="projectName"></param>
		/// <param name="projectDescr"></param>
		/// <param name="version"></param>
		/// <param name="isMetric"></param>
		/// <returns></returns>
		internal static int do_exportDtmToFile(
			IntPtr	self,
			[MarshalAs(UnmanagedType.LPWStr)]
			string	dtmName,
			[MarshalAs(UnmanagedType.LPWStr)]
			string	fileName,
			[MarshalAs(UnmanagedType.LPWStr)]
			string	projectName,
			[MarshalAs(UnmanagedType.LPWStr)]
			string	projectDescr,
			[MarshalAs(UnmanagedType.LPWStr)]
			string	version,
			bool	isMetric,
		out Int32 errorId
			) { return LandXmlNative.Exports.ExportLandXmlFile(self, dtmName, fileName, projectName, projectDescr, version, isMetric, out errorId); }

		/// <summary>
		/// Browse the surfaces of a landxml file, calling the handler for each of them
		/// </summary>
		internal static int do_browseSurfaces(
			string	fileName,
			USurfaceBrowsing	hdlP,
			out Int32 errorId
			) { return LandXmlNative.Exports.BrowseSurface(fileName, (p, n) => hdlP(p, n), out errorId); }

		/// <summary>
		/// Browse the surfaces of a landxml file, asking the import handler
		/// whether each surface should be imported
		/// </summary>
		internal static int do_browseSurfacesImport(
			string	fileName,
			USurfaceBrowsing	hdlP,
			USurfaceBrowsingImport	hdlImportP,
			out Int32 errorId
			) { return LandXmlNative.Exports.BrowseSurfaceImport(fileName, (p, n) => hdlP(p, n), n => hdlImportP(n), out errorId); }

		internal static void ExportDtmToFile(DTM.DTM exportedDtm,string fileName, 
			string projectName, string projectDescr, string version, bool isMetric)
		{
			ExportDtmToFile(exportedDtm, null, fileName, projectName, projectDescr, 
								version, isMetric);	
		}

		internal static void ExportDtmToFile(DTM.DTM exportedDtm, string dtmName,
			string fileName, string projectName, string projectDescr, string version, bool isMetric)
		{
			Int32 errorId;
			// The native export works on the unmanaged handle held by the DTM, not on the managed
			// object.
			IntPtr ptr = exportedDtm.ExternalHandle;
			Int32 HResult = do_exportDtmToFile(ptr, dtmName, fileName, projectName, projectDescr, 
				version, isMetric, out errorId);

			try {
				Application.CheckHRESULT(HResult);

			} catch (System.Exception)	{
			
				// errorId is read only after a failed call, where it picks the message; 3 marks a
				// file that could not be created.
				switch (errorId) {
					case 3:	//file create failure
						throw new InvalidOperationException("Unable to create the file:"+fileName);
					default:
						throw new InvalidOperationException("Error in native dll");
				}
			}
		}

		/// <summary>
		/// Browse all the surfaces of the landxml file, and return the array of imported DTMs
		/// </summary>
		/// <param name="fileName">landxml file name</param>
		internal static DTM.DTM[] BrowseSurfaces(string fileName)
		{
			// The tables are static and shared by every browse, so they are reset at the start of
			// each call to keep earlier results out. Calls must not overlap, or their results mix.
			m_DtmInputTable = new ArrayList(0);
			m_requiredSurfaces = new ArrayList();
			// The delegate is held in a local and passed to the native browse, which calls back
			// into it once per surface.
			USurfaceBrowsing fct = new USurfaceBrowsing(surfaceHandler);

			Int32 errorId;
			// surfaceHandler fills m_DtmInputTable during this call, so the table is complete when
			// it returns.
			Int32 HResult = do_browseSurfaces(fileName, fct, out errorId);
			try
			{
				Application.CheckHRESULT(HResult);

			}
			catch (System.Exception)
			{
				// 1 means the XML DOM could not be created, 2 means the file could not be loaded,
				// and 4 means a surface could not be added.
				switch (errorId) {
					case 1:	//DOM version failure
						throw new InvalidOperationException("MS XML 4.0 is not installed");
					case 2:	//file load failure
						throw new InvalidOperationException("Unable to load the file:"+fileName);
					case 4: //add surface failure
						throw new InvalidOperationException("Add feature failed");
					default:
						throw new InvalidOperationException("Error in native dll");
				}
			}
			// The results are copied into a typed array before the shared table is cleared for the
			// next browse.
			Bentley.Civil.DTM.DTM[] dtmList = new Bentley.Civil.DTM.DTM[m_DtmInputTable.Count];
			m_DtmInputTable.CopyTo(dtmList);

			m_DtmInputTable.Clear();

			return dtmList;
		}

		/// <summary>
		/// Browse the specified surfaces of the landxml file, 
		/// and return the array of imported DTMs
		/// </summary>
		/// <param name="fileName">landxml file name</param>
		/// <param name="surfaceNames">landxml surface name (array of)</param>
		internal static DTM.DTM[] BrowseSurfaces(string fileName, string[] surfaceNames)
		{
			m_DtmInputTable = new ArrayList(0);
			m_requiredSurfaces = new ArrayList();
			// m_surfaceList is reset here so that ListSurfaces returns only the names from this
			// file.
			m_surfaceList = new ArrayList();
			// With null names the required list stays empty, so the import handler rejects every
			// surface. ListSurfaces depends on this.
			if (surfaceNames != null)
				foreach(string name in surfaceNames)
					m_requiredSurfaces.Add( name );

			USurfaceBrowsing fct = new USurfaceBrowsing(surfaceHandler);
			USurfaceBrowsingImport impFct = new USurfaceBrowsingImport(surfaceImportHandler);

			Int32 errorId;
			// For each surface the native side asks surfaceImportHandler first, and surfaceHandler
			// receives only the accepted ones.
			Int32 HResult = do_browseSurfacesImport(fileName, fct, impFct, out errorId);
			try
			{
				Application.CheckHRESULT(HResult);

			}
			catch (System.Exception)
			{
				switch (errorId) {
					case 1:	//DOM version failure
						throw new InvalidOperationException("MS XML 4.0 is not installed");
					case 2:	//file load failure
						throw new InvalidOperationException("Unable to load the file:"+fileName);
					case 4: //add surface failure
						throw new InvalidOperationException("Add feature failed");
					default:
						throw new InvalidOperationException("Error in native dll");
				}
			}

			Bentley.Civil.DTM.DTM[] dtmList = new Bentley.Civil.DTM.DTM[m_DtmInputTable.Count];
			m_DtmInputTable.CopyTo(dtmList);

			m_DtmInputTable.Clear();

			return dtmList;
		}

		/// <summary>
		/// Returns an array containing all names of surfaces stored within LandXml file
		/// </summary>
		/// <param name="fileName">LandXml File Name</param>
		internal static string[] ListSurfaces(string fileName)
		{
			// browse surfaces
			BrowseSurfaces(fileName,null);

			// The names were gathered by the import handler during the browse above, including
			// every rejected surface.
			return (string[])m_surfaceList.ToArray(typeof(string));
		}

		/// <summary>
		/// Call back function invoked for each surface of a landxml file,
		/// </summary>
		/// <param name="pDtm"></param>
		/// <param name="surfaceName"></param>
		private static int surfaceHandler(IntPtr pDtm, string surfaceName)
		{
			// The native pointer is wrapped through DTM.FromHandle.
			DTM.DTM dtmInput = BuildFromPointer(pDtm);
			m_DtmInputTable.Add(dtmInput);
			return 0;
		}

		/// <summary>
		/// Call back function invoked for each surface of a landxml file,
		/// </summary>
		/// <param name="surfaceName"></param>
		private static bool surfaceImportHandler(string surfaceName)
		{
			
			// The name is recorded before the filter is applied, so the list holds every surface
			// in the file, whether imported or not.
			m_surfaceList.Add(surfaceName);
			if (m_requiredSurfaces != null)
				foreach(string name in m_requiredSurfaces)
					if (surfaceName == name)
						return true;

			return false;
		}

		/// <summary>
		/// Build an object from a pointer returned from the DLL
		/// </summary>
		/// <param name="pDtm"></param>
		private static DTM.DTM BuildFromPointer(IntPtr pDtm)
		{
			return DTM.DTM.FromHandle(pDtm);
		}

		//old unimplemented function ==========================================
		//old unimplemented function ==========================================

		/// <summary>
		/// Export into dats
		/// </summary>
		/// <param name="fileName"></param>
		internal static String[] ExportSurfacesToDat(string fileName, string pathName)
		{
			// The path is kept in a static field for the per-surface handler, which does not read
			// it.
			m_FileTable = new ArrayList(0);
			USurfaceBrowsing fct = new USurfaceBrowsing(surfaceHandlerDat);
			m_PathName = pathName;

			Int32 errorId;
			Int32 HResult = do_browseSurfaces(fileName, fct, out errorId);
			try
			{
				Application.CheckHRESULT(HResult);
			}
			catch (System.Exception)
			{
				// Every failure in the dat export gives this one message, whatever errorId holds.
				throw new InvalidOperationException("Error in dll");
			}
			// The dat handler adds nothing to m_FileTable, so this array is always empty.
			String[] fileList = new String[m_FileTable.Count];
			m_FileTable.CopyTo(fileList);
			m_FileTable.Clear();

			return fileList;

		}

		/// <summary>
		/// Export into tins
		/// </summary>
		/// <param name="fileName"></param>
		internal static String[] ExportSurfacesToTin(string fileName, string pathName)
		{
			m_FileTable = new ArrayList(0);
			USurfaceBrowsing fct = new USurfaceBrowsing(surfaceHandlerTin);
			m_PathName = pathName;

			Int32 errorId;
			Int32 HResult = do_browseSurfaces(fileName, fct, out errorId);
			try
			{
				Application.CheckHRESULT(HResult);
			}
			catch (System.Exception)
			{
				switch (errorId) {
					case 1:	//DOM version failure
						throw new InvalidOperationException("MS XML 4.0 is not installed");
					case 2:	//file load failure
						throw new InvalidOperationException("Unable to load the file:"+fileName);
					default:
						throw new InvalidOperationException("Error in native dll");
				}
			}
			// surfaceHandlerTin adds nothing to m_FileTable, so this array is always empty.
			String[] fileList = new String[m_FileTable.Count];
			m_FileTable.CopyTo(fileList);
			m_FileTable.Clear();

			return fileList;
		}
		/// <summary>
		/// Call back function invoked for each surface of a landxml file
		/// during the tin export; writes nothing
		/// </summary>
		/// <param name="pDtmInput"></param>
		/// <param name="surfaceName"></param>
		private static int surfaceHandlerTin(
			IntPtr 		pDtmInput, 
			[MarshalAs(UnmanagedType.LPWStr)]
			string		surfaceName)
		{

			return 0;
		}

		/// <summary>
		/// Call back function invoked for each surface of a landxml file
		/// during the dat export; writes nothing
		/// </summary>
		/// <param name="pDtmInput"></param>
		/// <param name="surfaceName"></param>
		private static int surfaceHandlerDat(
			IntPtr 		pDtmInput, 
			[MarshalAs(UnmanagedType.LPWStr)]
			string		surfaceName)
		{	
			return 0;
		}
	}
}
