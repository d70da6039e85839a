/*
 * Acts as a COM-visible license client. login shows a LoginForm and sends the credentials as an
 * HTTP GET through requestLogin, whose XML reply supplies a session id, limits and E2pField
 * entries. It then shows an E2pForm built from those entries, sends the values with requestE2P and
 * starts a timer whose ticks call requestPing. Each request carries the session id, the login and
 * a shared sequence number that rises after every received response. Outcomes reach the host
 * through reportStatus and callbackUpdate, and TRACE writes a per-process log only when DebugLevel
 * is set. An upgrade reply makes upgradeWelrodexDLL replace the library file.
 */
using Zaldarix.welrodex;
using System;
using System.Collections;
using System.Text;
using System.Windows.Forms;
using System.IO;
using System.Net;
using System.Net.NetworkInformation;
using System.Runtime.InteropServices;
using System.Reflection;
using System.Xml;
using System.Drawing;
using System.Threading;

using System.Management;

using System.Security.Cryptography;

namespace Zaldarix
{
    /// <summary>
    /// Exposes the class to COM under a fixed GUID and ProgID. ClassInterfaceType.None means COM
    /// clients reach it only through IWelrodexLib, and ComSourceInterfaces declares IStatusUpdate
    /// as its outgoing event interface.
    /// </summary>
    [Guid("01e67b27-5a6a-4ffc-9e98-86bccfc588fd")]
    [ComSourceInterfaces(typeof(IStatusUpdate))]
    [ProgIdAttribute("WelrodexLib.Welrodex")]
    [ClassInterface(ClassInterfaceType.None)]

    public class Welrodex : IWelrodexLib
    {
        /// <summary>
        /// These are relative request paths, each appended to the license server base URL. All but
        /// LOGIN end with sessionid=, so the session id is concatenated directly after them.
        /// </summary>
        static string LOGIN = "/app?service=OndemandService&version=2_0&action=login";
        static string LOGOUT = "/app?service=OndemandService&version=2_0&action=logout&sessionid=";
        static string PING = "/app?service=OndemandService&version=2_0&action=ping&&sessionid=";
        static string E2P = "/app?service=OndemandService&version=2_0&action=e2p&sessionid=";
        static string TOKEN = "/app?service=OndemandService&version=2_0&action=token&sessionid=";
        /// <summary>
        /// Registry key under the current user's hive that holds DebugLevel, netDebug and
        /// PingInterval. Registry.GetValue on it returns null when the key itself does not exist,
        /// and returns the supplied default when only the value is missing.
        /// </summary>
        static string HKLM = "HKEY_CURRENT_USER\\Software\\Welrodex";

        /// <summary>
        /// Relative file names resolve against the process working directory at the moment of use,
        /// not against the folder the assembly was loaded from.
        /// </summary>
        static string CONFIG_FILE = "welrodex.xml";
        static string WELRODEX_DLL = "Zaldarix.dll";
        /// <summary>
        /// Default only: the constructor overwrites this static with an absolute per-process path,
        /// so every instance in a process shares the last assigned log file.
        /// </summary>
        static string WELRODEX_LOG = "welrodexLog.txt";

        /// <summary>
        /// Element names looked up with GetElementsByTagName in server replies. ACTION and
        /// UPGRADE_ACTION select the library upgrade path after an unsuccessful login.
        /// </summary>
        static string SESSION_ID = "sessionid";
        static string REQUEST_ID = "requestid";
        static string MARKETING_URL = "marketing-url";
        static string DOWNLOAD_DLL_URL = "download-dll-url";
        static string E2PS = "e2ps";
        static string TSHUTDOWN = "shutdown-grace-period";
        static string MAX_INCONECTIVITY = "max-inconectivity";
        static string ACTION = "action";
        static string UPGRADE_ACTION = "upgrade";
        static string RESPONSE_SUCCESS = "success";
        static string PREFERRED = "preferred";
        static string RESPONSE_ERROR_CODE = "error_code";
        static string REQUEST_GET = "GET";

        /// <summary>
        /// Shared by all instances. A non-null debugLevel turns on TRACE, the monitor timer and
        /// reportStatus logging, and a non-null netDebug turns on the DNS and ICMP diagnostics run
        /// before login.
        /// </summary>
        public static string debugLevel = null;
        public static string netDebug = null;

        /// <summary>
        /// Ping period in milliseconds. login replaces it from the PingInterval registry value
        /// before starting the clock timer, while monitorInterval sets the debug monitor tick.
        /// </summary>
        public static int defaultInterval = 60000;
        public static int monitorInterval = 10000;

        /// <summary>
        /// Static, so the constructor creates this timer only while none exists, and whichever
        /// instance is finalized first stops and clears it for all of them.
        /// </summary>
        private static System.Windows.Forms.Timer monitor = null;

        private string strAccount = "";
        private string strLogin = "";
        private string strPassword = "";
        /// <summary>
        /// Set from the login reply. save_sessionId keeps a copy that is only written to trace
        /// output.
        /// </summary>
        private string strSessionId = null;
        private string save_sessionId;
        /// <summary>
        /// Cache for getMacAddress; once it holds an address, WMI is not queried again by this
        /// instance.
        /// </summary>
        private string strMacAddress = null;
        private string strLicenseServer = null;
        private string strApplication;
        private string client_version_number = "";
        private string strDllVersion;
        /// <summary>
        /// Filled by setApplication from the text after '#'. When set, login and requestPing write
        /// encrypted notification data to a file at this path.
        /// </summary>
        private string strModuleName;
        /// <summary>
        /// Sent as requestid on login and replaced by the requestid element of a successful login
        /// reply, ready for the next attempt.
        /// </summary>
        private string strRequestId;
        /// <summary>
        /// Holds the text of the last reply's success element, the raw reply when parsing failed,
        /// or an exception message from requestE2P. Login success is decided by comparing it with
        /// "true".
        /// </summary>
        private string strStatus = "";

        private string strMessage = "";
        /// <summary>
        /// strServer1 receives the download-dll-url path used by upgradeWelrodexDLL. strServer2
        /// receives the marketing URL handed to the E2P form.
        /// </summary>
        private string strServer1 = "";
        private string strServer2;

        /// <summary>
        /// TRACE compares these so it logs a line only when the working directory differs from the
        /// one seen on the previous trace.
        /// </summary>
        private string prevWorkDir;
        private string newWorkDir;

        /// <summary>
        /// Maps decimal string keys built from integer indexes to server URLs. setUrl fills it and
        /// getUrl reads it.
        /// </summary>
        private Hashtable serverList = new Hashtable();

        /// <summary>
        /// E2pField objects built from the login reply. The list is created only while null, so
        /// later logins reuse it until reset clears it.
        /// </summary>
        private ArrayList e2ps;

        /// <summary>
        /// Created by login after the E2P form is accepted; each tick triggers requestPing, and
        /// requestLogout stops and disposes it.
        /// </summary>
        private System.Windows.Forms.Timer clock;
        /// <summary>
        /// Limits compared against the counters below. Every failed ping adds 60 to a counter, so
        /// with the default grace_period of 60 the first unsuccessful reply already reaches the
        /// limit.
        /// </summary>
        private int inactivity = 300;
        private int grace_period = 60;
        /// <summary>
        /// Both counters only grow within this class: inactivityCount on ping request exceptions
        /// and gracePeriodCount on ping replies whose success text is not "true".
        /// </summary>
        private int inactivityCount;
        private int gracePeriodCount;

        /// <summary>
        /// Sent as the sequence parameter on every request. It is incremented only after
        /// GetResponse returns, so a request that throws before a response does not advance it.
        /// </summary>
        private int sequence;

        /// <summary>
        /// Login error code exposed by getLoginError. login resets it to 0, and requestLogin sets
        /// it from the error_code element of an unsuccessful reply.
        /// </summary>
        private int status = 0;

        /// <summary>
        /// When true, TRACE stops showing message boxes for log write failures. It becomes true
        /// when the user answers No to that prompt.
        /// </summary>
        private bool loggingEnabled;

        /// <summary>
        /// COM callback registered through StartNotifying; callbackUpdate calls it before raising
        /// the statusUpdated event.
        /// </summary>
        IStatusUpdate statusUpdatedCallback;

        /// <summary>
        /// Codes passed to the host. Positive values report success, and the matching negative
        /// value reports failure of the same operation. Extra negative codes distinguish the ping
        /// failure kinds and MAC address lookup errors.
        /// </summary>
        public enum WelrodexStatus
        {
            LOGIN_SUCCESS = 1,
            LOGIN_FAIL = -1,
            LOGOUT_SUCCESS = 2,
            LOGOUT_FAIL = -2,
            PING_SUCCESS = 3,
            PING_FAIL_EXPIRED = -3,
            PING_FAIL_GRACEPERIOD = -4,
            PING_FAIL_INACTIVITY = -5,
            UPDATE_SUCCESS = 6,
            UPDATE_FAIL = -6,
            TOKEN_SUCCESS = 7,
            TOKEN_FAIL = -7,
            MACADDRESS_ERROR = -11,
        };

        /// <summary>
        /// Raised by callbackUpdate with the numeric status and the timestamped message, for .NET
        /// subscribers.
        /// </summary>
        public event StatusUpdatedEventHandler statusUpdated;

        // constructor
        public Welrodex()
        {
            // verstr is parsed at the end of the constructor to extract the revision number stored
            // in strDllVersion.
            string verstr = "$Rev: 1191 $";
            string start1str = "$Rev: ";
            // start1 is 0 here. end1 searches for '$' from index 5 and finds the closing one at
            // index 11 in "$Rev: 1191 $".
            int start1 = verstr.IndexOf(start1str);
            int end1 = verstr.IndexOf("$", (start1 + start1str.Length - 1));
            int revNumIndex = 0;

            // A missing or empty DebugLevel value leaves debugLevel null, which disables all
            // tracing; any non-empty text enables it.
            debugLevel = (string)Microsoft.Win32.Registry.GetValue(HKLM, "DebugLevel", "");
            if (debugLevel == "")
            {
                debugLevel = null;
            }

            netDebug = (string)Microsoft.Win32.Registry.GetValue(HKLM, "netDebug", "");
            if (netDebug == "")
            {
                netDebug = null;
            }
            //
            // create logging file name using process id in filename
            //
            int pid = 0;
            // The process id is used only to make the log file name unique per process.
            System.Diagnostics.Process currentProcess = System.Diagnostics.Process.GetCurrentProcess();
            pid = currentProcess.Id;

            // Two processes running in the same directory write separate logs; process 4120 would
            // write welrodexLog4120.txt in the current directory.
            WELRODEX_LOG = System.Environment.CurrentDirectory.ToString() + "\\welrodexLog" + pid + ".txt";
            TRACE("FILE_WELRODEX_LOG: " + WELRODEX_LOG);

            // The monitor timer only traces ticks. Being static, it is created by the first
            // instance built while debugging is enabled and then shared.
            if (debugLevel != null && monitor == null)
            {
                TRACE("Creating new monitor timer with interval " + monitorInterval + " msec");
                try
                {
                    monitor = new System.Windows.Forms.Timer();
                }
                catch (Exception e)
                {
                    TRACE("Exception allocating monitor (timer): " + e.Message);
                }
                // Ticks are delivered through the creating thread's message loop, so attaching the
                // handler after Start still precedes any tick while this constructor runs on that
                // thread.
                monitor.Interval = monitorInterval;
                monitor.Start();
                try
                {
                    monitor.Tick += new EventHandler(_MonitorTick);
                }
                catch (Exception e)
                {
                    TRACE("Exception allocating monitor.Tick (event handler): " + e.Message);
                }

                TRACE("Done creating and configuring monitor timer");
            }

            TRACE("Welrodex DLL Version Info: $Id: Welrodex.cs 1191 2008-05-16 19:59:18Z builduser $");
            TRACE("Welrodex class constructor invoked");
            TRACE("sessionId is: " + strSessionId);
            TRACE("save_sessionId is: " + save_sessionId);
            TRACE("licenseServer is (at start): " + strLicenseServer);
            TRACE("marketingURL is (at start): " + strServer2);
            LoadStatus();

            //
            // save revision number of DLL for customer service requests
            //
            strDllVersion = "test";

            // Worked through for "$Rev: 1191 $": i = 0 + 6 - 1 = 5 and j = 11 - 1 = 10, so
            // Substring(5, 5) yields " 1191" and Trim leaves "1191". Every request sends this as
            // the dll parameter.
            revNumIndex = start1str.Length;
            int i = start1 + revNumIndex - 1;
            int j = end1 - 1;
            string stri = verstr.Substring(i, j - i);
            string str = stri.Trim();
            strDllVersion = str;

        }
        //Destructor
        ~Welrodex()
        {
            // Finalizer. Because monitor is static, finalizing any instance, including the
            // temporary one login creates, stops the timer for all instances.
            TRACE("Welrodex destructor invoked");
            // Writes netDebug back to the registry only when it was loaded as non-empty text.
            if (netDebug != null)
            {
                Microsoft.Win32.Registry.SetValue(HKLM, "netDebug", netDebug);
            }
            if (monitor != null)
            {
                TRACE("stopping and clearing monitor object");
                monitor.Stop();
                monitor.Dispose();
                monitor = null;
            }

            // KeepAlive keeps both callback references reachable until this point of the
            // finalizer.
            System.GC.KeepAlive(statusUpdated);
            System.GC.KeepAlive(statusUpdatedCallback);

            TRACE("Welrodex destructor done");
        }

        /// <summary>
        /// Returns the code stored in status: 0 after a login that got a reply without an error
        /// code, or the server's error_code after a failed one.
        /// </summary>
        public int getLoginError() {
            TRACE("getLoginError() invoked...");
            return status;
        }   
        
        public String getAccount()
        {
            TRACE("getAccount() invoked...");
            return strAccount;
        }

        private void setAccount(String account)
        {
            TRACE("setAccount(" + account + ") invoked...");
            strAccount = account;
        }

        public String getLogin()
        {
            TRACE("getLogin() invoked...");
            return strLogin;
        }

        private void setLogin(String login)
        {
            TRACE("setLogin(" + login + ") invoked...");
            strLogin = login;
        }

        private String getPassword()
        {
            TRACE("getPassword() invoked...");
            return strPassword;
        }

        /// <summary>
        /// The trace masks the argument, so this setter does not write the password to the debug
        /// log.
        /// </summary>
        private void setPassword(String password)
        {
            TRACE("setPassword(******) invoked...");
            strPassword = password;
        }

        private String getSessionId()
        {
            TRACE("getSessionId() invoked...");
            return strSessionId;
        }

        private void setSessionId(String sessionId)
        {
            TRACE("setSessionId(" + sessionId + ") invoked...");
            strSessionId = sessionId;
        }

        private String getLicenseServer()
        {
            TRACE("getLicenseServer() invoked...");
            return strLicenseServer;
        }

        /// <summary>
        /// Overrides any server chosen earlier. The value is a base URL to which the request paths
        /// are appended.
        /// </summary>
        public void setLicenseServer(String licenseServer)
        {
            TRACE("setLicenseServer(" + licenseServer + ") invoked...");
            strLicenseServer = licenseServer;
        }

        private String getApplication()
        {
            TRACE("getApplication() invoked...");
            return strApplication;
        }

        /// <summary>
        /// Splits at the first '#' only: "A#B#C" gives application "A" and module name "B#C". Text
        /// without '#' sets just the application and leaves strModuleName as it was.
        /// </summary>
        public void setApplication(String application)
        {
            char[] charSeparators = null;
            try
            {
                charSeparators = new char[] { '#' };
            }
            catch (Exception e)
            {
                TRACE("Exception allocating charSeparators (char[]): " + e.Message);
            }

            TRACE("setApplication(" + application + ") invoked...");
            string[] result = application.Split(charSeparators, 2, StringSplitOptions.None);
            if (result.Length == 1)
            {
                strApplication = application;
            }
            else
            {
                strApplication = result[0];
                strModuleName = result[1];
            }
        }

        /// <summary>
        /// Returns the raw success text from the last reply, such as "true"; it is not a
        /// WelrodexStatus value.
        /// </summary>
        public String getStatus()
        {
            return strStatus;
        }

        private void LoadStatus()
        {
        }

        private void SaveStatus()
        {
        }

        private void setStatus(string line)
        {
            strStatus = line;
        }

        public String getChallengeResponse()
        {
            TRACE("getChallengeResponse() invoked...");
            return strRequestId;
        }

        /// <summary>
        /// Sets the value later sent as requestid on login; the trace masks it.
        /// </summary>
        public void setChallengeBlock(String requestId)
        {
            TRACE("setChallengeBlock(****) invoked... ");
            strRequestId = requestId;
        }

        public String getMessage()
        {
            return strMessage;
        }

        private void setMessage(String msg)
        {
            strMessage = msg;
        }

        private String getServer1()
        {
            return strServer1;
        }

        private void setServer1(String URL)
        {
            strServer1 = URL;
        }

        private String getServer2()
        {
            return strServer2;
        }

        private void setServer2(String URL)
        {
            strServer2 = URL;
        }

        private int getInactivity()
        {
            return inactivity;
        }
        private void setInactivity(int timer)
        {
            inactivity = timer;
        }

        private int getGracePeriod()
        {
            return grace_period;
        }
        private void setGracePeriod(int timer)
        {
            grace_period = timer;
        }

        private String getClientVersion()
        {
            return client_version_number;
        }

        public void setClientVersion(string clientVersion)
        {
            client_version_number = clientVersion;
        }

        /// <summary>
        /// Returns null for unknown keys instead of throwing. Keys are the decimal strings setUrl
        /// creates, for example "2" for index 2.
        /// </summary>
        private String getUrl(String index)
        {
            if (serverList[index] == null)
            {
                return null;
            }
            return serverList[index].ToString();
        }

        /// <summary>
        /// Hashtable.Add throws ArgumentException if the same index is set twice, so each index can
        /// be registered once per instance.
        /// </summary>
        public void setUrl(int index, String url)
        {
            TRACE("setUrl() invoked: setting url to " + url);
            serverList.Add("" + index, url);
        }

        /// <summary>
        /// Thin wrappers for COM clients. FromBase64String wraps the decoded bytes in a
        /// VariantWrapper for COM marshalling.
        /// </summary>
        public String ToBase64String(ref byte[] cipherBlock)
        {
            return System.Convert.ToBase64String(cipherBlock);
        }

        public object FromBase64String(String base64response)
        {
            return new VariantWrapper(System.Convert.FromBase64String(base64response));
        }

        /// <summary>
        /// Drives the full interactive sign-in. Returns true only when the login dialog is
        /// accepted, requestLogin succeeds and the user accepts the E2P form; every other path
        /// returns false.
        /// </summary>
        public bool login()
        {
            String messagePrefix = "cetrusloginconfirmationmessageblock";
            ASCIIEncoding textConverter = null;
            try
            {
                textConverter = new ASCIIEncoding();
            }
            catch (Exception e)
            {
                TRACE("Exception allocating textConverter: " + e.Message);
            }
            Random myRandom = null;
            try
            {
                myRandom = new Random();
            }
            catch (Exception e)
            {
                TRACE("Exception allocating myRandom: " + e.Message);
            }
            byte[] prefix = null;
            try
            {
                prefix = new byte[5];
            }
            catch (Exception e)
            {
                TRACE("Exception allocating prefix: " + e.Message);
            }

            // Normalises an empty debugLevel to null in case a caller set the public field to
            // empty text.
            if (debugLevel == "")
            {
                debugLevel = null;
            }

            TRACE("login() invoked...");

            TRACE("environment:");
            TRACE("OS Version: " + System.Environment.OSVersion.ToString());
            TRACE("Common Language Runtime Version: " + System.Environment.Version.ToString());
            TRACE("environment done!");

            TRACE("creating dummy Welrodex object to get DLL location");
            // Constructing another instance reruns the constructor's registry reads and log setup.
            // It is used here only to find the assembly's file location for the log.
            Welrodex c = new Welrodex();
            TRACE("DLL Location: " + Assembly.GetAssembly(c.GetType()).Location);

            // Five random bytes decoded as ASCII become a five-character prefix, with bytes above
            // 127 turning into '?', so the encrypted notification differs between logins.
            myRandom.NextBytes(prefix);
            messagePrefix = textConverter.GetString(prefix) + messagePrefix;

            TRACE("Getting Ping Interval from registry...");
            // GetValue returns the "60000" default when the key exists without the value, and null
            // when the key is missing. Only in the null case are the key and both values created.
            string pi = (string)Microsoft.Win32.Registry.GetValue(HKLM, "PingInterval", "60000");
            if (pi == null)
            {
                pi = "60000";
                if (debugLevel == null)
                {
                    Microsoft.Win32.Registry.SetValue(HKLM, "DebugLevel", "");
                }
                else
                {
                    Microsoft.Win32.Registry.SetValue(HKLM, "DebugLevel", debugLevel);
                }
                Microsoft.Win32.Registry.SetValue(HKLM, "PingInterval", pi);
            }

            // Convert.ToInt32 throws FormatException on non-numeric registry text, and login does
            // not catch it.
            defaultInterval = Convert.ToInt32(pi);
            TRACE("Ping Interval is " + defaultInterval);
      
             TRACE("login() invoked...");

             // The message prefix is encrypted with AES-128 in CBC mode with PKCS7 padding and
             // written to the module file, replacing any earlier content.
             if (strModuleName != null)
             {
                 TRACE("Creating notification file " + strModuleName);

                 try
                 {
                     string notificationFile = strModuleName;
                     byte[] nfBuffer = textConverter.GetBytes(messagePrefix);
                     RijndaelManaged AesCipher = null; ;
                     try
                     {
                         AesCipher = new RijndaelManaged();
                     }
                     catch (Exception e)
                     {
                         TRACE("Exception allocating AesCipher: " + e.Message);
                     }

                     // Key and IV come from the same 16-character ASCII string, giving the 16
                     // bytes that a 128-bit key and block need. The explicit CreateEncryptor
                     // arguments repeat those same bytes.
                     AesCipher.KeySize = 128;
                     AesCipher.BlockSize = 128;
                     AesCipher.FeedbackSize = 128;
                     AesCipher.Mode = CipherMode.CBC;
                     AesCipher.Padding = PaddingMode.PKCS7;

                     // must be the same length as the key size above
                     string Password = "PLACEHOLDER_KEY!";

                     byte[] keyBytes = textConverter.GetBytes(Password);
                     byte[] ivBytes = textConverter.GetBytes(Password);
                     AesCipher.Key = textConverter.GetBytes(Password);
                     AesCipher.IV = textConverter.GetBytes(Password);
                     ICryptoTransform CipherEncryptor = AesCipher.CreateEncryptor(keyBytes, ivBytes);

                     byte[] cipherBlock = CipherEncryptor.TransformFinalBlock(nfBuffer, 0, nfBuffer.Length);

                     // Both branches write identically: WriteAllBytes creates the file or
                     // truncates an existing one.
                     if (File.Exists(notificationFile))
                     {
                         TRACE("login::Writing to existing notification file: " + notificationFile);
                         File.WriteAllBytes(notificationFile, cipherBlock);   // File opened for writing
                     }
                     else
                     {
                         TRACE("login::Creating and writing to notification file: " + notificationFile);
                         File.WriteAllBytes(notificationFile, cipherBlock); // File opened for writing
                     }
                 }
                 catch (Exception e)
                 {
                     // Failures in the notification step are logged and login continues to the
                     // dialog, so a file problem does not block sign-in.
                     Console.WriteLine("Exception: " + e.Message);
                     TRACE("Exception: " + e.Message);
                 }
                 finally
                 {
                     Console.WriteLine("Executing finally block.");
                     TRACE("Executing finally block.");
                 }
             }

             TRACE("About to invoke LoginForm");
            bool result = false;
            status = 0;
            // The using block disposes the form when login leaves it. Fields are prefilled from
            // values kept from any earlier login on this instance.
            using (LoginForm loginfrm = new LoginForm())
            {
                loginfrm.setVersion("$Id: Welrodex.cs 1191 2008-05-16 19:59:18Z builduser $");
                string licenseServer = getLicenseServer();
                loginfrm.setServer(licenseServer);
                loginfrm.setAccountField(getAccount());
                loginfrm.setLoginField(getLogin());

                // Only an OK result copies the entered credentials into the instance; cancelling
                // skips straight to returning false.
                if (loginfrm.ShowDialog() == DialogResult.OK)
                {
                    setAccount(loginfrm.getAccount());
                    setLogin(loginfrm.getLogin());
                    setPassword(loginfrm.getPassword());
                    TRACE("About to request Login");

                    // requestLogin also fills e2ps, the marketing URL and the limits from the
                    // reply, so the E2P form below depends on it having returned true.
                    if (requestLogin())
                    {
                        TRACE("About to create E2P Form");
                        using (E2pForm e2pfrm = new E2pForm())
                        {
                            e2pfrm.setVersion("$Id: Welrodex.cs 1191 2008-05-16 19:59:18Z builduser $");
                            string e2pServer = getLicenseServer();
                            e2pfrm.setServer(e2pServer);

                            // Passes the marketing URL taken from the login reply to the form's
                            // navigate method.
                            e2pfrm.navigate(getServer2());
                            // Layout constants in pixels. Odd field indexes go to the left column
                            // and even ones to the right, and each pair shares a row 35 pixels
                            // below the previous pair.
                            int label_col0_x = 0;
                            int label_col1_x = 305;
                            int data_col0_x = 140;
                            int data_col1_x = 450;
                            int label_row_y = 450;
                            //
                            // add fields to submit info form
                            //
                            TRACE("About to create E2P fields");
                            foreach (Object o in e2ps)
                            {
                                E2pField e2pField = (E2pField)o;

                                // the desc label
                                Label label = null;
                                try
                                {
                                    label = new Label();
                                }
                                catch (Exception e)
                                {
                                    TRACE("Exception allocating label: " + e.Message);
                                }
                                label.Name = "e2p" + e2pField.getIndex() + "_label";
                                try
                                {
                                    // The row is (odd ? index + 1 : index) / 2, so indexes 1 and 2
                                    // share row 1 at y = 485 and indexes 3 and 4 share row 2 at y
                                    // = 520. Index 1 lands at x = 0 and index 2 at x = 305.
                                    label.Location = new Point((e2pField.getIndex() % 2 != 0) ? label_col0_x : label_col1_x,
                                                 label_row_y + 35 * (((e2pField.getIndex() % 2 != 0) ? e2pField.getIndex() + 1 : e2pField.getIndex()) / 2));
                                }
                                catch (Exception e)
                                {
                                    TRACE("Exception allocating label.Location: " + e.Message);
                                }
                                try
                                {
                                    label.Size = new Size(140, 13);
                                }
                                catch (Exception e)
                                {
                                    TRACE("Exception allocating label.Size: " + e.Message);
                                }
                                label.TextAlign = ContentAlignment.TopRight;
                                label.Text = e2pField.getName() + @":";
                                label.Visible = true;
                                e2pfrm.Controls.Add(label);

                                Console.WriteLine("label: " + label.Text + " : " + ((e2pField.getIndex() % 2 != 0) ? label_col0_x : label_col1_x) 
                                    + " : " + (label_row_y + 35 * e2pField.getIndex()));

                                TRACE("label: " + label.Text + " : " + ((e2pField.getIndex() % 2 != 0) ? label_col0_x : label_col1_x)
                                    + " : " + (label_row_y + 35 * e2pField.getIndex()));


                                // the label describes required or optional, as well as the min and max length
                                Label spec = null;
                                try
                                {
                                    spec = new Label();
                                }
                                catch (Exception e)
                                {
                                    TRACE("Exception allocating spec: " + e.Message);
                                }
                                spec.Name = "e2p" + e2pField.getIndex() + "_spec";
                                try
                                {
                                    // Placed 12 pixels below its field's name label, in the same
                                    // column.
                                    spec.Location = new Point((e2pField.getIndex() % 2 != 0) ? label_col0_x : label_col1_x,
                                                 label_row_y + 12 + 35 * (((e2pField.getIndex() % 2 != 0) ? e2pField.getIndex() + 1 : e2pField.getIndex()) / 2));
                                }
                                catch (Exception e)
                                {
                                    TRACE("Exception allocating spec.Location: " + e.Message);
                                }
                                try
                                {
                                    spec.Size = new Size(140, 13);
                                }
                                catch (Exception e)
                                {
                                    TRACE("Exception allocating spec.Size: " + e.Message);
                                }
                                spec.TextAlign = ContentAlignment.TopRight;
                                // Shows the field's length range; a required field with min 2 and
                                // max 10 reads "Required, length 2 to 10".
                                if (e2pField.getRequired())
                                {
                                    spec.Text = @"Required, length " + e2pField.getMin() + " to " + e2pField.getMax();
                                }
                                else
                                {
                                    spec.Text = @"Optional, length " + e2pField.getMin() + " to " + e2pField.getMax();
                                }
                                spec.Visible = true;
                                e2pfrm.Controls.Add(spec);
                                TRACE("Added " + spec.Text);

                                TRACE("About to create combo box");
                                // the data field pre-filled with the value and the list of acceptable values
                                ComboBox combobox = null;
                                try
                                {
                                    combobox = new ComboBox();
                                }
                                catch (Exception e)
                                {
                                    TRACE("Exception allocating combobox: " + e.Message);
                                }
                                // Named after the field's label text, which is how its value is
                                // found again with Controls.Find after the dialog closes.
                                combobox.Name = e2pField.getName();
                                try
                                {
                                    // Data fields sit at x = 140 or x = 450, on the same row as
                                    // their name label.
                                    combobox.Location = new Point((e2pField.getIndex() % 2 != 0) ? data_col0_x : data_col1_x,
                                                 label_row_y + 35 * (((e2pField.getIndex() % 2 != 0) ? e2pField.getIndex() + 1 : e2pField.getIndex()) / 2));
                                }
                                catch (Exception e)
                                {
                                    TRACE("Exception allocating combobox.Location: " + e.Message);
                                }
                                combobox.Size = new Size(150, 20);
                                // MaxLength limits typed text to the field's max. The min is only
                                // displayed in the spec label and stored in FormatString for
                                // required fields; it is not checked here.
                                combobox.MaxLength = e2pField.getMax();
                                // The field's current value, if any, is pre-entered as text, and
                                // getValues supplies the drop-down choices.
                                if (e2pField.getValue() != null)
                                {
                                    combobox.SelectedText = e2pField.getValue();
                                }
                                if (e2pField.getRequired())
                                {
                                    combobox.FormatString = "" + e2pField.getMin();
                                }
                                if (e2pField.getValues() != null)
                                {
                                    foreach (Object o2 in e2pField.getValues())
                                    {
                                        combobox.Items.Add((String)o2);
                                        TRACE("Added " + (String)o2 + " to combo box");
                                    }
                                }
                                combobox.Visible = true;
                                e2pfrm.Controls.Add(combobox);
                                TRACE("Added combobox to controls for e2p form");
                            }

                            //submit e2pform
                            //
                            TRACE("About to call e2pfrm.ShowDialog");
                            // Only acceptance of this form sends the E2P values and starts
                            // pinging; cancelling shows a message and leaves result false.
                            if (e2pfrm.ShowDialog() == DialogResult.OK)
                            {
                                TRACE("e2pfrm.ShowDialog() returned ok");

                                foreach (Object o in e2ps)
                                {
                                    E2pField e2pField = (E2pField)o;
                                    // Searches only the form's direct controls by name, matching
                                    // the comboboxes added above. Each one's text is copied back
                                    // into its E2pField before requestE2P builds the URL.
                                    System.Windows.Forms.Control[] cs = e2pfrm.Controls.Find(e2pField.getName(), false);
                                    if (cs != null && cs[0] != null)
                                    {
                                        ComboBox comboBox = (ComboBox)cs[0];
                                        e2pField.setValue(comboBox.Text);
                                        TRACE("Set field to " + comboBox.Text);

                                    }
                                }
                                TRACE("About to request E2P");
                                // requestE2P records its outcome only in strStatus, and result is
                                // set to true whatever that outcome is.
                                requestE2P();
                                TRACE("Done with request E2P");
                                result = true;

                                TRACE("Creating new clock timer with interval " + defaultInterval);
                                try
                                {
                                    // A new clock is created on every accepted login, using the
                                    // defaultInterval milliseconds read from the registry earlier
                                    // in this method.
                                    clock = new System.Windows.Forms.Timer();
                                }
                                catch (Exception e)
                                {
                                    TRACE("Exception allocating clock (timer): " + e.Message);
                                }
                                clock.Interval = defaultInterval;
                                clock.Start();
                                try
                                {
                                    // Ticks arrive on this thread's message loop and go to
                                    // OnTimedEvent, which calls requestPing.
                                    clock.Tick += new EventHandler(OnTimedEvent);
                                }
                                catch (Exception e)
                                {
                                    TRACE("Exception allocating clock.Tick (event handler): " + e.Message);
                                }

                                TRACE("Done creating and configuring clock timer");

							}
							else
							{
                                System.Windows.Forms.MessageBox.Show("Welrodex DLL: Either the login or E2P was canceled. The application will now exit.");
								TRACE("e2pfrm.ShowDialog did not return OK");
							}

                        }
 
                    }

                }
            }
            TRACE("Done with login, returning status " + result);
            return result;
        }

        /// <summary>
        /// Sends the logout request; requestLogout also stops the ping clock and deletes
        /// WelrodexState.txt.
        /// </summary>
        public void logout()
        {
            TRACE("(possible COM or .NET call)logout invoked...");
            LoadStatus();
            requestLogout();
        }

        /// <summary>
        /// Clears the remembered credentials, marketing URL and E2P list, so the next login prompts
        /// with empty fields and rebuilds e2ps from its reply. Session id, license server and
        /// counters are kept.
        /// </summary>
        public void reset()
        {
            TRACE("(possible COM or .NET call)reset() invoked...");
            setAccount("");
            setLogin("");
            setPassword("");
            setServer2("");
            e2ps = null;
        }

        /// <summary>
        /// Sends a token for the current session as a GET and stores the reply's success text in
        /// strStatus.
        /// </summary>
        public void submitToken(String token)
        {
            TRACE("(possible COM or .NET call)submitToken invoked...");
            try
            {
                System.Console.WriteLine("tokenURL: " + getLicenseServer() + TOKEN + getSessionId() + "&token=" + token);
                // Parameters are concatenated as given, so the token and login appear in the URL
                // exactly as passed.
                string requestUri = getLicenseServer() + TOKEN + getSessionId() + "&token=" + token + "&login=" + strLogin 
                    + "&sequence=" + sequence + "&dll=" + strDllVersion;
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(requestUri);
                TRACE("created web request: " + request.RequestUri);
                request.Method = REQUEST_GET;
                request.ContentType = "text/xml";
                HttpWebResponse response = (HttpWebResponse)request.GetResponse();
                // Counts the request only after a response has arrived, keeping the same rule as
                // the other requests.
                sequence += 1;
                SaveStatus();
                if (request.HaveResponse == true && response != null)
                {

                    // The whole body is read as UTF-8 before parsing, so the raw reply is still
                    // available if XML parsing fails.
                    Stream receiveStream = response.GetResponseStream();
                    StreamReader readStream = null;
                    try
                    {
                        readStream = new System.IO.StreamReader(receiveStream, Encoding.UTF8);
                    }
                    catch (Exception e)
                    {
                        TRACE("Exception allocating StreamReader sr: " + e.Message);
                    }
                    String responseString = readStream.ReadToEnd();
                    readStream.Close();
                    System.Console.WriteLine("token response: " + responseString);
                    TRACE("token response: " + responseString);

                    try
                    {
                        XmlDocument xmlResponse = null;
                        try
                        {
                            xmlResponse = new XmlDocument();
                        } catch (Exception e)
                        {
                            TRACE("Exception allocating XmlResponse (XmlDocument): " + e.Message);
                        }
                        xmlResponse.XmlResolver = null;
                        xmlResponse.LoadXml(responseString);
                        XmlNodeList response_success = xmlResponse.GetElementsByTagName(RESPONSE_SUCCESS);
                        responseString = response_success[0].InnerText;
                        System.Console.WriteLine("token status: " + responseString);
                        TRACE("token status: " + responseString);
                    }
                    catch (Exception e)
                    {
                        System.Console.WriteLine("token process response error: " + e.Message);
                        TRACE("token process response error: " + e.Message);
                    }
                    finally
                    {
                        // The finally block stores responseString, which holds the success text
                        // when parsing worked and the whole raw reply when it failed.
                        setStatus(responseString);
                    }
                }

                response.Close();

            }
            catch (Exception e)
            {
                System.Console.WriteLine("token error: " + e.Message);
                // TOKEN_SUCCESS is reported after the try statement in every case, so a failed
                // request raises TOKEN_FAIL and then TOKEN_SUCCESS.
                reportStatus(Welrodex.WelrodexStatus.TOKEN_FAIL, "Token requested.");
            }
            reportStatus(Welrodex.WelrodexStatus.TOKEN_SUCCESS, "Token requested.");
        }

        /// <summary>
        /// Returns the MAC address of the first IP-enabled adapter WMI lists with a non-null
        /// MacAddress, colons removed, so 00:1A:2B:3C:4D:5E becomes 001A2B3C4D5E. The result is
        /// cached, and null comes back when no adapter qualifies.
        /// </summary>
        private string getMacAddress()
        {
            try
            {
                if (strMacAddress == null)
                {
                    ManagementClass oMClass = null;
                    try
                    {
                        oMClass = new ManagementClass("Win32_NetworkAdapterConfiguration");
                    }
                    catch (Exception e)
                    {
                        TRACE("Exception allocating oMClass (ManagementClass): " + e.Message);
                    }
                    ManagementObjectCollection colMObj = null;
                    try
                    {
                        colMObj = oMClass.GetInstances();
                    }
                    catch (Exception e)
                    {
                        TRACE("Exception allocating colMObj (ManagementObjectCollection): " + e.Message);
                    }

                    if (colMObj != null)
                    {
                        foreach (ManagementObject objMObj in colMObj)
                        {
                            try
                            {
                                // Adapters without IP enabled are skipped, and the first
                                // qualifying address ends the loop.
                                if (!Convert.ToBoolean(objMObj["ipEnabled"])) continue;

                                if (objMObj["MacAddress"] != null)
                                {
                                    System.Console.WriteLine("mac address: " + objMObj["MacAddress"].ToString().Replace(":", ""));
                                    TRACE("mac address: " + objMObj["MacAddress"].ToString().Replace(":", ""));
                                    strMacAddress = objMObj["MacAddress"].ToString().Replace(":", "");

                                    break;
                                }
                            }
                            catch (Exception e)
                            {
                                System.Console.WriteLine("Unable to obtain Mac Address: " + e.Message);
                                // An error on one adapter is reported as MACADDRESS_ERROR and the
                                // loop moves on to the next adapter.
                                reportStatus(Welrodex.WelrodexStatus.MACADDRESS_ERROR, "Unable to obtain Mac Address: " + e.Message);
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                System.Console.WriteLine("Unable to obtain Mac Address: " + e.Message);
                reportStatus(Welrodex.WelrodexStatus.MACADDRESS_ERROR, "Unable to obtain Mac Address: " + e.Message);
            }
            return strMacAddress;
        }

        /// <summary>
        /// Reads the preferred element from welrodex.xml in the working directory. When it is
        /// non-empty, its text is used as a key into serverList to choose the license server, and
        /// an unknown key sets the server to null. Exceptions are logged and leave the server
        /// unchanged.
        /// </summary>
        private void loadConfig()
        {
            try
            {
                XmlTextReader reader = null;
                try {
                    reader = new XmlTextReader(CONFIG_FILE);
                } catch (Exception e)
                {
                    TRACE("Exception allocating reader (XmlTextReader): " + e.Message);
                }
                // A null XmlResolver stops external resources from being resolved while the file
                // is loaded.
                reader.XmlResolver = null;
                XmlDocument xmlDoc = null;
                try
                {
                    xmlDoc = new XmlDocument();
                }
                catch (Exception e)
                {
                    TRACE("Exception allocating xmlDoc (XmlDocument): " + e.Message);
                }
                xmlDoc.Load(reader);
                // Retrieve the login info and set it into the account field
                XmlNodeList licenseServerName = xmlDoc.GetElementsByTagName(PREFERRED);
                if (licenseServerName != null)
                {
                    System.Console.WriteLine("preferred: " + licenseServerName.Item(0).InnerText);
                    TRACE("preferred: " + licenseServerName.Item(0).InnerText);
                    if (licenseServerName.Item(0) != null && !("".Equals(licenseServerName.Item(0).InnerText)))
                    {
                        setLicenseServer(getUrl(licenseServerName.Item(0).InnerText));
                    }
                }
            }
            catch (Exception e)
            {
                System.Console.WriteLine("Missing or invalid optional config settings: " + e.Message);
                TRACE("Missing or invalid optional config settings: " + e.Message);
            }
        }

        /// <summary>
        /// Sends the credentials, MAC address, application and challenge as one GET and parses the
        /// XML reply. Returns true only when strStatus equals "true"; any exception sets a message
        /// and returns false without calling reportStatus.
        /// </summary>
        private bool requestLogin()
        {
            try
            {
                // This local shadows the cached field, and "missing" is sent when no MAC address
                // could be read.
                string strMacAddress = getMacAddress();
                if (strMacAddress == null)
                {
                    strMacAddress = "missing";
                }

                // A null application aborts through the catch below, returning false with this
                // text in the message.
                if (getApplication() == null)
                {
                    throw new Exception("Missing or invalid application setting.");
                }

                System.Console.WriteLine("dll app: " + getApplication());
                TRACE("dll app: " + getApplication());
                System.Console.WriteLine("licenseServer: " + getLicenseServer());
                TRACE("licenseServer: " + getLicenseServer());

                // Diagnostics only: resolves the local host name, then looks up and pings the
                // license server host. Each outcome is logged or shown, and the catches keep these
                // steps from stopping the login.
                if (netDebug != null) //start net diagnostics code block
                {
                    try
                    {
                        TRACE("Invoking Dns.GetHostName()");
                        string localHost = Dns.GetHostName();
                        TRACE("Local Host (DNS): " + localHost);
                    }
                    catch (Exception e)
                    {
                        TRACE("Dns.GetHostName() failed with exception " + e.Message);
                    }

                    try
                    {
                        TRACE("Diagnostic ping of the license server.");
                        string stripLicenseServer = getLicenseServer();
                        string host = stripLicenseServer.Replace("https://", "");
                        host = host.Replace("http://", "");
                        TRACE("Host Name: " + host);

                        try
                        {
                            TRACE("Getting ip addresses from DNS");
                            // Every address the host name resolves to is written as its own log
                            // line.
                            IPHostEntry hostEntry = Dns.GetHostByName(host);
                            foreach (IPAddress ip in hostEntry.AddressList)
                            {
                                TRACE("DNS: " + ip.ToString());
                            }
                        }
                        catch (Exception e)
                        {
                            TRACE("DNS GetHostByName failed with: " + e.Message);
                        }

                        Ping ping = new Ping();
                        PingOptions options = new PingOptions();
                        options.DontFragment = true;

                        // 32 byte ping buffer
                        string stringOf32ByteData = "aaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaa";
                        byte[] bArrayOf32ByteData = System.Text.Encoding.ASCII.GetBytes(stringOf32ByteData);

                        // A single echo request with a 1000 ms timeout and a 32-byte payload
                        // marked do-not-fragment.
                        int timeout = 1000;
                        TRACE("sending the ping to " + host);
                        PingReply reply = ping.Send(host, timeout, bArrayOf32ByteData, options);

                        if (reply.Status == IPStatus.Success)
                        {
                            TRACE("diagnostic ping succeeded!");

                            Console.WriteLine("Address: {0}", reply.Address.ToString());
                            Console.WriteLine("RoundTrip time: {0}", reply.RoundtripTime);
                            Console.WriteLine("Time to live: {0}", reply.Options.Ttl);
                            Console.WriteLine("Don't fragment: {0}", reply.Options.DontFragment);
                            Console.WriteLine("Buffer size: {0}", reply.Buffer.Length);

                            TRACE("Address: " + reply.Address.ToString());
                            TRACE("RoundTrip time: " + reply.RoundtripTime);
                            TRACE("Time to live: " + reply.Options.Ttl);
                            TRACE("Don't fragment: " + reply.Options.DontFragment);
                            TRACE("Buffer size: " + reply.Buffer.Length);
                        }
                        else
                        {
                            MessageBox.Show("Diagnostic ping of " + host + " failed with reply status " + reply.Status + ".");
                            TRACE("Diagnostic ping of " + host + " failed with reply status " + reply.Status + ".");
                        }
                        TRACE("diagnostic ping finished");
                    }
                    catch (Exception e)
                    {
                        TRACE("Diagnostic ping exception: " + e.Message);
                        MessageBox.Show("Diagnostic ping exception: " + e.Message);
                    }
                }
                //end net diagnostics code block

                //start diagnostics
                String loginURL = getLicenseServer() + LOGIN + "&mac=" + strMacAddress + "&app_version=" + getClientVersion()
                    + "&application=" + getApplication() + "&account=" + getAccount() + "&login=" + getLogin() 
                    + "&password=" + getPassword() + "&requestid=" + getChallengeResponse() 
                    + "&login=" + strLogin + "&sequence=" + sequence + "&dll=" + strDllVersion;

                // This copy, with password and requestid replaced by asterisks, is the only form
                // of the URL written to the console and log before the request is made.
                String loginURLMasked = getLicenseServer() + LOGIN + "&mac=" + strMacAddress + "&app_version=" + getClientVersion() 
                    + "&application=" + getApplication() + "&account=" + getAccount() + "&login=" + getLogin() 
                    + "&password=******&requestid=******&login=" + strLogin + "&sequence=" + sequence + "&dll=" + strDllVersion;      
                Console.WriteLine("loginURL: " + loginURLMasked);
                TRACE("loginURL: " + loginURLMasked);

                //end diagnostics

                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(loginURL);

                //start diagnostics
                request.Method = REQUEST_GET;
                request.ContentType = "text/xml";

                string finalReq = null;
                // The request URI is masked again for the trace. requestid comes after password in
                // the URI, so cutting it first leaves the password offsets computed beforehand
                // valid.
                string reqString = request.RequestUri.ToString();
          
                // masking password
                int positionOfPassWordStart = reqString.IndexOf("password=");
                positionOfPassWordStart += "password=".Length;
                // The end is the character before the next '&'. For "password=abc&requestid", the
                // start points at 'a', the end at 'c', and the length is 3.
                int positionOfPassWordEnd = reqString.IndexOf("&", positionOfPassWordStart) - 1;
                int lengthOfPwString = positionOfPassWordEnd - positionOfPassWordStart + 1;

                // masking requestID
                int positionOfRequestStart = reqString.IndexOf("requestid=");
                positionOfRequestStart += "requestid=".Length;
                int positionOfRequestEnd = reqString.IndexOf("&", positionOfRequestStart) - 1;
                int lengthOfRequestString = positionOfRequestEnd - positionOfRequestStart + 1;

                finalReq = reqString;
                finalReq = finalReq.Remove(positionOfRequestStart, lengthOfRequestString);
                finalReq = finalReq.Insert(positionOfRequestStart, "******");

                finalReq = finalReq.Remove(positionOfPassWordStart, lengthOfPwString);
                finalReq = finalReq.Insert(positionOfPassWordStart, "******");

                TRACE("Created web request: " + finalReq);
                TRACE("request timeout: " + request.Timeout);
                TRACE("invoking request.GetResponse()");
                //end diagnostics

                HttpWebResponse response = (HttpWebResponse)request.GetResponse();
                TRACE("just returned from request.GetResponse()");
                // The sequence advances only once a response has been obtained.
                sequence += 1;
                TRACE("finished incrementing sequence");
                SaveStatus();
                TRACE("just before if(response.HaveResponse ...");
                // HaveResponse and a non-null response guard the parsing. Error HTTP status codes
                // normally surface earlier as a WebException from GetResponse.
                if (request.HaveResponse == true && response != null)
                {
                    TRACE("processing response");
                    // A reply resets the error code and message, so values from an earlier attempt
                    // do not linger.
                    status = 0;
                    strMessage = "";
                    TRACE("invoking response.GetResponseStream()");

                    Stream receiveStream = response.GetResponseStream();
                    TRACE("returning from response.GetResponseStream()");
                    StreamReader readStream = null;
                    try
                    {
                        TRACE("new StreamReader");
                        readStream = new StreamReader(receiveStream, Encoding.UTF8);
                    }
                    catch (Exception e)
                    {
                        TRACE("Exception allocating sr (StreamReader): " + e.Message);
                    }
                    String responseString = readStream.ReadToEnd();
                    readStream.Close();

                    //start diagnostic copy of responseString for logging
                    String responseStringMasked = null;
                    String stringiter = responseString;
                    responseStringMasked = stringiter;

                    // If the string is not found, the IndexOf method returns -1.
                    TRACE("removing requestid from log string");
                    // Masks the first requestid element's text in the copy written to the log;
                    // responseString keeps the real value for parsing.
                    int positionOfRequestStart2 = stringiter.IndexOf("<requestid>");
                    if (positionOfRequestStart2 == -1)
                    {
                        TRACE("Did not find <requestid> tag");
                    }
                    else
                    {
                        TRACE("Found <requestid> tag");
                        positionOfRequestStart2 += "<requestid>".Length;
                        // For "<requestid>XYZ</requestid>" the start lands on 'X' and the end on
                        // 'Z', and those three characters are replaced with asterisks.
                        int positionOfRequestEnd2 = stringiter.IndexOf("</requestid>", positionOfRequestStart2) - 1;
                        int lengthOfRequestString2 = positionOfRequestEnd2 - positionOfRequestStart2 + 1;
                        responseStringMasked = responseStringMasked.Remove(positionOfRequestStart2, lengthOfRequestString2);
                        responseStringMasked = responseStringMasked.Insert(positionOfRequestStart2, "******");
                        TRACE("Done removing requestid value from log string");
                    }
                    TRACE("login response: " + responseStringMasked);

                    XmlDocument xmlResponse = null;
                    try
                    {
                        TRACE("new XmlDocument()");
                        xmlResponse = new XmlDocument();
                    }
                    catch (Exception e)
                    {
                        TRACE("Exception allocating xmlResponse (XmlDocument): " + e.Message);
                    }
                    xmlResponse.XmlResolver = null;
                    xmlResponse.LoadXml(responseString);
                    // Retrieve login response node
                    XmlNodeList response_success = xmlResponse.GetElementsByTagName(RESPONSE_SUCCESS);
                    // strStatus gets the success element text, and this value alone decides the
                    // method's return value.
                    responseString = response_success[0].InnerText;
                    System.Console.WriteLine("login status: " + responseString);
                    TRACE("login status: " + responseString);
                    setStatus(responseString);
                    // Grab the error message if there is one
                    XmlNodeList response_message = xmlResponse.GetElementsByTagName("message");
                    // When a message element exists, responseString is replaced by its text, so
                    // the session test that follows compares the message text with "true".
                    // Otherwise responseString still holds the success text.
                    if (response_message != null && response_message[0] != null)
                    {
                        responseString = response_message[0].InnerText;
                        System.Console.WriteLine("login message: " + responseString);
                        TRACE("login message: " + responseString);
                        setMessage(responseString);
                    }
                    else
                    {
                        System.Console.WriteLine("login message is null.");
                        TRACE("login message is null.");
                    }

                    // Grab session-id
                    if ("true".Equals(responseString))
                    {
                        // On the session branch the reply must contain sessionid, marketing-url,
                        // max-inconectivity, shutdown-grace-period, requestid and e2ps elements.
                        // Reading InnerText of a missing one throws, and the catch returns false.
                        XmlNodeList session_id = xmlResponse.GetElementsByTagName(SESSION_ID);
                        setSessionId(session_id[0].InnerText);
                        TRACE("Session id is: " + session_id[0].InnerText);
                        save_sessionId = session_id[0].InnerText;
                        TRACE("save_sessionId set to: " + save_sessionId);
                        // Grab URL for marketing
                        XmlNodeList response_marketing = xmlResponse.GetElementsByTagName(MARKETING_URL);
                        if (response_marketing != null)
                        {
                            setServer2(response_marketing[0].InnerText);
                            TRACE("Marketing URL is: " + response_marketing[0].InnerText);
                        }
                        // Grab max allowable inactivity timeout
                        XmlNodeList response_maxInactivity = xmlResponse.GetElementsByTagName(MAX_INCONECTIVITY);
                        if (response_maxInactivity != null)
                        {
                            // The server's inactivity limit is parsed and logged, then replaced by
                            // 120 just below. With that limit, the second ping request exception
                            // reaches it.
                            setInactivity(System.Int32.Parse(response_maxInactivity[0].InnerText));
                        }
                        System.Console.WriteLine("maxInactivity set to: " + getInactivity());
                        TRACE("maxInactivity set to: " + getInactivity());
                        setInactivity(120);
                        // Grab grace period for shutdown
                        XmlNodeList response_shutdown = xmlResponse.GetElementsByTagName(TSHUTDOWN);
                        if (response_shutdown != null)
                        {
                            // Grace period in the same units the ping counter adds, which is 60
                            // per unsuccessful reply.
                            setGracePeriod(System.Int32.Parse(response_shutdown[0].InnerText));
                        }
                        // Grab challenge
                        XmlNodeList response_challenge = xmlResponse.GetElementsByTagName(REQUEST_ID);
                        if (response_challenge != null)
                        {
                            // The new challenge replaces the one just sent and is used on the next
                            // login.
                            setChallengeBlock(response_challenge[0].InnerText);
                        }
                        // Grab e2p fields
                        XmlNodeList response_e2ps = xmlResponse.GetElementsByTagName(E2PS);
                        int count = response_e2ps[0].ChildNodes.Count;
                        // Fields are built only when the list does not exist yet, so a second
                        // login without reset keeps the first list and its entered values.
                        if (e2ps == null)
                        {
                            try
                            {
                                e2ps = new ArrayList();
                            }
                            catch (Exception e)
                            {
                                TRACE("Exception allocating e2ps (ArrayList): " + e.Message);
                            }

                            // for each field, create object and put them into list
                            IEnumerator ienum = response_e2ps[0].ChildNodes.GetEnumerator();
                            // Indexes start at 1 and follow document order. They drive the form
                            // layout and become the e2pN parameter names in requestE2P.
                            int i = 1;
                            while (ienum.MoveNext())
                            {
                                XmlNode node = (XmlNode)ienum.Current;
                                E2pField e2pField = null;
                                try
                                {
                                    // The label and required attributes are read directly, and the
                                    // exact text "true" in required marks the field as required.
                                    e2pField = new E2pField(i, node.Attributes["label"].InnerText,
                                            "true".Equals(node.Attributes["required"].InnerText));

                                }
                                catch (Exception e)
                                {
                                    TRACE("Exception allocating e2p (E2pField): " + e.Message);
                                }
                                // min and max are optional attributes, and absent ones leave
                                // E2pField's own settings untouched.
                                if (node.Attributes["min"] != null)
                                {
                                    e2pField.setMin(System.Convert.ToInt32(node.Attributes["min"].InnerText));
                                }
                                if (node.Attributes["max"] != null)
                                {
                                    e2pField.setMax(System.Convert.ToInt32(node.Attributes["max"].InnerText));
                                }
                                ArrayList valuelist = null;
                                try
                                {
                                    valuelist = new ArrayList();
                                }
                                catch (Exception e)
                                {
                                    TRACE("Exception allocating valuelist (ArrayList): " + e.Message);
                                }
                                // Every non-empty child text becomes a choice, and the first one
                                // also becomes the value when the field has none yet. Children
                                // "A", "", "B" give choices A and B with value A.
                                IEnumerator inneriter = node.ChildNodes.GetEnumerator();
                                while (inneriter.MoveNext())
                                {
                                    XmlNode childnode = (XmlNode)inneriter.Current;
                                    if (!"".Equals(childnode.InnerText))
                                    {
                                        if (e2pField.getValue() == null)
                                        {
                                            e2pField.setValue(childnode.InnerText);
                                            System.Console.WriteLine("set value: " + childnode.InnerText);
                                            TRACE("set value: " + childnode.InnerText);
                                        }
                                        valuelist.Add(childnode.InnerText);
                                    }
                                }
                                e2pField.setValues(valuelist);
                                e2ps.Add(e2pField);
                                i += 1; //increment index of e2ps list by 1
                            }
                        }
                    }
                    else
                    {
                        // Grab error code
                        XmlNodeList response_error_code = xmlResponse.GetElementsByTagName(RESPONSE_ERROR_CODE);
                        if (response_error_code != null && response_error_code[0] != null)
                        {
                            // error_code becomes the login error returned by getLoginError.
                            status = System.Convert.ToInt32(response_error_code[0].InnerText);
                        }

                        // Grab action code
                        XmlNodeList response_action = xmlResponse.GetElementsByTagName(ACTION);

                        // if this is an upgrade check the error code
                        if (response_action != null && response_action[0] != null
                            && UPGRADE_ACTION.Equals(response_action[0].InnerText))
                        {

                            // Upgrade path: download-dll-url is stored in strServer1, and
                            // upgradeWelrodexDLL fetches it relative to the license server. The
                            // outcome is reported, while the method's return still depends only on
                            // strStatus.
                            XmlNodeList downloadURL = xmlResponse.GetElementsByTagName(DOWNLOAD_DLL_URL);
                            if (downloadURL != null)
                            {
                                System.Console.WriteLine("upgrading welrodex dll...");
                                TRACE("upgrading welrodex dll...");
                                strServer1 = downloadURL[0].InnerText;
                                if (upgradeWelrodexDLL())
                                {
                                    setMessage("Application has been updated, please restart.");
                                    reportStatus(Welrodex.WelrodexStatus.UPDATE_SUCCESS, "welrodex dll updated.");
                                }
                                else
                                {
                                    setMessage("Application update failed.");
                                    reportStatus(Welrodex.WelrodexStatus.UPDATE_FAIL, "welrodex dll update failed.");
                                }
                            }
                        }
                    }
                }

                response.Close();
            }
            catch (Exception e)
            {
                // Any exception in the request or parsing lands here. The message is exposed
                // through getMessage, and the host gets no status callback for this failure.
                System.Console.WriteLine("error: " + e.StackTrace);
                TRACE("error: " + e.StackTrace);
                setMessage("Unable to login to Welrodex license server: " + e.Message);
                return false;
            }

            // Reports LOGIN_SUCCESS or LOGIN_FAIL from strStatus and returns the same test.
            reportStatus("true".Equals(getStatus()) ? Welrodex.WelrodexStatus.LOGIN_SUCCESS : Welrodex.WelrodexStatus.LOGIN_FAIL,
                "Login request status: " + getStatus());
            return "true".Equals(getStatus());
        }

        /// <summary>
        /// Sends the logout request and stores the reply's success text in strStatus. The finally
        /// block stops the ping clock whether or not parsing worked.
        /// </summary>
        private void requestLogout()
        {
            try
            {
                System.Console.WriteLine("logoutURL: " + getLicenseServer() + LOGOUT + getSessionId());
                // save_sessionId is only traced; the request itself uses strSessionId.
                TRACE("save_sessionId is (logout): " + save_sessionId);

                string requestUri = getLicenseServer() + LOGOUT + getSessionId() + "&login=" + strLogin
                    + "&sequence=" + sequence + "&dll=" + strDllVersion;
                TRACE(" logout request: " + requestUri);
                TRACE("save_sessionId is (logout): " + save_sessionId);
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(requestUri);
                request.Method = REQUEST_GET;
                request.ContentType = "text/xml";
                HttpWebResponse response = (HttpWebResponse)request.GetResponse();
                sequence += 1;
                SaveStatus();
                if (request.HaveResponse == true && response != null)
                {
                    Stream receiveStream = response.GetResponseStream();
                    StreamReader readStream = null;
                    try
                    {
                        readStream = new StreamReader(receiveStream, Encoding.UTF8);
                    }
                    catch (Exception e)
                    {
                        TRACE("Exception allocating sr (StreamReader): " + e.Message);
                    }
                    String responseString = readStream.ReadToEnd();
                    readStream.Close();
                    System.Console.WriteLine("logout response: " + responseString);
                    TRACE("logout response: " + responseString);

                    try
                    {
                        XmlDocument xmlResponse = null;
                        try
                        {
                            xmlResponse = new XmlDocument();
                        }
                        catch (Exception e)
                        {
                            TRACE("Exception allocating xmlResponse (XmlDocument): " + e.Message);
                        }
                        xmlResponse.XmlResolver = null;
                        xmlResponse.LoadXml(responseString);
                        XmlNodeList response_success = xmlResponse.GetElementsByTagName(RESPONSE_SUCCESS);
                        responseString = response_success[0].InnerText;
                        System.Console.WriteLine("logout status: " + responseString);
                        TRACE("logout status: " + responseString);
                    }
                    catch (Exception e)
                    {
                        System.Console.WriteLine("logout process response error: " + e.Message);
                        TRACE("logout process response error: " + e.Message);
                    }
                    finally
                    {
                        TRACE("stopping and clearing clock object");
                        // Stops and releases the ping timer, so no further pings are sent for this
                        // session.
                        clock.Stop();
                        clock.Dispose();
                        clock = null;

                        setStatus(responseString);
                    }
                }

                response.Close();

            }
            catch (Exception e)
            {
                // Request errors show a message box and report LOGOUT_FAIL. Execution then
                // continues to the file deletion and the LOGOUT_SUCCESS report below.
                MessageBox.Show("logout error: " + e.Message);
                reportStatus(Welrodex.WelrodexStatus.LOGOUT_FAIL, "Logout requested.");
            }

            // File.Delete does not throw when the file is absent; the path is relative to the
            // working directory.
            System.IO.File.Delete("WelrodexState.txt");
            reportStatus(Welrodex.WelrodexStatus.LOGOUT_SUCCESS, "Logout success.");
        }

        /// <summary>
        /// Sends the values collected from the form, one parameter per field named e2p plus its
        /// index, such as e2p1=Sales&amp;e2p2=West. The outcome is stored only in strStatus.
        /// </summary>
        private void requestE2P()
        {
            string requestUri = getLicenseServer() + E2P + getSessionId() + "&login=" + strLogin
                + "&sequence=" + sequence + "&dll=" + strDllVersion;

            foreach (Object o in e2ps)
            {
                E2pField e2pField = (E2pField)o;
                // A field whose value is null contributes an empty value, because string
                // concatenation treats null as empty text.
                requestUri = requestUri + "&e2p" + e2pField.getIndex() + "=" + e2pField.getValue();
            }

            System.Console.WriteLine("e2pURL: " + requestUri);
            TRACE("e2pURL: " + requestUri);
            HttpWebRequest request;
            HttpWebResponse response;
            try
            {
                request = (HttpWebRequest)WebRequest.Create(requestUri);
                request.Method = REQUEST_GET;
                request.ContentType = "text/xml";
                response = (HttpWebResponse)request.GetResponse();
                sequence += 1;
                SaveStatus();
                if (request.HaveResponse == true && response != null)
                {
                    Stream receiveStream = response.GetResponseStream();
                    StreamReader readStream = null;
                    try
                    {
                        readStream = new StreamReader(receiveStream, Encoding.UTF8);
                    }
                    catch (Exception e)
                    {
                        TRACE("Exception allocating sr (StreamReader): " + e.Message);
                    }
                    String responseString = readStream.ReadToEnd();
                    readStream.Close();
                    System.Console.WriteLine("e2p response: " + responseString);
                    TRACE("e2p response: " + responseString);

                    try
                    {
                        XmlDocument xmlResponse = new XmlDocument();
                        xmlResponse.XmlResolver = null;
                        xmlResponse.LoadXml(responseString);
                        XmlNodeList response_success = xmlResponse.GetElementsByTagName(RESPONSE_SUCCESS);
                        responseString = response_success[0].InnerText;
                        System.Console.WriteLine("e2p status: " + responseString);
                        TRACE("e2p status: " + responseString);
                    }
                    catch (Exception e)
                    {
                        System.Console.WriteLine("e2p error: " + e.Message);
                        TRACE("e2p error: " + e.Message);
                    }
                    finally
                    {

                        setStatus(responseString);
                    }
                }
                response.Close();
            }
            catch (Exception e)
            {
                System.Console.WriteLine("error in requesting e2p fields: " + e.Message);
                TRACE("error in requesting e2p fields: " + e.Message);
                // A request failure leaves the exception message in strStatus instead of a success
                // flag.
                setStatus(e.Message);
            }
        }//END requestE2P
            

        /// <summary>
        /// Runs on each clock tick. It sends a ping and, when a module file is set, writes an
        /// encrypted copy of the raw reply to it. It then reports PING_SUCCESS or a grace-period
        /// failure, or an inactivity failure when the request itself fails.
        /// </summary>
        private void requestPing()
        {
            // This local shadows the class field. It stays 0, which has no named WelrodexStatus
            // value, if parsing the reply throws, and that 0 is what gets reported.
            WelrodexStatus status = 0;
            LoadStatus();
            try
            {
                System.Console.WriteLine("pingURL: " + getLicenseServer() + PING + getSessionId());
                string requestUri = getLicenseServer() + PING + getSessionId()
                    + "&login=" + strLogin + "&sequence=" + sequence + "&dll=" + strDllVersion;
                TRACE("pingURL: " + getLicenseServer() + PING + getSessionId()  
                    + "&login=" + strLogin + "&sequence=" + sequence + "&dll=" + strDllVersion);
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(requestUri);
                TRACE("creating web request: " + request.RequestUri);
                request.Method = REQUEST_GET;
                request.ContentType = "text/xml";
                HttpWebResponse response = (HttpWebResponse)request.GetResponse();
                sequence += 1;
                SaveStatus();

                if (request.HaveResponse == true && response != null)
                {
                    Stream receiveStream = response.GetResponseStream();
                    StreamReader readStream = null;
                    try
                    {
                        readStream = new StreamReader(receiveStream, Encoding.UTF8);
                    }
                    catch (Exception e)
                    {
                        TRACE("Exception allocating sr (StreamReader): " + e.Message);
                    }
                    String responseString = readStream.ReadToEnd();
                    readStream.Close();
                    System.Console.WriteLine("ping response: " + responseString);
                    TRACE("ping response: " + responseString);

                    try
                    {
                        // This first parse only logs and assigns to ret, so responseString still
                        // holds the whole XML when the notification message is built below.
                        string ret = null;
                        TRACE("Extracting status info from xml response");
                        XmlDocument xmlResponse = new XmlDocument();
                        xmlResponse.XmlResolver = null;
                        xmlResponse.LoadXml(responseString);
                        XmlNodeList response_success = xmlResponse.GetElementsByTagName(RESPONSE_SUCCESS);
                        ret = response_success[0].InnerText;
                        System.Console.WriteLine("ping status: " + ret);
                        TRACE("ping status: " + ret);
                    }
                    catch (Exception e)
                    {
                        System.Console.WriteLine("ping response error: " + e.Message);
                        TRACE("ping response error: " + e.Message);
                    }

                    // The notification file holds the encrypted ping reply
                    if (strModuleName != null)
                    {
                        ASCIIEncoding textConverter = null;
                        try
                        {
                            textConverter = new ASCIIEncoding();
                        }
                        catch (Exception e)
                        {
                            TRACE("Exception allocating textConverter (ASCIIEncoding): " + e.Message);
                        }

                        string notificationFile = strModuleName;
                        // miliSeconds receives TotalSeconds since the Unix epoch, including a
                        // fraction, such as 1700000000.5, and is written between angle brackets.
                        TimeSpan span = DateTime.UtcNow - new DateTime(1970, 1, 1, 0, 0, 0);
                        double miliSeconds = span.TotalSeconds;

                        Random myRandom = null;
                        try
                        {
                            myRandom = new Random();
                        }
                        catch (Exception e)
                        {
                            TRACE("Exception allocating myRandom (Random): " + e.Message);
                        }
                        byte[] random_padding = null;
                        try
                        {
                            random_padding = new byte[5];
                        }
                        catch (Exception e)
                        {
                            TRACE("Exception allocating random_padding (byte[5]): " + e.Message);
                        }
                        myRandom.NextBytes(random_padding);
                        // Layout before encryption: five random characters, then <seconds>, then
                        // five more random characters, then the full reply XML.
                        string message = "<" + miliSeconds + ">" + textConverter.GetString(random_padding) + responseString;
                        byte[] prefix = null;
                        try
                        {
                            prefix = new byte[5];
                        }
                        catch (Exception e)
                        {
                            TRACE("Exception allocating prefix (byte[5]): " + e.Message);
                        }
                        myRandom.NextBytes(prefix);
                        message = textConverter.GetString(prefix) + message;
                        byte[] ping_hash = textConverter.GetBytes(message);

                        RijndaelManaged AesCipher = null;
                        try
                        {
                            AesCipher = new RijndaelManaged();
                        }
                        catch (Exception e)
                        {
                            TRACE("Exception allocating AesCipher (RijndaelManaged): " + e.Message);
                        }
                        // Same cipher settings and key source as the login notification.
                        // CreateEncryptor without arguments uses the Key and IV just assigned.
                        AesCipher.KeySize = 128;
                        AesCipher.BlockSize = 128;
                        AesCipher.Mode = CipherMode.CBC;
                        AesCipher.Padding = PaddingMode.PKCS7;

                        // must be the same length as the key size above
                        string Password = "PLACEHOLDER_KEY!";

                        AesCipher.Key = textConverter.GetBytes(Password);
                        AesCipher.IV = textConverter.GetBytes(Password);
                        ICryptoTransform CipherEncryptor = AesCipher.CreateEncryptor();

                        byte[] cipherBlock = CipherEncryptor.TransformFinalBlock(ping_hash, 0, ping_hash.Length);

                        // Deleting first in the else branch gives the same result as overwriting,
                        // since WriteAllBytes truncates an existing file.
                        if (!File.Exists(notificationFile))
                        {
                            // if the file doesn't exist then create it
                            TRACE("requestPing::Creating and writing to existing notification file: " + notificationFile);
                            File.WriteAllBytes(notificationFile, cipherBlock);
                        }
                        else
                        {
                            TRACE("requestPing::Writing to notification file: " + notificationFile);
                            File.Delete(notificationFile);
                            File.WriteAllBytes(notificationFile, cipherBlock);
                        }
                    }

                    try
                    {
                        TRACE("Trying to parse ping response xml code: " + responseString);
                        XmlDocument xmlResponse = null;
                        try
                        {
                            xmlResponse = new XmlDocument();
                        }
                        catch (Exception e)
                        {
                            TRACE("Exception allocating xmlResponse (XmlDocument): " + e.Message);
                        }
                        TRACE("About to call LoadXml method");
                        xmlResponse.XmlResolver = null;
                        xmlResponse.LoadXml(responseString);
                        TRACE("About to call GetElementsByTagName(RESPONSE_SUCCESS)");
                        XmlNodeList response_success = xmlResponse.GetElementsByTagName(RESPONSE_SUCCESS);
                        responseString = response_success[0].InnerText;
                        System.Console.WriteLine("ping status: " + responseString);
                        TRACE("ping status: " + responseString);
                        // Any successfully parsed reply starts as PING_SUCCESS, and a success text
                        // other than "true" turns it into a failure code.
                        status = WelrodexStatus.PING_SUCCESS;

                        if (!("true".Equals(responseString)))
                    {
                        // Each unsuccessful reply adds 60. With a grace period of 180, the first
                        // two give PING_FAIL_GRACEPERIOD and the third, at 180, gives
                        // PING_FAIL_EXPIRED.
                        gracePeriodCount += 60;
                        if (gracePeriodCount >= getGracePeriod())
                        {
                            status = WelrodexStatus.PING_FAIL_EXPIRED;
                        }
                        else
                        {
                            status = WelrodexStatus.PING_FAIL_GRACEPERIOD;
                        }
                    }
                }
                catch (Exception e)
                {
                    System.Console.WriteLine("ping response error: " + e.Message);
                    TRACE("ping response error: " + e.Message);
                }
                finally
                {
                    // strStatus gets the success text, or the raw reply if parsing threw.
                    setStatus(responseString);
                }
            }

               // Obligatory close.
            response.Close();

            // Reached only when a response arrived, so request failures are reported by the catch
            // below instead.
            reportStatus(status, "ping requested.");
        }
        catch(Exception e)
        {
            System.Console.WriteLine("ping error: " + e.Message);

            TRACE("ping error: " + e.Message);
            // Request errors count toward inactivity. With the limit of 120 set at login, the
            // first exception reports PING_FAIL_INACTIVITY at 60 and the second reports
            // PING_FAIL_EXPIRED at 120.
            inactivityCount += 60;

            if (inactivityCount >= getInactivity())
            {
                reportStatus(Welrodex.WelrodexStatus.PING_FAIL_EXPIRED, "ping request failed.");
            }
            else
            {
                reportStatus(Welrodex.WelrodexStatus.PING_FAIL_INACTIVITY, "ping request failed.");
            }
        }
    }

        /// <summary>
        /// Clock handler. The sender check ignores ticks from any other timer wired to this method.
        /// </summary>
        private void OnTimedEvent(Object obj, EventArgs e)
        {
            if (obj == clock)
            {
                requestPing();
            }
        }

        /// <summary>
        /// Heartbeat for the debug log; it only traces that the monitor timer still ticks.
        /// </summary>
        private void _MonitorTick(Object obj, EventArgs e)
        {
            if (obj == monitor)
            {
                TRACE("monitor tick");
            }
        }

        /// <summary>
        /// Timestamps the message and passes the code and line to both host callbacks. When
        /// debugging is on, it also appends the line to the log file, ignoring write errors.
        /// </summary>
        private void reportStatus(Welrodex.WelrodexStatus status, String msg) {

            String newLine =
                DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToLongTimeString() + ": " + msg + Environment.NewLine;

            callbackUpdate(status, newLine);
            if (debugLevel != null)
            {
                try
                {
                    System.IO.File.AppendAllText(WELRODEX_LOG, newLine);
                }
                catch (Exception)
                {

                }
            }
        }

        /// <summary>
        /// Does nothing unless debugLevel is set. Otherwise it appends a timestamped line to the
        /// per-process log and notes working directory changes.
        /// </summary>
        private void TRACE(String msg)
        {
            DialogResult result = DialogResult.No;
            if (debugLevel != null)
            {

                try
                {
                    System.IO.File.AppendAllText(WELRODEX_LOG, "Welrodex DLL Debug Trace: " + DateTime.Now.ToShortDateString() + " "
                        + DateTime.Now.ToLongTimeString() + ": " + msg + Environment.NewLine);
                }
                catch (Exception e)
                {
                    // On a write failure the user is asked whether to keep seeing such popups.
                    // Answering No sets loggingEnabled, which suppresses further prompts for this
                    // instance.
                    if (loggingEnabled == false)
                    {
                        result = MessageBox.Show("Exception writing to log file: " + e.Message + "Do you want to continue to see Log Error Popups?",
                            "Log Error", MessageBoxButtons.YesNo);
                        if (result == DialogResult.No)
                        {
                            loggingEnabled = true;
                        }
                        else
                        {
                            loggingEnabled = false;
                        }
                    }
                }

                try
                {
                    // prevWorkDir starts null, so the first trace of each instance also writes the
                    // working directory.
                    newWorkDir = System.Environment.CurrentDirectory.ToString();
                    if (newWorkDir != prevWorkDir)
                    {
                        System.IO.File.AppendAllText(WELRODEX_LOG, "Welrodex DLL Debug Trace: Working Directory Changed to: "
                            + newWorkDir + Environment.NewLine);
                        prevWorkDir = newWorkDir;
                    }
                }
                catch (Exception) { }
        }
        }

        /// <summary>
        /// Returns the current local time of day as text, such as 14:05:09.1234567.
        /// </summary>
        public string TimeNow()
        {
            return DateTime.Now.TimeOfDay.ToString();
        }

        /// <summary>
        /// Registers the COM object that callbackUpdate calls for each status; a later call
        /// replaces it.
        /// </summary>
        public void StartNotifying(IStatusUpdate regStatusUpdatedCallback)
        {
            TRACE("(possible COM or .NET call)StartNotifying() invoked...");
            statusUpdatedCallback = regStatusUpdatedCallback;
        }

        /// <summary>
        /// After this, status changes reach only statusUpdated event subscribers.
        /// </summary>
        public void StopNotifying()
        {
            TRACE("(possible COM or .NET call)StopNotifying() invoked...");
            statusUpdatedCallback = null;
        }

        /// <summary>
        /// Delivers one status to the COM callback first and then to the .NET event, passing the
        /// enum as its integer value, so LOGIN_FAIL arrives as -1. Either receiver may be absent.
        /// </summary>
        public void callbackUpdate(Welrodex.WelrodexStatus status, String msg)
        {
            TRACE("(possible COM or .NET call)callbackUpdate() invoked with status <"
                + Convert.ToString(status) + "> and msg <" + msg + ">");

            // Logs the calling thread's apartment state, since the COM callback is invoked on this
            // same thread.
            String threadingModel = Thread.CurrentThread.GetApartmentState().ToString();
            TRACE("Threading Model: " + threadingModel + Environment.NewLine);

            if (statusUpdatedCallback != null)
            {
                TRACE("Invoking statusUpdatedCallback...");
                statusUpdatedCallback.StatusUpdated((int)status, msg);
            }
            else
            {
                TRACE("statusUpdatedCallback is null");
            }

            if (statusUpdated != null)
            {
                TRACE("Invoking statusUpdated (event handler)...");
                statusUpdated((int)status, msg);
            }
            else
            {
                TRACE("statusUpdated is null");
            }

        }

        // downloads updated Welrodex files from the server 
        private bool upgradeWelrodexDLL()
        {

            // Downloads a replacement library from the license server plus strServer1 and renames
            // the current file to a backup with a tick-count suffix. It then writes the new bytes
            // and returns true once they are written. On any exception it restores the backup if
            // one exists.
            int threshold = 10000;
            bool downloadSize = false;
            // The tick suffix makes each backup name distinct, giving a name such as
            // Zaldarix.dll.638123456789012345.
            string backupDLL = WELRODEX_DLL + "." + DateTime.Now.Ticks.ToString();

            try
            {
                // Paths are relative to the working directory, so the file replaced is the one
                // found there, which need not be the one loaded.
                FileInfo localDLLFileInfo = new FileInfo(WELRODEX_DLL);

                byte[] dllBuffer;

                WebClient download = new WebClient();
                System.Console.WriteLine("upgrading from: " + getLicenseServer() + "/" + getServer1());
                TRACE("upgrading from: " + getLicenseServer() + "/" + getServer1());
                dllBuffer = download.DownloadData(getLicenseServer() + "/" + getServer1());

                // An empty or null download leaves the current file in place and returns false.
                if (dllBuffer != null && dllBuffer.Length > 0)
                {
                    System.Console.WriteLine("update size: " + dllBuffer.Length);
                    TRACE("update size: " + dllBuffer.Length);

                    // MoveTo throws if the current file does not exist, which sends control to the
                    // catch before anything is written.
                    localDLLFileInfo.MoveTo(backupDLL);
                    FileStream dllStream = new FileStream(WELRODEX_DLL, FileMode.Create);

                    //writing to file
                    dllStream.Write(dllBuffer, 0, dllBuffer.Length);
                    dllStream.Close();

                    //we know the file exists, but we need to be sure it's accessible
                    int count = 0;

                    // Waits at most ten rounds. count grows by 1000 toward the 10000 threshold
                    // while each round sleeps 5 seconds, so the wait can last up to 50 seconds if
                    // the file is not visible.
                    while (!System.IO.File.Exists(WELRODEX_DLL) && count < threshold)
                    {
                        count += 1000;
                        Thread.Sleep(5000);
                    }
                    // Success is marked after the wait, whether or not the file appeared.
                    downloadSize = true;
                }
                else
                {
                    System.Console.WriteLine("updated dll not found.");
                    TRACE("updated dll not found.");
                }
            }

            catch (Exception e)
            {
                System.Console.WriteLine("error updating welrodex dll: " + e.Message);
                TRACE("error updating welrodex dll: " + e.Message);
                // Rollback: the new file is deleted and the backup is renamed back to the original
                // name.
                if (System.IO.File.Exists(backupDLL))
                {
                    System.IO.File.Delete(WELRODEX_DLL);
                    System.IO.File.Move(backupDLL, WELRODEX_DLL);
                }
            }

            // True only when non-empty data was downloaded and written without an exception.
            return downloadSize;
        }
    }
}
