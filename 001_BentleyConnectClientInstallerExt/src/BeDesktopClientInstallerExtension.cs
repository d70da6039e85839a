/*
 * Hooks a bootstrapper application's apply-begin, apply-complete and shutdown events so it can
 * prepare the machine before installation and act after it. Register must run first, because it
 * stores the application that every logging call uses and it publishes two setup variables. When
 * apply begins, running client processes are asked to shut down, any that are still running are
 * killed, and then a fixed set of licensing processes is killed. At shutdown, for install, modify,
 * repair or update actions, the configured post-install programs are started if the framework
 * check passes. Process paths come from WMI, and framework facts come from the registry.
 */
using System;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;
using Microsoft.Win32;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using WixInstallBA;
using System.Threading;
using System.Management;
using System.Reflection;

namespace Bentley.Connect.Client.Installer.Extensions
{
    class BeDesktopClientInstallerExtension : IBeBootstrapperApplication
    {
        #region Fields
        /// <summary>
        /// Cache for ExtensionName; null means the name has not been computed yet.
        /// </summary>
        string m_extensionName = null;
        string ExtensionName
        {
            get
            {
                if (null == m_extensionName)
                {
                    // Frame 1 is the getter's caller, which in this class is LogMessage, so the
                    // cached name is this class's own name and the stack walk runs only once.
                    StackTrace myStackTrace = new StackTrace();
                    // Get the extension name, which is the name of the class declaring the calling method.
                    m_extensionName = myStackTrace.GetFrame(1).GetMethod().DeclaringType.Name;
                    
                }
                return m_extensionName;
            }
        }
        #endregion

        #region Properties

        /// <summary>
        /// The connected BootstrapperApplication for this Extension. Connected at the time of Registration (see the Register method below).
        /// </summary>
        BootstrapperApplication Application { get; set; }

        #endregion

        /// <summary>
        /// Stores the application and subscribes the three handlers. It must be called before any
        /// other member, because LogMessage dereferences Application.Engine.
        /// </summary>
        public void Register(BootstrapperApplication baApplication)
        {
            Application = baApplication;

            // Connect to events this Extension might use for Bootstrapper coordination.
            Application.ApplyBegin += new EventHandler<ApplyBeginEventArgs>(Application_ApplyBegin);
            Application.ApplyComplete += new EventHandler<ApplyCompleteEventArgs>(baApplication_ApplyComplete);
            Application.Shutdown += new EventHandler<ShutdownEventArgs>(Application_Shutdown);

            // Log the Bootstrapper level so we can understand how the bundle was executed.
            LogMessage(LogLevel.Standard, "BENTLEY BOOTSTRAPPER REGISTER");
            // The display mode is logged as both its number and its name; the same number is then
            // saved as BeBundleUIlevel so the log and the variable can be matched.
            LogMessage(LogLevel.Standard, "Setting BeBundleUIlevel={0} ({1})", (int)Application.Command.Display, Application.Command.Display);
            // This variable is needed by the UI Extension's view model. Saving it here makes it available to both extensions.
            WixInstallBA.WixInstallBA.SetupModel.SetStringVariable("BeBundleUIlevel", string.Format("{0}", (int)Application.Command.Display));
            // Set InstallTime to a long value which can also serve as a unique identifier for your installer
            WixInstallBA.WixInstallBA.SetupModel.SetStringVariable("BeInstallTime", DateTime.Now.Ticks.ToString());
        }



        /// <summary>
        /// Customizes the Bentley Bootstrapper Application Shutdown hook.
        /// </summary>
        private void Application_Shutdown(object sender, ShutdownEventArgs e)
        {
            // Logging the display mode, the planned action and a table of every LaunchAction name
            // with its number lets the log be read without the enum definition.
            LogMessage(LogLevel.Standard, "BENTLEY BOOTSTRAPPER SHUTDOWN HOOK");
            LogMessage(LogLevel.Standard, "Detected Display Mode: \"{0}\"", Enum.GetName(typeof(Display), Application.Command.Display));
            LaunchAction action = WixInstallBA.WixInstallBA.SetupModel.PlannedAction;
            LogMessage(LogLevel.Standard, "Detected Action: \"{0}\"", Enum.GetName(typeof(LaunchAction), action));
            LogMessage(LogLevel.Standard, "PlannedAction (as int) = {0}", Convert.ToInt32(action));

            StringBuilder sb = new StringBuilder();
            // Builds one "Name (as int) = N" line for each enum value, in declaration order.
            foreach (LaunchAction item in Enum.GetValues(typeof(LaunchAction)))
            {
                sb.AppendLine(string.Format("{0} (as int) = {1}", Enum.GetName(typeof(LaunchAction), item), Convert.ToInt32(item)));
            }
            LogMessage(LogLevel.Standard, "Launch Actions \n{0}", sb.ToString());

            // only launch the post install app block when install or repair or upgrade or modify. Otherwise do not
            if (action == LaunchAction.Install || // install
                action == LaunchAction.Modify || // modify
                action == LaunchAction.Repair || // repair
                action == LaunchAction.UpdateReplace || // upgrade
                action == LaunchAction.UpdateReplaceEmbedded)
            {
                LogMessage(LogLevel.Standard, "Action sufficient to launch post install apps. Calling launch method...");
                // LaunchPostInstallApplication can still decline on its own checks: a missing
                // framework or a set NoStartPostInstall variable.
                LaunchPostInstallApplication();
            }
            else
            {
                // Any other action, for example Uninstall, ends here and launches nothing.
                LogMessage(LogLevel.Standard, "Planned Action found to be something other than needed for Post Install Apps to launch. This action will be skipped");
            }
        }



        /// <summary>
        /// Only logs; no state changes when apply completes.
        /// </summary>
        private void baApplication_ApplyComplete(object sender, ApplyCompleteEventArgs e)
        {
            LogMessage(LogLevel.Standard, "BENTLEY BOOTSTRAPPER COMPLETE");
        }

        /// <summary>
        /// Registers the licensing client API type library with RegAsm for each bitness found. The
        /// machine is treated as 64-bit when a Framework64 RegAsm exists. On 64-bit, the x86 DLL is
        /// searched for under a fixed Common Files (x86) folder and the x64 DLL under the install
        /// location. On 32-bit, the x86 DLL comes from the install location. Process.Start is not
        /// awaited, so registration may still be running when this method returns.
        /// </summary>
        void RegisterLCCom()
        {
            var dotnetx86regpath = FindRegAsm(false);
            var dotnetx64regpath = FindRegAsm(true);

            LogMessage(LogLevel.Standard, "RegAsm x86: {0}", dotnetx86regpath);
            LogMessage(LogLevel.Standard, "RegAsm x64: {0}", dotnetx64regpath);

            var is64Bit = !string.IsNullOrEmpty(dotnetx64regpath);
            LogMessage(LogLevel.Standard, "64bit system? {0}", is64Bit ? "yes" : "no");

            string installLocation = GetInstallLocation();

            var x86location = Path.Combine(is64Bit ? @"C:\Program Files (x86)\Common Files\Bentley Shared\CONNECTION Client\" : installLocation, "LicService\\Bentley.Licensing.Client.API.dll");

            LogMessage(LogLevel.Standard, "Looking for x86 API at: {0}", x86location);

            if (File.Exists(x86location))
            {
                LogMessage(LogLevel.Standard, "x86 API dll found");

                var cmdLine = string.Format(@"""{0}"" /tlb", x86location);
                LogMessage(LogLevel.Standard, cmdLine);
                Process.Start(dotnetx86regpath, cmdLine);

            }
            else
            {

                LogMessage(LogLevel.Standard, "x86 API dll not found");
            }

            if (is64Bit)
            {
                var x64location = Path.Combine(installLocation, "LicService\\Bentley.Licensing.Client.API.dll");

                LogMessage(LogLevel.Standard, "Looking for x64 API at: {0}", x64location);

                if (File.Exists(x64location))
                {
                    var cmdLine = string.Format(@"""{0}"" /tlb", x64location);
                    LogMessage(LogLevel.Standard, cmdLine);
                    Process.Start(dotnetx64regpath, cmdLine);
                }
                else
                {
                    LogMessage(LogLevel.Standard, "x64 API dll not found");
                }
            }
        }

        /// <summary>
        /// Reads the Location value under the client's Install key in HKLM, opened read-only;
        /// returns null when the key is absent.
        /// </summary>
        static string GetInstallLocation()
        {
            using (RegistryKey regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Bentley\\BentleyDesktopClient\\Install", false))
            {
                string location = null;
                if (regKey != null)
                {

                    location = regKey.GetValue("Location").ToString();
                    regKey.Close();
                }

                return location;
            }
        }

        /// <summary>
        /// Finds RegAsm.exe in the 32-bit or 64-bit framework folder; returns null when the folder,
        /// a v4* subfolder or the executable is missing.
        /// </summary>
        static string FindRegAsm(bool x64)
        {
            var dotnetdirpath = x64 ? @"C:\Windows\Microsoft.NET\Framework64\" : @"C:\Windows\Microsoft.NET\Framework\";
            if (!Directory.Exists(dotnetdirpath))
                return null;

            var di = new DirectoryInfo(dotnetdirpath);
            // Sorting by name and taking the first entry picks the lowest-named match. For
            // example, if v4.0.30319 is the only v4 folder, RegAsm.exe is looked for inside it.
            var fInfo = di.GetDirectories("v4*").OrderBy(d => d.Name).FirstOrDefault();
            if (null == fInfo)
                return null;

            string regPath = Path.Combine(fInfo.FullName, @"RegAsm.exe");
            if (File.Exists(regPath))
                return regPath;

            return null;
        }

        private void LaunchPostInstallApplication()
        {
            LogMessage(LogLevel.Standard, "In {0}...", MethodBase.GetCurrentMethod().Name);

            LogMessage(LogLevel.Standard, "{0}={1}", ".Net462OrGreater", IsNet462Installed());
            // The pending-reboot result is only logged; it does not stop the launch.
            LogMessage(LogLevel.Standard, "{0}={1}", "PendingRebootCheck", PendingRebootCheck.IsRebootPending());

            if (!IsNet462Installed())
            {
                LogMessage(LogLevel.Error, ".Net 4.6.2 or later not found");
                return;
            }

            // Any non-empty value of NoStartPostInstall suppresses launching, whatever its text.
            string noStartValue = WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("NoStartPostInstall");
            if (!string.IsNullOrEmpty(noStartValue))
            {
                LogMessage(LogLevel.Standard, "Skipping post install launch");
                return;
            }

            // Doubled backslashes are collapsed before splitting on semicolons. So
            // "C:\\A\\a.exe;C:\\B\\b.exe" yields C:\A\a.exe and C:\B\b.exe, which are launched in
            // that order. A trailing ';' produces an empty entry, which LaunchPostInstallApp
            // ignores.
            string[] apps = WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("PostInstallLaunchApplication").Replace(@"\\", @"\").Split(';');
            Array.ForEach(apps, LaunchPostInstallApp);
        }

        /// <summary>
        /// Starts one configured program. Empty entries are ignored, and any failure is logged and
        /// swallowed so the remaining entries still run.
        /// </summary>
        private void LaunchPostInstallApp(string postInstallAppLaunch)
        {
            LogMessage(LogLevel.Standard, "LaunchPostInstallApplication(\"{0}\")", postInstallAppLaunch);
            if (!string.IsNullOrEmpty(postInstallAppLaunch))
            {
                try
                {
                    string fullPath = Path.GetFullPath(postInstallAppLaunch);
                    LogMessage(LogLevel.Standard, "Configured post install application: \"{0}\".", fullPath);

                    if (!File.Exists(postInstallAppLaunch))
                    {
                        LogMessage(LogLevel.Error, "\"{0}\" application configured to launch after installation, but NOT FOUND.", fullPath);
                        return;
                    }
                    // The same argument string is passed to every program in the list.
                    string postInstallArgs = WixInstallBA.WixInstallBA.SetupModel.SafeStringVariable("PostInstallLaunchApplicationArgs");
                    LogMessage(LogLevel.Standard, "Launching: \"{0} {1}\"", fullPath, postInstallArgs ?? string.Empty);

                    Process.Start(fullPath, postInstallArgs);
                    // Half-second pause between consecutive launches.
                    Thread.Sleep(500);
                }
                catch (Exception ex)
                {
                    LogMessage(LogLevel.Error, "Error encountered launching post install application - {0}", ex.Message);
                    return;
                }
            }
        }


        /// <summary>
        /// Reads the framework Release DWORD under the v4 Full setup key. Returns false when the
        /// key is missing, and true when the value is at least 394806, the threshold this code logs
        /// as 4.6.2.
        /// </summary>
        static private bool IsNet462Installed()
        {
            using (RegistryKey regKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full", false))
            {
                if (regKey == null)
                {
                    return false;
                }
                int? releaseKey = (int)regKey.GetValue("Release");
                if (releaseKey >= 394806) return true;
                return false;
            }
        }

        /// <summary>
        /// Looks up the executable path for a process id by enumerating Win32_Process over WMI,
        /// comparing ids as strings. Returns null when no entry with a path matches or when any
        /// exception occurs.
        /// </summary>
        public string GetProcessPath(int procID)
        {
            try
            {
                string wmiQPath = @"SELECT ExecutablePath, ProcessID FROM Win32_Process";
                ManagementObjectSearcher mos = new ManagementObjectSearcher(wmiQPath);
                foreach (ManagementObject mo in mos.Get())
                {
                    object processId = mo["ProcessID"];
                    object processPath = mo["ExecutablePath"];
                    if (processPath != null && processId.ToString() == procID.ToString())
                    {
                        return processPath.ToString();
                    }
                }
            }
            catch
            {
            }

            return null;
        }

        /// <summary>
        /// Asks each running client process to exit by starting another copy of the same executable
        /// with -shutdown. Processes whose path cannot be resolved or no longer exists are skipped.
        /// Errors for one process are logged and the loop moves on.
        /// </summary>
        private void CloseCC()
        {
            LogMessage(LogLevel.Standard, "Starting CloseCC Action");

            var processName = "bentley.connect.client";
            Process[] procs = Process.GetProcessesByName(processName);
            if (procs == null)
            {
                LogMessage(LogLevel.Standard, "KillCC: No instances with name {0} are found");
            }
            else
            {
                foreach (Process proc in procs)
                {
                    try
                    {
                        Process myProcess = new Process();
                        myProcess.StartInfo.Arguments = "-shutdown";
                        string ccPath = GetProcessPath(proc.Id);
                        if (ccPath == null)
                        {
                            LogMessage(LogLevel.Standard, "Trying to Close the process failed {0}, as, cannot determine path for the process", proc.Id);
                            continue;
                        }

                        if (!File.Exists(ccPath))
                        {
                            LogMessage(LogLevel.Standard, "Trying to Close the process failed {0}, as, as path {1} do not exist", proc.Id, ccPath);
                            continue;
                        }

                        myProcess.StartInfo.FileName = ccPath;
                        myProcess.Start();
                        // Waits for the launched shutdown copy, not the original process, and
                        // returns after 15000 ms even if that copy is still running.
                        myProcess.WaitForExit((int)TimeSpan.FromSeconds(15).TotalMilliseconds);
                    }

                    catch (Exception ex)
                    {
                        LogMessage(LogLevel.Error, "Error encountered while CloseCC - {0}", ex.Message);
                    }
                }
                LogMessage(LogLevel.Standard, "Finished CloseCC Action");
            }
        }

        /// <summary>
        /// Force-terminates client processes that are still running after CloseCC. A failed kill,
        /// for example on a process that has already exited, is logged and the loop continues.
        /// </summary>
        private void KillCC()
        {
            LogMessage(LogLevel.Standard, "Starting KillCC Action");

            var processName = "bentley.connect.client";
            Process[] procs = Process.GetProcessesByName(processName);
            if (procs == null)
            {
                LogMessage(LogLevel.Standard, "KillCC: No instances with name {0} are found", processName);
            }
            else
            {
                foreach (Process proc in procs)
                {
                    try
                    {
                        LogMessage(LogLevel.Standard, "Trying to kill the process {0}", GetProcessPath(proc.Id) ?? "Cannot determine path");
                        proc.Kill();
                    }
                    catch (Exception ex)
                    {
                        LogMessage(LogLevel.Error, "Error encountered while Killing CC - {0}", ex.Message);
                    }
                }
                LogMessage(LogLevel.Standard, "Finished KillCC Action");
            }
        }

        /// <summary>
        /// Runs the same kill loop over a fixed list of licensing process names; GetProcessesByName
        /// matches names without the .exe extension.
        /// </summary>
        private void KillLC()
        {
            LogMessage(LogLevel.Standard, "Starting Kill License Action");

            var processNames = new string[] { "bentley.licensing.activationwizard", "bentley.licensing.licensetool",
                "bentley.licensing.healthcheck", "bentley.licensing.service", "bentley.licensing.imsloginclient", "healthcheck"};

            foreach (var processName in processNames)
            {
                LogMessage(LogLevel.Standard, "Searching for {0}", processName);
                Process[] procs = Process.GetProcessesByName(processName);
                if (procs == null)
                {
                    LogMessage(LogLevel.Standard, "KillLC: No instances with name {0} are found", processName);
                }
                else
                {
                    foreach (Process proc in procs)
                    {
                        try
                        {
                            LogMessage(LogLevel.Standard, "Trying to kill the process {0}", GetProcessPath(proc.Id) ?? "Cannot determine path");
                            proc.Kill();
                        }
                        catch (Exception ex)
                        {
                            LogMessage(LogLevel.Error, "Error encountered while Killing Proc - {0}", ex.Message);
                        }
                    }
                }
            }
            LogMessage(LogLevel.Standard, "Finished Kill License Action");
        }

        /// <summary>
        /// The order matters: graceful close first, then a forced kill of clients still running,
        /// then the licensing processes. Exceptions that escape these calls are logged and not
        /// rethrown, so the apply phase continues.
        /// </summary>
        private void Application_ApplyBegin(object sender, ApplyBeginEventArgs e)
        {
            try
            {
                LogMessage(LogLevel.Standard, "Attempting to Close CC in Application_ApplyBegin");
                CloseCC();

                LogMessage(LogLevel.Standard, "Attempting to Kill CC in Application_ApplyBegin");
                KillCC();

                KillLC();
            }
            catch (Exception ex)
            {
                LogMessage(LogLevel.Error, "Error encountered while closing CC n Application_ApplyBegin - {0}", ex.Message);
                return;
            }
        }

        #region Logging

        /// <summary>
        /// Generic method for writing Extension messages to the bootstrapper engine. Messages are tagged with the Extension name.
        /// </summary>
        /// <param name="level">Type/severity of message. See Microsoft.Tools.WindowsInstallerXml.Bootstrapper.LogLevel</param>
        /// <param name="format">Message text with place holders for "args"</param>
        /// <param name="args">Objects to insert into the message</param>
        private void LogMessage(LogLevel level, string format, params object[] args)
        {
            // Every message is prefixed with ExtensionName and " - ". For example, ("RegAsm x86:
            // {0}", path) logs "BeDesktopClientInstallerExtension - RegAsm x86: " followed by the
            // path.
            if(null == args)
                Application.Engine.Log(level, string.Format("{0} - {1}",ExtensionName, format));
            else
                Application.Engine.Log(level, string.Format("{0} - {1}", ExtensionName, string.Format(format, args)));
        }
        #endregion
    }
}
