using System;
using System.Collections.Specialized;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Reflection;
using System.Diagnostics;
using System.IO;
using Microsoft.Win32;
using System.Configuration;
using System.Globalization;


namespace Bentley.Connect.Advisor.Api2
    {
    /// <summary>
    /// Definition of API setting constants
    /// </summary>
    public static class CAApiSettings
        {
        /// <summary>
        ///The  implementation directory that the factory is expected to use
        /// </summary>
        public const string DetectedImplementationDirectory = "CONNECTAdvisor_DetectedImplementationDirectory";
        /// <summary>
        ///Product identifier of your product (must be non-negative to be effective). It is supplied by Bentley.(A.K.A. PrDT)
        /// </summary>
        public const string ProductId = "CONNECTAdvisor_ProductId";
        /// <summary>
        /// URL of the associated product community
        /// </summary>
        public const string ProductBeCommunitiesUrlBuddi = "CONNECTAdvisor_ProductBeCommunitiesUrlBuddi";
        /// <summary>
        ///Product page URL segment identifier used within product community URL
        /// </summary>
        public const string ProductGenerationName = "CONNECTAdvisor_ProductGenerationName";
        /// <summary>
        ///Product page URL segment identifier used within product community URL that is related with the current release
        /// </summary>
        public const string ProductYoutubeChannelName = "CONNECTAdvisor_ProductYoutubeChannelName";
        /// <summary>
        /// Ci to be used for CA Api Culture Information
        /// </summary>
        public const string UICultureInfo = "CONNECTAdvisor_UICultureInfo";
        /// <summary>
        ///Release-specific label (e.g. "CONNECT Edition") for this version of the product
        /// </summary>
        public const string ReleaseLabel = "CONNECTAdvisor_ReleaseLabel";

        /// <summary>
        ///Parent Window Handle for Connect Advisor. Can be used to make Advisor modal to another window.
        /// </summary>
        public const string ParentWindowHandle = "CONNECTAdvisor_ParentWindowHandle";

        /// <summary>
        /// Timeout value for waiting for the Connect Advisor Service to become ready. Valid if greater than 0. Defaults 60 seconds.
        /// </summary>
        public const string ServiceReadyTimeoutMs = "CONNECTAdvisor_ServiceReadyTimeoutMs";
        /// <summary>
        /// If set to true, will not terminate the Connect Advisor Service after unloading the ICAApi .NET component.
        /// Use for Debug purposes only.  Defaults to false.
        /// </summary>
        public const string DebugService = "CONNECTAdvisor_DebugService";
        /// <summary>
        ///Local product documentation directory
        /// </summary>
        public const string ProductDocumentationDirectory = "CONNECTAdvisor_ProductDocumentationDirectory";
        /// <summary>
        ///Name of your product
        /// </summary>
        public const string ProductName = "CONNECTAdvisor_ProductName";
        /// <summary>
        ///The version of your product
        /// </summary>
        public const string ProductVersion = "CONNECTAdvisor_ProductVersion";
        /// <summary>
        /// The GUID of the ConnectedProject. The GUID must be a valid GUID formated like this "{00000000-0000-0000-0000-000000000000}".
        /// </summary>
        public const string ConnectedProjectGuid = "CONNECTAdvisor_ConnectedProjectGuid";
        //  This can be set to limit the recommendation results from Content Validation
        // Provide one or more High level tags that are defined in tags.xml of CA installation folder as a comma seperated value.
        public const string WhatsNewTags = "CONNECTAdvisor_WhatsNewTags";
        /// <summary>
        /// Read as a bool: only "True"/"False" (any case) are honoured, and anything else counts as
        /// false.
        /// </summary>
        public const string OpenCAOnWhatsNew = "CONNECTAdvisor_OpenCAOnWhatsNew";
        }
    
    public static class CAApiFactory
        {
        /// <summary>
        /// Get the directory where CA DLLs exist.  The directory can be expressed in a relative form, relative to the current executable.  If not provided, then CA2APIFactory will assume it is installed in the same directory.
        /// </summary>
        public static string ImplementationDirectory
            {
            get
                {
                // Reads the same setting that CreateApi fills by detection, so after the first
                // CreateApi call this returns the detected directory unless the environment or
                // configuration already supplied one.
                return GetApiSettingValue(CAApiSettings.DetectedImplementationDirectory);
                }
            }
        /// <summary>
        /// Get/Set Product of your product (must be non-negative to be effective). It is supplied by Bentley.(Formerly referred to as PrDT.)
        /// </summary>
        public static int ProductId
            {
            get
                {
                // -1 is returned when the setting is missing or unparsable, which by the setting's
                // description is not effective.
                return GetApiSettingValueInt(CAApiSettings.ProductId, -1);
                }
            set
                {
                SetApiSettingValueInt(CAApiSettings.ProductId, value);
                }
            }
        /// <summary>
        /// Get/Set URL of the associated product community
        /// </summary>
        public static string ProductBeCommunitiesUrlBuddi
            {
            get
                {
                return GetApiSettingValue(CAApiSettings.ProductBeCommunitiesUrlBuddi);
                }
            set
                {
                SetApiSettingValue(CAApiSettings.ProductBeCommunitiesUrlBuddi, value);
                }
            }

        /// <summary>
        /// Get/Set Product page URL segment identifier used within product community URL
        /// </summary>
        public static string ProductGenerationName
            {
            get
                {
                return GetApiSettingValue(CAApiSettings.ProductGenerationName);
                }
            set
                {
                SetApiSettingValue(CAApiSettings.ProductGenerationName, value);
                }
            }
        /// <summary>
        /// Get/Set Product page URL segment identifier used within product community URL that is related with the current release
        /// </summary>
        public static string ProductYoutubeChannelName
            {
            get
                {
                return GetApiSettingValue(CAApiSettings.ProductYoutubeChannelName);
                }
            set
                {
                SetApiSettingValue(CAApiSettings.ProductYoutubeChannelName, value);
                }
            }
        /// <summary>
        /// Get/Set cI for CA Api interface
        /// </summary>
        public static string UICultureInfo
            {
            get
                {
                return GetApiSettingValue(CAApiSettings.UICultureInfo);
                }
            set
                {
                SetApiSettingValue(CAApiSettings.UICultureInfo, value);
                }

            }

        /// <summary>
        /// Get/Set Release-specific label (e.g. "Bentley CONNECT Edition") for this version of the product
        /// </summary>
        public static string ReleaseLabel
            {
                get
                    {
                    return GetApiSettingValue(CAApiSettings.ReleaseLabel);
                    }
                set
                    {
                    SetApiSettingValue(CAApiSettings.ReleaseLabel, value);
                    }
            }
        /// <summary>
        /// Get/Set Local product documentation directory (like the following: C:\Program Files\Bentley\GeoTechnical Modeling\10 - CE\Delivery\Documentation)
        /// </summary>
        public static string ProductDocumentationDirectory
            {
            get
                {
                return GetApiSettingValue(CAApiSettings.ProductDocumentationDirectory);
                }
            set
                {
                SetApiSettingValue(CAApiSettings.ProductDocumentationDirectory, value);
                }
            }
        /// <summary>
        /// Get/Set Name of your product
        /// </summary>
        public static string ProductName
            {
            get
                {
                return GetApiSettingValue(CAApiSettings.ProductName);
                }
            set
                {
                SetApiSettingValue(CAApiSettings.ProductName, value);
                }
            }
        /// <summary>
        /// Get/Set Product Release version used by CONNECT Advisor API
        /// </summary>
        public static string ProductVersion
            {
            get
                {
                return GetApiSettingValue(CAApiSettings.ProductVersion);
                }
            set
                {
                SetApiSettingValue(CAApiSettings.ProductVersion, value);
                }
            }

        /// <summary>
        /// Get/Set The GUID of the ConnectedProject. The GUID must be a valid GUID formated like this "{00000000-0000-0000-0000-000000000000}".
        /// Guid guid = new Guid("{a3a99d5b-8bc7-489e-8f1b-cd8c69cdd85e}")
        /// Then use caApi2.SetConnectedProjectGuid(guid.ToString());
        /// </summary>
        public static string ConnectedProjectGuid
            {
            get
                {
                return GetApiSettingValue(CAApiSettings.ConnectedProjectGuid);
                }
            set
                {
                SetApiSettingValue(CAApiSettings.ConnectedProjectGuid, value);
                }
            }
        /// <summary>
        /// Get/Set the High level tag provided as a comma seperated values .This can be used only with CAApi2.DisplayLiveRecommendations()
        /// This can be used to restric the results based on Tags
        /// </summary>
        public static string WhatsNewTags
            {
            get
                {
                return GetApiSettingValue(CAApiSettings.WhatsNewTags);
                }
            set
                {
                SetApiSettingValue(CAApiSettings.WhatsNewTags, value);
                }
            }

        /// <summary>
        /// Get/Set the Connect Advisor Window flags if it needs to be open OnWhatsNew.This can be used only with CAApi2.DisplayLiveRecommendations()
        /// </summary>
        public static bool OpenCAOnWhatsNew
            {
            get
                {
                return GetApiSettingValueBool(CAApiSettings.OpenCAOnWhatsNew, false);
                }
            set
                {
                SetApiSettingValueBool(CAApiSettings.OpenCAOnWhatsNew, value);
                }
            }

        /// <summary>
        /// Unlike the other properties, this value is held only in a static field. It is not
        /// written to the environment and is not passed on by any shown code.
        /// </summary>
        public static IntPtr ParentWindowHandle { get; set;}
        
        /// <summary>
        /// Create an instance of the the ICAApi interface.  
        /// </summary>
        /// <returns>An object that supports the ICAApi interface.</returns>
        /// <remarks>
        /// <para>Users should call this method to get an instance of CONNECT Advisor.  They do not instantiate the class directly.
        /// This allows for the possibility of multiple versions to coexist on a computer without breaking each other.
        /// v2 API assembly looks for the v2 Factory assembly to support 1.5 and 2.0 versions of CONNECT Advisor</para>
        /// <para>Parameters to be passed before invoking CreateAPI:
        /// Parameters marked as Optional should be passed only if the values are known. \n
        /// ProductName
        /// ProductVersion 
        /// ConnectedProjectGuid (Optional)
        /// ___</para>
        /// </remarks>
        public static ICAApi2 CreateApi()
            {
            
            try
                {
                LogInitInfo();
                
				WriteLog("Calling CAApiFactory2:CreateAPI");
                // Detection runs only when neither the environment nor the app configuration names
                // a directory. The result is written back as a process environment variable, so
                // GetFactoryType reads it through ImplementationDirectory. An empty detection
                // result deletes that variable again, and loading then falls back to this
                // assembly's own directory.
                if (string.IsNullOrEmpty(ImplementationDirectory))
                    {
                    DetectedImplementationDirectory = DetectCAInstall();
                    }
                WriteLog("ImplementationDirectory:"+ DetectedImplementationDirectory);

                // get the implementation class
                MethodInfo methodInfo = 
					GetFactoryType().GetMethod("CreateApi2");

                // CreateApi2 is invoked as a static method with no arguments. A missing method
                // leaves methodInfo null and throws here.
                object obj = methodInfo.Invoke(null, null);
                
				WriteLog("CAApiFactory2:CreateAPI finished");
				// A returned object that does not implement ICAApi2 throws InvalidCastException
				// here, which the catch below turns into null.
				return (ICAApi2)  obj;
                }
            catch (Exception e)
                {
                WriteLog("Exception:" + e.ToString());
                // Every failure collapses to null, including a missing directory or assembly, a
                // missing factory type or method, and a result that is not ICAApi2. Callers must
                // null-check, and the cause is only recorded in the log file.
                return null;
                }
            }
        

        /// <summary>
        /// Get an API Setting Value.  
        /// </summary>
        public static string GetApiSettingValue(string name)
            {
            try
                {
                // Environment variables take precedence over app configuration. An empty variable
                // counts as unset and falls through to appSettings. Any exception, such as a
                // configuration read error, yields null.
                string valueFromEnvironment = System.Environment.GetEnvironmentVariable(name);
                if (!string.IsNullOrEmpty(valueFromEnvironment))
                    {
                    return valueFromEnvironment;
                    }
                NameValueCollection appSettings = System.Configuration.ConfigurationManager.AppSettings;
                // Returns null when the key is absent from appSettings.
                return appSettings[name];
                }
            catch (Exception)
                {
                return null;
                }
            }

        /// <summary>
        /// Set an API Setting Value.
        /// </summary>
        public static void SetApiSettingValue(string name, string value)
            {
            // Settings live only in this process's environment and are visible to code loaded into
            // it. Setting null or an empty string removes the variable, so a later read falls back
            // to the app configuration value.
            Environment.SetEnvironmentVariable(name, value,EnvironmentVariableTarget.Process);
            }

        /// <summary>
        /// Missing, empty or non-numeric values return defaultValue. Parsing is culture-invariant,
        /// so "1,000" fails while "-5" parses.
        /// </summary>
        private static int GetApiSettingValueInt(string name, int defaultValue)
            {
            string stringValue = GetApiSettingValue(name);
            if (string.IsNullOrEmpty(stringValue))
                {
                return defaultValue;
                }
            int intValue = 0;
            if (! int.TryParse(stringValue, NumberStyles.Integer, CultureInfo.InvariantCulture, out intValue))
                {
                return defaultValue;
                }
            return intValue;
            }
        private static bool GetApiSettingValueBool(string name, bool defaultValue)
        {
            string stringValue = GetApiSettingValue(name);
            if (string.IsNullOrEmpty(stringValue))
            {
                return defaultValue;
            }

            bool boolValue = false;
            // bool.TryParse accepts only "True" or "False", ignoring case and surrounding
            // whitespace. "1" or "yes" returns the default.
            if (! bool.TryParse(stringValue, out boolValue))
                {
                    return defaultValue;
                }
                return boolValue;
        }
        private static void SetApiSettingValueInt(string name, int value)
            {
            string stringValue = value.ToString(CultureInfo.InvariantCulture);
            SetApiSettingValue(name, stringValue);
            }
        private static void SetApiSettingValueBool(string name, bool value)
        {
            // Boolean.ToString ignores the provider and writes "True" or "False", which the getter
            // parses back.
            string stringValue = value.ToString(CultureInfo.InvariantCulture);
            SetApiSettingValue(name, stringValue);
        }

        static private Type s_factoryType;

        /// <summary>
        /// Get the type of our factory 
        /// </summary>
        static private Type GetFactoryType()
            {
            WriteLog("Calling GetFactoryType2");
            // The factory type is resolved once per process and cached. Later changes to the
            // implementation directory setting have no effect after the first successful load. A
            // failed load leaves the cache null, so the next call retries.
            if (null == s_factoryType)
                {
                string implementationPath = null;
                string implementationDirectory = ImplementationDirectory;
                // An existing directory is used as given. A directory that does not exist is
                // treated as relative to this assembly's location; for example "CA" becomes
                // "<assembly dir>\CA". An empty setting means this assembly's own directory.
                if (!string.IsNullOrEmpty(implementationDirectory) && Directory.Exists(implementationDirectory))
                    {
                    implementationPath = implementationDirectory;
                    }
                else 
                    {
                    string thisExecutableDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);                    
                    // if not absolute, consider it relative
                    if (!string.IsNullOrEmpty(implementationDirectory))
                        {
                        implementationPath = Path.Combine(thisExecutableDirectory, implementationDirectory);
                        if (!Directory.Exists(implementationPath))
                            {
                            WriteLog(string.Format("Implementation directory '{0}' does not exist", implementationDirectory));
                            // A configured directory that exists neither as given nor relative to
                            // this assembly is an error. It does not fall back to the assembly
                            // directory.
                            throw new ArgumentException(string.Format("Implementation directory '{0}' does not exist", implementationDirectory));
                            }
                        }
                    else
                        {
                        implementationPath = thisExecutableDirectory;
                        }
                    }
                WriteLog(string.Format("Found Implementation directory '{0}'", implementationDirectory));


                string factoryAssemblyPath = Path.Combine(implementationPath, "Bentley.Connect.Advisor.ApiFactory.dll");
                if (!File.Exists(factoryAssemblyPath))
                    {
                    WriteLog(string.Format("Assembly '{0}' does not exist", factoryAssemblyPath));
                    throw new ArgumentException(string.Format("Assembly '{0}' does not exist", factoryAssemblyPath));
                    }
                WriteLog(string.Format("Loading Assembly '{0}' ", factoryAssemblyPath));

                // LoadFrom loads the assembly into the load-from context, so its dependencies are
                // probed from the implementation directory.
                Assembly factoryAssembly = Assembly.LoadFrom(factoryAssemblyPath);
                s_factoryType
                    = factoryAssembly.GetType("Bentley.Connect.Advisor.ApiFactory.CAApiFactory", true);
                WriteLog("Returning from GetFactoryType2");
                }
            return s_factoryType;
            }

        private static string DetectCAInstall()
            {
            // Detection order: the service executable next to this assembly, then the
            // CA_SERVICE_DEBUG variable, then the registry. The first match wins.
            string thisExecutableDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string installPath = Path.Combine(thisExecutableDirectory, "Bentley.Connect.Advisor.Service.exe");
            if (File.Exists(installPath))
                {
                WriteLog(string.Format("Detected CA Install Path is {0}", installPath));
                return thisExecutableDirectory;
                }

            string detectedInstallDirectory = string.Empty;
                      
            WriteLog("Detecting CA Install location ");
            string caServiceHostExe = Environment.GetEnvironmentVariable("CA_SERVICE_DEBUG");
            if (!string.IsNullOrEmpty(caServiceHostExe))
                {
                // The variable's value is returned unchanged as the install directory and is not
                // checked for existence.
                detectedInstallDirectory = caServiceHostExe;
                WriteLog(string.Format("since CA_SERVICE_DEBUG is set DetectCAInstall returns {0}", detectedInstallDirectory));
                return detectedInstallDirectory;
                }

            try
                {
                string registryKeyPath = string.Empty;
                RegistryKey localMachine = Registry.LocalMachine;
                if (Environment.Is64BitProcess)
                    {
                    WriteLog("64 bit process detected");
                    registryKeyPath = @"SOFTWARE\Bentley\Installed_Products\{E8F76A19-488E-48F2-AD57-FB37115CC4FB}";
                    localMachine = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64);
                    }
                else
                    {
                    // A 32-bit process on a 64-bit OS opens the 64-bit view and names the
                    // Wow6432Node path explicitly, so it reads the same physical key that a 64-bit
                    // process reads from the 32-bit view.
                    if (Environment.Is64BitOperatingSystem && ! Environment.Is64BitProcess)
                        {
                        WriteLog("64 bit OS and 32 bit process detected");
                        registryKeyPath = @"SOFTWARE\Wow6432Node\Bentley\Installed_Products\{E8F76A19-488E-48F2-AD57-FB37115CC4FB}";
                        localMachine = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64);
                        }
                    else
                        {
                        WriteLog("32 bit process detected");
                        registryKeyPath = @"SOFTWARE\Bentley\Installed_Products\{E8F76A19-488E-48F2-AD57-FB37115CC4FB}";
                        localMachine = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32);
                        }
                    }

                // OpenSubKey returns null when the key is absent, leaving the result empty. A
                // non-string InstallDir value throws on the cast and is swallowed by the catch.
                localMachine = localMachine.OpenSubKey(registryKeyPath);
                if (localMachine != null)
                    {
                    detectedInstallDirectory = (string)localMachine.GetValue("InstallDir");                                      
                    }                             
                WriteLog(string.Format("Detected CA Install Path is {0}", detectedInstallDirectory));
                }
            catch (Exception ex)
                {
                // Registry failures are reported only through Trace, not the log file, and
                // detection still returns the empty string.
                Trace.TraceError("Exception when get CONNECT Advisor path from registry" + ex.Message);
                }
            WriteLog(string.Format("Detected CA Install Path is {0}", detectedInstallDirectory));
            // Never returns null. It returns an empty string when nothing is found.
            return detectedInstallDirectory;
            }

        /// <summary>
        /// Returns true whenever detection yields a non-empty path. It does not check that the path
        /// or the factory assembly exists.
        /// </summary>
        public static bool IsAdvisorInstalled()
        {
            bool result = false;
            try
            {
                string caInstallPath = DetectCAInstall();
                if (!string.IsNullOrEmpty(caInstallPath))
                {
                    result = true;
                }
            }
            catch (Exception ex)
            {
                WriteLog(string.Format("Error when checking if CA is Installed: {0}", ex.Message));
            }
            return result;
        }

        //The DetectedImplementationDirectory is a read-only property in Connect Advisor API.
        //API users should not set it, but we should set it internally. Added another workaround to set it internally.
        private static string DetectedImplementationDirectory
            {
            get
                {
                return GetApiSettingValue(CAApiSettings.DetectedImplementationDirectory); 
                }
            set
                {
                SetApiSettingValue(CAApiSettings.DetectedImplementationDirectory, value);
                }
            }

        /// <summary>
        /// Opens and closes the file for every message, appending to
        /// %LOCALAPPDATA%\Bentley\Logs\CAAPIFactory.log. Any failure, including a missing Logs
        /// folder, returns false and never throws, so logging cannot break the caller.
        /// </summary>
        private static Boolean WriteLog(string strMessage)
            {
            Boolean success = false;
            try
                {
                FileStream filestream;
                
				filestream = new FileStream(string.Format("{0}\\{1}",Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),@"Bentley\Logs\CAAPIFactory.log"),
                      FileMode.Append, FileAccess.Write);

                StreamWriter streamWriter = new StreamWriter(filestream);
                // Example line: "03-07-24 14:05:09.123: Calling GetFactoryType2".
                streamWriter.WriteLine(string.Format("{0:MM-dd-yy HH:mm:ss.fff}: {1}", DateTime.Now, strMessage));


                streamWriter.Close();
                filestream.Close();

                success = true;
                }
            catch (Exception)
                {
                success = false;
                }

            return success;
            }

        /// <summary>
        /// Writes a process and environment header before each CreateApi attempt. Errors are logged
        /// as a message and not rethrown.
        /// </summary>
        private static void LogInitInfo()
            {
            try
                {
                StringBuilder logBuilder = new StringBuilder();

                logBuilder.Append("\n=====================================================================================================");

                logBuilder.Append("\n \t\tPROCESS INFORMATION : CURRENT-EXE : " + Process.GetCurrentProcess().ProcessName + " PROCESS-ID : " + Process.GetCurrentProcess().Id);
                logBuilder.Append("\n=====================================================================================================\n");
                logBuilder.AppendFormat("\t\tMACHINE NAME        :\t{0}\n", Environment.MachineName);
                logBuilder.AppendFormat("\t\tMACHINE lOCALE      :\t{0}\n", CultureInfo.CurrentCulture.EnglishName);
                logBuilder.AppendFormat("\t\tLOCALE NAME         :\t{0}\n", CultureInfo.CurrentCulture);
                logBuilder.AppendFormat("\t\tOS VERSION          :\t{0}\n", Environment.OSVersion);
                logBuilder.AppendFormat("\t\tBUILD NUMBER        :\t{0}\n", Assembly.GetExecutingAssembly().GetName().Version.Build);
                logBuilder.AppendFormat("\t\tOS ARCHITECTURE     :\t{0}\n", Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE"));
                logBuilder.AppendFormat("\t\tRUNTIME VERSION     :\t{0}\n", Environment.Version);
                logBuilder.AppendFormat("\t\tPROCESSOR           :\t{0}\n", Environment.ProcessorCount);
                logBuilder.AppendFormat("\t\tUSER DOMAIN NAME    :\t{0}\n", Environment.UserDomainName);
                logBuilder.AppendFormat("\t\tUSER-NAME           :\t{0}\n", Environment.UserName);
                // This is the process working directory, not the detected implementation
                // directory.
                logBuilder.AppendFormat("\t\tINSTALL DIRECTORY   :\t{0}\n", Directory.GetCurrentDirectory());

                WriteLog(logBuilder.ToString());

                }
            catch (Exception ex)
                {
                WriteLog(ex.Message);
                }
            }
        }
    }
