/*
 * Wraps an ActiveX reporting component behind one shared instance, so that ArcGIS toolbar commands
 * can open its dialogs for boreholes and projects on the map. Every report or detail command first
 * calls MarkFeature with a fixed GUID. It then sends ExecuteDialog a "<<…>>"-tokenized parameter
 * string built by ExecuteDialogIndirect from a database, a project list, a report type and a
 * borehole list or packed buffer. GetDatabase reads shared static state: for an enterprise
 * database it builds an ODBC connection string from the map layer's name, and otherwise it joins
 * GPJList. Fence reports run two dialogs in order, and the baseline text returned by the first
 * becomes input to the second.
 */
using System;
using System.Windows.Forms;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.SystemUI;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.LocationUI;
using ESRI.ArcGIS.DataSourcesOleDB;
using gINTX;



namespace belleLiaArcGISToolbar
{
	
	// ReSharper disable once InconsistentNaming
	public partial class belleLia
	{
		public static string ModelType = "";

		/// <summary>
		/// Newline-separated project list that GetDatabase uses when no enterprise database is in
		/// use; each CRLF becomes a comma, so "A.gpj\r\nB.gpj" is sent as "A.gpj,B.gpj".
		/// </summary>
		public static string GPJList = "";
						
		// ReSharper disable once InconsistentNaming
		public static string CoordTable = "";
		
		// ReSharper disable once InconsistentNaming
		public static string EastField = "";
		
		// ReSharper disable once InconsistentNaming
		public static string NorthField = "";

		/// <summary>
		/// Returned unchanged by GetAccessDatabasePath.
		/// </summary>
		public static string GeoDatabasePath = "";

		public static bool isEnterpriseDatabase = false;

		/// <summary>
		/// Static holders for enterprise connection settings. PromptUserForEnterpriseDBFnB declares
		/// ref parameters with these same names, and those parameters hide the fields, so that
		/// method reads and writes only its caller's variables.
		/// </summary>
		public static string sEntServer = ""; 
	    
		// ReSharper disable once InconsistentNaming
		public static string sEntDatabase = "";
	    public static string sEntAuthenticationType = "";
	    public static string sEntUserName = "";
	    public static string sEntPassword = ""; 
	    public static string sEntProviderType = "";
	    public static string sEntConnStr = "";
	    public static string sOLEDBConnStr = "";

        /// <summary>
        /// Shared instance handed out by Instance(); the constructor also assigns it.
        /// </summary>
        private static belleLia m_Instance = null;
        

        /// <summary>
        /// Parent window handle passed to the component's prompts; it stays IntPtr.Zero until
        /// SetParentWindowLong is called.
        /// </summary>
        private static IntPtr m_ParentWnd;
        private gINTX.clsBelleliaActiveX m_belleLia;

        /// <summary>
        /// Creates the instance lazily on first call. Because the constructor also stores itself
        /// here, any later direct "new belleLia()" replaces the instance that Instance() returns.
        /// </summary>
        public static belleLia Instance()
        {
            if (m_Instance == null)
                m_Instance = new belleLia();
            return m_Instance;
        }

        protected string m_sAppPath = System.Reflection.Assembly.GetExecutingAssembly().Location;
        protected string sAppVersion = "10.03.00.09";
        protected string m_sProgramInfo = "belleLia Toolbar for ArcGIS";
        protected string m_sCopyright = "";

        /// <summary>
        /// Each construction creates a fresh component object in m_belleLia; every dialog, prompt
        /// and MarkFeature call of this instance goes through that object.
        /// </summary>
        public belleLia()
        {                       
	        m_belleLia = (gINTX.clsBelleliaActiveX)Activator.CreateInstance(typeof(gINTX.clsBelleliaActiveX)); // CLSID 64E1882E-90DA-4E8D-AB46-F6679582E535: no COM here
	        m_Instance = this;
        }
        		

        private static IMxDocument _document = null;

        // ReSharper disable once InconsistentNaming
        private static IActiveView _activeView = null;

        /// <summary>
        /// The UTF-8 bytes of these two strings are the RC2 key and IV for both EncryptString and
        /// DecryptString. Changing either one means text encrypted earlier no longer decrypts to
        /// the original.
        /// </summary>
        private static string sEncryptionKey = "ENC-KEY0";
		private static string sEncryptionIV = "ENC-IV00";	

		/// <summary>
		/// encrypt open string with fixed encryption key and encryption iv
		/// </summary>
		/// <param name="openText">string to encrypt in clear text</param>
		/// <returns>string encrypted or null on error</returns>
		// ReSharper disable once InconsistentNaming
		public static string EncryptString( string openText) 
		{
			// Null and empty input bypass encryption, so "" round-trips as "" through
			// DecryptString.
			if(openText == null) {
				return null;
			}

			if (openText == "") {
				return "";
			}

			try {
				var utf8 = new System.Text.UTF8Encoding();
				var cryptoProvider = new System.Security.Cryptography.RC2CryptoServiceProvider();

				// Key and IV are taken as UTF-8, but the plaintext below is encoded as UTF-16
				// (Encoding.Unicode); DecryptString uses the same pairing.
				var cryptoTransform = cryptoProvider.CreateEncryptor(utf8.GetBytes(sEncryptionKey), utf8.GetBytes(sEncryptionIV));

				//encrypt into memory stream
				using (var memoryStream = new System.IO.MemoryStream()) {


					//encrypt using crypto stream, pipes through to memory stream
					using (var cryptoStream = new System.Security.Cryptography.CryptoStream(memoryStream, cryptoTransform, System.Security.Cryptography.CryptoStreamMode.Write)) {


						//source clear text to stream
						var plaintextBytes = System.Text.Encoding.Unicode.GetBytes(openText);

						cryptoStream.Write(plaintextBytes, 0, plaintextBytes.Length);
						// Writes the padded final block into the memory stream; without it,
						// ToArray would miss the last block and decryption would fail.
						cryptoStream.FlushFinalBlock();

						// assemble encrypted bytes into string
						var cipherBytes = memoryStream.ToArray();
						return System.Convert.ToBase64String(cipherBytes);
					}
				}
			} catch {
				// Any failure, such as a provider or key-size error, yields null instead of an
				// exception.
				return null;
			}

		}

		/// <summary>
		/// Decrypts string with fixed key and fixed encryption iv
		/// </summary>
		/// <param name="encryptedText">string to decrypt</param>
		/// <returns>string decrypted in cleartext or null on error</returns>
		// ReSharper disable once InconsistentNaming
		public static string DecryptString( string encryptedText) 
		{
			// Mirrors EncryptString: null stays null and "" stays "" without any Base64 or cipher
			// work.
			if (encryptedText == null) {
				return null;
			}

			if (encryptedText == "") {
				return "";
			}

			try {
				var utf8 = new System.Text.UTF8Encoding();

				var cryptoProvider = new System.Security.Cryptography.RC2CryptoServiceProvider();

				var cryptoTransform = cryptoProvider.CreateDecryptor(utf8.GetBytes(sEncryptionKey), utf8.GetBytes(sEncryptionIV));
			
				//decrypt from memory stream
				using (var memoryStream = new System.IO.MemoryStream(System.Convert.FromBase64String(encryptedText))) {

					//decrypt with crypto stream, pipes through to memory stream
					using (var cryptoStream = new System.Security.Cryptography.CryptoStream(memoryStream, cryptoTransform, System.Security.Cryptography.CryptoStreamMode.Read)) {

						var decodedText = new System.Collections.Generic.List<byte>();
						// Reads the decrypted bytes one at a time until ReadByte reports end of
						// stream with -1; padding is removed by the crypto stream, and a padding
						// error also ends in the catch.
						while (true) {
							var readByte = cryptoStream.ReadByte();
							if (readByte != -1)
								decodedText.Add(System.Convert.ToByte(readByte));
							else
								break;
						}

						// Decodes as UTF-16 to match the Encoding.Unicode bytes that EncryptString
						// encrypted.
						return System.Text.Encoding.Unicode.GetString(decodedText.ToArray());
					}
				}

			} catch {
				return null;
			}
		}

		/// <summary>
		/// Forwards to the component and passes the stored parent window as an int handle; the ref
		/// arguments come back with whatever the component sets.
		/// </summary>
		public bool PromptUserForEnterpriseDBFnB(ref string sEntServer, ref string sEntDatabase, ref string sEntAuthenticationType, ref string sEntUserName, ref string sEntPassword, ref string sEntProviderType, ref string sEntConnStr)
        {
            return m_belleLia.PromptUserForEnterpriseDBFnB(m_ParentWnd.ToInt32(), ref sEntServer, ref sEntDatabase, ref sEntAuthenticationType, ref sEntUserName, ref sEntPassword, ref sEntProviderType, ref sEntConnStr);
        }

        // ReSharper disable once InconsistentNaming
        public void AboutArcGISToolbar()
        {
            m_belleLia.AboutArcGISToolbar(m_sAppPath, sAppVersion, m_sProgramInfo, m_sCopyright);
        }

        // ReSharper disable once InconsistentNaming
	    public bool SelectProjectsFnB(ref string gsGPJList, ref string gsCoordTable, ref string gsEastField, ref string gsNorthField)
	    {
	       // Pass-through; the four ref strings return the component's project list, coordinate
	       // table and east/north field names.
	       return m_belleLia.SelectProjectsFnB(ref gsGPJList, ref gsCoordTable, ref gsEastField, ref gsNorthField);
	    }

		// ReSharper disable once InconsistentNaming
	    public string IntegrateProjectsGeoDataFnS(ref string gsGPJList, string gsCoordTable, string gsEastField, string gsNorthField)
	    {
	       return m_belleLia.IntegrateProjectsGeoDataFnS(ref gsGPJList, gsCoordTable, gsEastField, gsNorthField);
	    }
	
	    /// <summary>
	    /// An exception from the component's getter is swallowed and reported as an empty string.
	    /// </summary>
	    public string Library
	    {
	        get
	        {
	            try
	            {
	                return m_belleLia.Library;
	            }
	            catch (Exception)
	            {
	                return "";
	            }
	        }
	
	    }

	    /// <summary>
	    /// Runs component dialog 105 with an empty ref parameter and returns the text the dialog
	    /// wrote back into it.
	    /// </summary>
	    public string PromptForLibrary()
	    {
	        var parameter = "";
	        m_belleLia.ExecuteDialog(105, ref parameter);
	        return parameter;
	    }


        #region Properties
        public static IntPtr ParentWnd
        {
            get { return m_ParentWnd; }
        }

        /// <summary>
        /// Stores an integer window handle for later use by PromptUserForEnterpriseDBFnB.
        /// </summary>
        public static void SetParentWindowLong(int value)
        {
            m_ParentWnd = new IntPtr(value);
        }

        public static IActiveView ActiveView
        {
            set { _activeView = value; }
            get { return _activeView; }
        }

        public static IMxDocument MxDocument
        {
            set { _document = value; }
            get { return _document; }
        }
        #endregion
        
        #region Private Methods

        private static string MakeDataClipField(string source)
        {
            return EncodeLength(source.Length) + source;
        }

        /// <summary>
        /// Turns a baseline into NUL-separated text: each "|" becomes two NULs and each "," one
        /// NUL, so "1,2|3,4" becomes "1\02\0\03\04". The fence methods reverse this after the round
        /// trip.
        /// </summary>
        private static  string EncodeBaseline(string baseline)
        {
            var result = baseline;
	        result = result.Replace("|", "\0\0");
            result = result.Replace(",", "\0");
            return result;
        }

        /// <summary>
        /// Encodes a length as little-endian byte values cast to chars: two chars up to 65534,
        /// otherwise a 0xFF 0xFF marker followed by four bytes.
        /// </summary>
        private static string EncodeLength(int length)
        {
            var result = "";
            int loop;
			int start = 0;
            var lengthBytes = new byte[6];
            short i = 0;
            
            // 65535 itself takes the long form, because its two-byte form would equal the 0xFF
            // 0xFF marker. For example, 70000 gives FF FF 70 11 01 00.
            if (length > 65534)
            {
                lengthBytes[0] = 255;
                lengthBytes[1] = 255;
                start = 2;
                loop = 6;
            }
            else
            {
                start = 0;
                loop = 2;
            }
                                
            // Shifts out successive bytes from the chosen start slot; in the short case all six
            // slots are filled, but only the first two are emitted below. For example, 300 gives
            // 2C 01.
            for (var j = start; j < lengthBytes.Length && i >= 0; j++, i++)
            {
                lengthBytes[j] = (byte) (length >> (i*8));
            }

            start = 0;
            // Emits loop chars (2 or 6), each with a value from 0 to 255.
            for (; start < loop; start++)
            {
                result += (char)lengthBytes[start];
            }
                
            return result;
        }

        /// <summary>
        /// Wraps non-empty text as "&lt;&lt;trimmed&gt;&gt;". Empty text, or text already starting
        /// with "&lt;&lt;", yields "" and so drops out of the parameter string. Trimming happens
        /// after the length check, so "  " becomes "&lt;&lt;&gt;&gt;".
        /// </summary>
        private string TokenizeParameter( string psData) {
            // Puts << and >> around the string
            if (psData.Length > 0 && !psData.StartsWith("<<"))
            {
                return  "<<" + psData.Trim() + ">>";
            }
            return "";
        }

        /// <summary>
        /// Takes connection details from the map layer's name. A name with ':' selects Windows
        /// authentication, and a name with ';' selects user/password. Element 0 of the split is
        /// ignored, and elements 1 and 2 fill server and database. For example, "x:srv1:db1" gives
        /// Server=srv1;Database=db1.
        /// </summary>
        public string GetEnterpriseConnectionString()
        {
			string datasetName = ArcGISUtilities.GetBELLELIAGeoFeatureLayer().Name;
            string[] connPropArray = null;
            string connString = "";

            // If the name has neither ':' nor ';', connPropArray stays null and the method returns
            // "".
            if (datasetName.Contains(":"))
            {
                //using windows authentication
                connString = "Driver={SQL Server};Server=<<SERVER>>;Database=<<DATABASE>>;Integrated Security=SSPI;";
                connPropArray = datasetName.Split(new Char[] { ':' });
            }
            else if (datasetName.Contains(";"))
            {
                //using username-password authentication
                connString = "Driver={SQL Server};Server=<<SERVER>>;Database=<<DATABASE>>;UID=<<USERID>>;PWD=<<PASSWORD>>;";
                connPropArray = datasetName.Split(new Char[] { ';' });
            }

            if (connPropArray != null)
            {
                connString = connString.Replace("<<SERVER>>", connPropArray[1]);
                connString = connString.Replace("<<DATABASE>>", connPropArray[2]);

                if (datasetName.Contains(";"))
                {
                    connString = connString.Replace("<<USERID>>", connPropArray[3]);
                    // Element 3 is the user ID and element 4 the encrypted password. If
                    // DecryptString returns null, String.Replace removes the placeholder, leaving
                    // PWD= empty.
                    connString = connString.Replace("<<PASSWORD>>", DecryptString(connPropArray[4]));
                }
            }

            return connString;
        }

        private string GetAccessDatabasePath()
        {
            return GeoDatabasePath;
        }

        /// <summary>
        /// Produces the database argument for every dialog: an enterprise connection string, or
        /// GPJList with CRLFs turned into commas.
        /// </summary>
        private string GetDatabase()
        {
            if (ArcGISUtilities.IsBelleliaEnterpriseDatabase())
                return GetEnterpriseConnectionString();
            return GPJList.Replace("\r\n", ",");
        }

        /// <summary>
        /// Builds
        /// "&lt;&lt;GIS&gt;&gt;&lt;&lt;database&gt;&gt;&lt;&lt;projects&gt;&gt;&lt;&lt;type&gt;&gt;&lt;&lt;buffer&gt;&gt;".
        /// An empty argument contributes nothing, so the tokens after it move up a position.
        /// </summary>
        private string ExecuteDialogIndirect(short DialogID, string sDatabase, string sProjectList, string sReportType, string sBuffer) 
		{
			var sParameter = "";
            sParameter += TokenizeParameter("GIS");
            sParameter += TokenizeParameter(sDatabase);
            sParameter += TokenizeParameter(sProjectList);
            sParameter += TokenizeParameter(sReportType);
            sParameter += TokenizeParameter(sBuffer);
            // The parameter is passed by ref, so the returned string is whatever the dialog left
            // in it; the fence methods rely on this value.
            m_belleLia.ExecuteDialog(DialogID, ref sParameter);
            return sParameter;
        }
               

        /// <summary>
        /// Report commands share one shape: the All variants send every project and borehole, and
        /// the Selected variants send only the map selection.
        /// </summary>
        public void OutputBoreholeLog_AllBoreholes()
        {
            MarkFeature("{739E0171-B6E0-445a-874D-616DCF9DE4F4}");
            ExecuteDialogIndirect(280, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "Log", ArcGISUtilities.GetAllBoreholesList());
        }
        public void OutputBoreholeLog_SelectedBoreholes()
        {
            MarkFeature("{815E7E33-804D-496f-BB74-1ECACF4B795D}");
            ExecuteDialogIndirect(280, GetDatabase(), ArcGISUtilities.GetSelectedProjectList(), "Log", ArcGISUtilities.GetSelectedBoreholesList());

        }
        /// <summary>
        /// The Current variants send the full project list plus one "project|borehole" pair, e.g.
        /// "P1|BH-3".
        /// </summary>
        public void OutputBoreholeLog_CurrentBorehole()
        {
            MarkFeature("{7F5927E5-1FD8-401f-A8F0-E186C854593E}");
            ExecuteDialogIndirect(280, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "Log", ArcGISUtilities.GetCurrentProjectName() + '|' + ArcGISUtilities.GetCurrentBorehole());
        }

        /// <summary>
        /// Text tables use dialog 94 with report type "TextTbl"; apart from that, these follow the
        /// log commands exactly.
        /// </summary>
        public void OutputTextTables_AllBoreholes()
        {
            MarkFeature("{A058D2ED-71FF-43ba-98FB-E51360BDE603}");
            ExecuteDialogIndirect(94, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "TextTbl", ArcGISUtilities.GetAllBoreholesList());
        }
        public void OutputTextTables_SelectedBoreholes()
        {
            MarkFeature("{1442397F-F035-4630-B08A-15DBD1447318}");
            ExecuteDialogIndirect(94, GetDatabase(), ArcGISUtilities.GetSelectedProjectList(), "TextTbl", ArcGISUtilities.GetSelectedBoreholesList());

        }
        public void OutputTextTables_CurrentBorehole()
        {
            MarkFeature("{2CAF65D2-15F0-4659-81B9-227AF1F89FC0}");
            ExecuteDialogIndirect(94, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "TextTbl", ArcGISUtilities.GetCurrentProjectName() + '|' + ArcGISUtilities.GetCurrentBorehole());
        }

        /// <summary>
        /// Text documents use dialog 154 with report type "TextDoc".
        /// </summary>
        public void OutputTextDocs_AllBoreholes()
        {
            MarkFeature("{97B6CF93-5D73-4484-B173-791CD10138C5}");
            ExecuteDialogIndirect(154, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "TextDoc", ArcGISUtilities.GetAllBoreholesList());
        }
        public void OutputTextDocs_SelectedBoreholes()
        {
            MarkFeature("{BE9820EF-F7E9-4ddf-913B-928AD0C8CD6C}");
            ExecuteDialogIndirect(154, GetDatabase(), ArcGISUtilities.GetSelectedProjectList(), "TextDoc", ArcGISUtilities.GetSelectedBoreholesList());

        }
        public void OutputTextDocs_CurrentBorehole()
        {
            MarkFeature("{F75AA7B5-F64B-4f8d-A196-6F843E75A5D5}");
            ExecuteDialogIndirect(154, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "TextDoc", ArcGISUtilities.GetCurrentProjectName() + '|' + ArcGISUtilities.GetCurrentBorehole());
        }

        /// <summary>
        /// Site map, histogram, graph, graphic text and graphic table reports all use dialog 93 and
        /// differ only in the report-type token.
        /// </summary>
        public void OutputSiteMap_AllBoreholes()
        {
            MarkFeature("{168A01F4-9F27-45a6-BA3B-6F642D650C85}");
            ExecuteDialogIndirect(93, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "SiteMapReport", ArcGISUtilities.GetAllBoreholesList());
        }
        public void OutputSiteMap_SelectedBoreholes()
        {
            MarkFeature("{3685153F-D28A-4f1f-9D7D-D56C6A08C59B}");
            ExecuteDialogIndirect(93, GetDatabase(), ArcGISUtilities.GetSelectedProjectList(), "SiteMapReport", ArcGISUtilities.GetSelectedBoreholesList());

        }
        public void OutputSiteMap_CurrentBorehole()
        {
            MarkFeature("{CF908023-48CA-4dfa-837E-20B932C78F65}");
            ExecuteDialogIndirect(93, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "SiteMapReport", ArcGISUtilities.GetCurrentProjectName() + '|' + ArcGISUtilities.GetCurrentBorehole());
        }

        public void OutputHistogram_AllBoreholes()
        {
            MarkFeature("{815B349C-1ABB-4a39-B654-29B1014022FB}");
            ExecuteDialogIndirect(93, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "Hist", ArcGISUtilities.GetAllBoreholesList());
        }
        public void OutputHistogram_SelectedBoreholes()
        {
            MarkFeature("{3244A323-00CE-4a9f-8B76-ABA0C2FA5AA6}");
            ExecuteDialogIndirect(93, GetDatabase(), ArcGISUtilities.GetSelectedProjectList(), "Hist", ArcGISUtilities.GetSelectedBoreholesList());

        }
        public void OutputHistogram_CurrentBorehole()
        {
            MarkFeature("{D0519FC2-91E6-438f-9BA3-2D10FF242A58}");
            ExecuteDialogIndirect(93, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "Hist", ArcGISUtilities.GetCurrentProjectName() + '|' + ArcGISUtilities.GetCurrentBorehole());
        }

        public void OutputGraphs_AllBoreholes()
        {
            MarkFeature("{8C5449A9-31D1-4059-A4B4-0612E6F865CA}");
            ExecuteDialogIndirect(93, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "Graph", ArcGISUtilities.GetAllBoreholesList());
        }

        public void OutputGraphs_SelectedBoreholes()
        {
            MarkFeature("{81E38E7A-200C-4192-82A8-FB2968E78F9D}");
            ExecuteDialogIndirect(93, GetDatabase(), ArcGISUtilities.GetSelectedProjectList(), "Graph", ArcGISUtilities.GetSelectedBoreholesList());
        }

        public void OutputGraphs_CurrentBorehole()
        {
            MarkFeature("{1427E87F-F072-4be5-89B8-860491664547}");
            ExecuteDialogIndirect(93, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "Graph", ArcGISUtilities.GetCurrentProjectName() + '|' + ArcGISUtilities.GetCurrentBorehole());
        }

        public void OutputGraphicTextDocs_AllBoreholes()
        {
            MarkFeature("{590B3E81-7113-4829-A88B-EF24166266F1}");
            ExecuteDialogIndirect(93, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "GrfcText", ArcGISUtilities.GetAllBoreholesList());
        }

        public void OutputGraphicTextDocs_SelectedBoreholes()
        {
            MarkFeature("{73E24A61-2AED-45cb-8B81-6ED3F7C5F534}");
            ExecuteDialogIndirect(93, GetDatabase(), ArcGISUtilities.GetSelectedProjectList(), "GrfcText", ArcGISUtilities.GetSelectedBoreholesList());
        }

        public void OutputGraphicTextDocs_CurrentBorehole()
        {
            MarkFeature("{12962213-F664-4c67-A81B-DD1E54D6DC9A}");
            ExecuteDialogIndirect(93, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "GrfcText", ArcGISUtilities.GetCurrentProjectName() + '|' + ArcGISUtilities.GetCurrentBorehole());
        }

        public void OutputGraphicTable_AllBoreholes()
        {
            MarkFeature("{91C9846E-EDD1-42a5-8FD1-62E2BDA2C3C0}");
            ExecuteDialogIndirect(93, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "GrfcTbl", ArcGISUtilities.GetAllBoreholesList());
        }

        public void OutputGraphicTable_SelectedBoreholes()
        {
            MarkFeature("{1083C5CF-E6BE-4872-AEF0-5733BE00C899}");
            ExecuteDialogIndirect(93, GetDatabase(), ArcGISUtilities.GetSelectedProjectList(), "GrfcTbl", ArcGISUtilities.GetSelectedBoreholesList());
        }

        public void OutputGraphicTable_CurrentBorehole()
        {
            MarkFeature("{591B0552-4F7A-487f-8305-FF05E245786F}");
            ExecuteDialogIndirect(93, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "GrfcTbl", ArcGISUtilities.GetCurrentProjectName() + '|' + ArcGISUtilities.GetCurrentBorehole());
        }

        /// <summary>
        /// Packs length-prefixed fields: the database, "POINT", the current borehole, and for an
        /// enterprise database the project ID and name. The packed buffer becomes the last token of
        /// dialog 281.
        /// </summary>
        public void BoreholeDetails()
        {
            var sBuffer = "";
            MarkFeature("{D7E14DE9-6266-46b2-93AB-35CCF91AE884}");

            sBuffer += MakeDataClipField(GetDatabase());
            sBuffer += MakeDataClipField("POINT");
            sBuffer += MakeDataClipField(ArcGISUtilities.GetCurrentBorehole());

            if (ArcGISUtilities.IsBelleliaEnterpriseDatabase())
            {
                sBuffer += MakeDataClipField(ArcGISUtilities.GetEnterpriseProjectId().ToString());
                sBuffer += MakeDataClipField(ArcGISUtilities.GetCurrentProjectName());
            }

            // GetDatabase is evaluated again here, once for the packed buffer and once for the
            // database token.
            ExecuteDialogIndirect(281, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "BH Details", sBuffer);
        }

        public void BoreholeDetailsAnyTable()
        {
            var sBuffer = "";
            MarkFeature("{D67D3CB8-0879-4fdd-BBBE-CC6C180E61A0}");

            sBuffer += MakeDataClipField(GetDatabase());
            sBuffer += MakeDataClipField("POINT");
            sBuffer += MakeDataClipField(ArcGISUtilities.GetCurrentBorehole());
            // The current borehole is appended twice, so this buffer has one more field than in
            // BoreholeDetails before the optional enterprise fields.
            sBuffer += MakeDataClipField(ArcGISUtilities.GetCurrentBorehole());

            if (ArcGISUtilities.IsBelleliaEnterpriseDatabase())
            {
                sBuffer += MakeDataClipField(ArcGISUtilities.GetEnterpriseProjectId().ToString());
                sBuffer += MakeDataClipField(ArcGISUtilities.GetCurrentProjectName());
            }

            ExecuteDialogIndirect(287, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "Project Table", sBuffer);
        }
        
        public void ProjectDetails()
        {
            var sBuffer = "";
            MarkFeature("{B606A27B-FAE4-4a65-A884-F7CCD2D218C2}");

            sBuffer += MakeDataClipField(GetDatabase());


            // "PROJECT" replaces "POINT", and no borehole field is added, so dialog 281 receives
            // project-level fields only.
            sBuffer += MakeDataClipField("PROJECT");
            if (ArcGISUtilities.IsBelleliaEnterpriseDatabase())
            {
                sBuffer += MakeDataClipField(ArcGISUtilities.GetEnterpriseProjectId().ToString());
                sBuffer += MakeDataClipField(ArcGISUtilities.GetCurrentProjectName());
            }

            ExecuteDialogIndirect(281, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "PROJECT DETAILS", sBuffer);
        }

        /// <summary>
        /// Same field layout as BoreholeDetails, sent to dialog 440.
        /// </summary>
        public void BoreholeAssociatedFiles()
        {
            var sBuffer = "";
            MarkFeature("{417BA011-5440-4298-9790-B2E637247C0D}");
            sBuffer += MakeDataClipField(GetDatabase());
            sBuffer += MakeDataClipField("POINT");
            sBuffer += MakeDataClipField(ArcGISUtilities.GetCurrentBorehole());

            if (ArcGISUtilities.IsBelleliaEnterpriseDatabase())
            {
                sBuffer += MakeDataClipField(ArcGISUtilities.GetEnterpriseProjectId().ToString());
                sBuffer += MakeDataClipField(ArcGISUtilities.GetCurrentProjectName());
            }

            ExecuteDialogIndirect(440, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "BH Assoc Files", sBuffer);
        }

        public void Queries()
        {
            MarkFeature("{7FB58CDE-3CDD-47df-A544-6CE1988D84F5}");
            
			// Reset first so a value left by an earlier call does not persist; it is then set to
			// true only for an enterprise database, before the dialog opens.
			SpatialQueryActivate = false;


            if (ArcGISUtilities.IsBelleliaEnterpriseDatabase())
            {
                SpatialQueryActivate = true; 
            }
            
            ExecuteDialogIndirect(255, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "Queries", ArcGISUtilities.GetAllBoreholesList());
        }

        /// <summary>
        /// Runs dialog 160 with the current baseline, then feeds the returned baseline text to
        /// fence dialog 286. If the first dialog throws, a message box is shown and the fence
        /// dialog is skipped.
        /// </summary>
        public void OutputFence_AllBoreholes()
        {
            var sBuffer = "";
            MarkFeature("{14287747-4DEC-4fe0-A12D-9ED16C8C31FE}");
            try
            {
                sBuffer = ExecuteDialogIndirect(160, GetDatabase(), ArcGISUtilities.GetSelectedProjectList(), "NONE", MakeDataClipField(EncodeBaseline(BaselineLayerMenu.GetCurrentBaseline())));
            }
            catch (Exception exception)
            {
                MessageBox.Show(exception.Message, "Unable to output fence report...", MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }
            
            // If dialog 160 leaves the parameter empty, the locally encoded current baseline is
            // used instead.
            if (sBuffer.CompareTo("") == 0)
            {
                sBuffer = MakeDataClipField(EncodeBaseline(BaselineLayerMenu.GetCurrentBaseline()));
            }
                
            // Drops a two-character length prefix and rebuilds the rows. For "1,2|3,4",
            // "1\02\0\03\04" becomes "1|2||3|4", then "1|2\r3|4", then "1|2\r3|4|\r".
            sBuffer = sBuffer.Substring(2);
            sBuffer = sBuffer.Replace('\0', '|');
            sBuffer = sBuffer.Replace("||", "\r");
            sBuffer = sBuffer + '|' + '\r';
            
            // The borehole list and the rebuilt baseline are joined by a tab into the last token.
            ExecuteDialogIndirect(286, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "Fence", ArcGISUtilities.GetAllBoreholesList() + '\t' + sBuffer);
        }

        public void OutputFence_SelectedBoreholes()
        {
            var sBuffer = "";
            MarkFeature("{A1572802-3F7C-4193-B902-F9A9746D0CC8}");
            try
            {
                // The first dialog receives the selected project list here, as in the other two
                // fence variants.
                sBuffer = ExecuteDialogIndirect(160, GetDatabase(), ArcGISUtilities.GetSelectedProjectList(), "NONE", MakeDataClipField(EncodeBaseline(BaselineLayerMenu.GetCurrentBaseline())));
            }
            catch (Exception exception)
            {
                MessageBox.Show(exception.Message, "Unable to output fence report...", MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }
            
            if (sBuffer.CompareTo("") == 0)
            {
                sBuffer = MakeDataClipField(EncodeBaseline(BaselineLayerMenu.GetCurrentBaseline()));
            }

            sBuffer = sBuffer.Substring(2);
            sBuffer = sBuffer.Replace('\0', '|');
            sBuffer = sBuffer.Replace("||", "\r");
            sBuffer = sBuffer + '|' + '\r';
            
            // Unlike the All variant, the second dialog also receives the selected project and
            // borehole lists.
            ExecuteDialogIndirect(286, GetDatabase(), ArcGISUtilities.GetSelectedProjectList(), "Fence", ArcGISUtilities.GetSelectedBoreholesList() + '\t' + sBuffer);
        }

        public void OutputFence_CurrentBorehole()
        {
            var sBuffer = "";
            MarkFeature("{4C14608D-3FB4-4060-85BD-14FF61E2B135}");
            try
            {
                sBuffer = ExecuteDialogIndirect(160, GetDatabase(), ArcGISUtilities.GetSelectedProjectList(), "NONE", MakeDataClipField(EncodeBaseline(BaselineLayerMenu.GetCurrentBaseline())));
            }
            catch (Exception exception)
            {
                MessageBox.Show(exception.Message, "Unable to output fence report...", MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }
            
            if (sBuffer.CompareTo("") == 0)
            {
                sBuffer = MakeDataClipField(EncodeBaseline(BaselineLayerMenu.GetCurrentBaseline()));
            }
                
            sBuffer = sBuffer.Substring(2);
            sBuffer = sBuffer.Replace('\0', '|');
            sBuffer = sBuffer.Replace("||", "\r");
            sBuffer = sBuffer + '|' + '\r';

            // Sends the "project|borehole" pair for the current borehole, followed by a tab and
            // the baseline text.
            ExecuteDialogIndirect(286, GetDatabase(), ArcGISUtilities.GetAllProjectList(), "Fence", ArcGISUtilities.GetCurrentProjectName() + '|' + ArcGISUtilities.GetCurrentBorehole() + '\t' + sBuffer);
        }

        /// <summary>
        /// Forwards the GUID to the component. A failure shows a message box but does not stop the
        /// caller, so the dialog that follows still opens.
        /// </summary>
        public void MarkFeature(string pvsGUID) 
		{
			try
            {
                m_belleLia.MarkFeatureAX(pvsGUID);
                
            }
            catch (Exception exception)
            {
			    MessageBox.Show("Error in Mark Feature: " + exception.Message, "Mark Feature", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }
        #endregion       
    }
}
