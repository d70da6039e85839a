using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Bentley.Connect.Client.Installer.Extensions;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;
using Microsoft.Win32;
using WixInstallBA.Burn;
using Xunit;

namespace BackEnd.Tests
{
    /// <summary>001: the extension hosted by the WixInstallBA and engine stand-ins, on a registry the tests seed.</summary>
    [Collection("Environment")]
    public class InstallerExtensionTests : IDisposable
    {
        const string Ndp = @"SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full";
        const string SessionManager = @"System\CurrentControlSet\Control\Session Manager";
        const string RebootPending = @"Software\Microsoft\Windows\CurrentVersion\Component Based Servicing\RebootPending";
        const string RebootRequired = @"SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate\Auto Update\RebootRequired";

        readonly string m_dir = Path.Combine(Path.GetTempPath(), "installer-ext-" + Guid.NewGuid().ToString("N"));
        readonly List<Process> m_started = new List<Process>();

        static InstallerExtensionTests()
        {
            // Mono's machine registry goes to a folder of the tests unless something read it before.
            if (string.IsNullOrEmpty(Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")))
                Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "backend-tests-registry"));
        }

        public InstallerExtensionTests()
        {
            Directory.CreateDirectory(m_dir);
            ClearRegistry();
        }

        public void Dispose()
        {
            ClearRegistry();
            foreach (Process p in m_started.Where(p => !p.HasExited))
                p.Kill();
            Directory.Delete(m_dir, true);
        }

        static void ClearRegistry()
        {
            foreach (string key in new[] { Ndp, RebootPending, RebootRequired })
                Registry.LocalMachine.DeleteSubKeyTree(key, false);
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(SessionManager, true))
                key?.DeleteValue("PendingFileRenameOperations", false);
        }

        static void SetRelease(int release)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(Ndp))
                key.SetValue("Release", release, RegistryValueKind.DWord);
        }

        Process StartProcess(string name)
        {
            string exe = Path.Combine(m_dir, name);
            File.Copy("/bin/sleep", exe);
            Process p = Process.Start(exe, "60");
            m_started.Add(p);
            return p;
        }

        string WriteApp(string name, string output)
        {
            string path = Path.Combine(m_dir, name);
            File.WriteAllText(path, "#!/bin/sh\necho \"$0 $*\" >> '" + output + "'\n");
            Process.Start("chmod", "+x '" + path + "'").WaitForExit();
            return path;
        }

        [Fact]
        public void RegisterSetsTheBundleUiLevelAndTheInstallTime()
        {
            long before = DateTime.Now.Ticks;
            var engine = new BurnEngine();
            engine.Start(LaunchAction.Install, Display.Passive);

            Assert.Equal(((int)Display.Passive).ToString(), engine.StringVariables["BeBundleUIlevel"]);
            Assert.InRange(long.Parse(engine.StringVariables["BeInstallTime"]), before, DateTime.Now.Ticks);
        }

        [Fact]
        public void BeforeApplyTheClientAndTheLicensingProcessesAreStopped()
        {
            Process[] stopped = { StartProcess("bentley.connect.client"), StartProcess("bentley.licensing.service"), StartProcess("healthcheck") };
            Process other = StartProcess("bentley.other");
            var engine = new BurnEngine();
            engine.Start(LaunchAction.Install, Display.None);

            engine.Apply();

            Assert.All(stopped, p => Assert.True(p.WaitForExit(5000)));
            Assert.False(other.HasExited);
        }

        [Theory]
        [InlineData(528040, false, LaunchAction.Install, true)]
        [InlineData(394806, false, LaunchAction.Repair, true)]
        [InlineData(394271, false, LaunchAction.Install, false)]
        [InlineData(null, false, LaunchAction.Install, false)]
        [InlineData(528040, true, LaunchAction.Install, false)]
        [InlineData(528040, false, LaunchAction.Uninstall, false)]
        public void OnShutdownThePostInstallApplicationsStartOnlyWhenAllowed(int? release, bool noStart, LaunchAction action, bool launched)
        {
            if (release.HasValue)
                SetRelease(release.Value);
            string output = Path.Combine(m_dir, "launched.txt");
            var engine = new BurnEngine();
            engine.StringVariables["PostInstallLaunchApplication"] =
                WriteApp("first.sh", output) + ";" + Path.Combine(m_dir, "missing.sh") + ";" + WriteApp("second.sh", output) + ";";
            engine.StringVariables["PostInstallLaunchApplicationArgs"] = "--after";
            if (noStart)
                engine.StringVariables["NoStartPostInstall"] = "1";
            engine.Start(action, Display.None);

            engine.Shutdown();

            string[] lines = new string[0];
            for (int i = 0; i < 50 && (lines.Length < 2 || !launched); i++)
            {
                Thread.Sleep(100);
                lines = File.Exists(output) ? File.ReadAllLines(output) : new string[0];
                if (!launched && i == 10)
                    break;
            }
            if (launched)
                Assert.Equal(new[] { "first.sh --after", "second.sh --after" }, lines.Select(l => Path.GetFileName(l)).OrderBy(l => l));
            else
                Assert.Empty(lines);
        }

        [Theory]
        [InlineData(null, false)]
        [InlineData("rename", true)]
        [InlineData("rename-none", false)]
        [InlineData("cbs", true)]
        [InlineData("wu", true)]
        public void RebootIsPendingExactlyWhenAMarkerIsSet(string marker, bool pending)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(SessionManager))
                if (marker != null && marker.StartsWith("rename"))
                    key.SetValue("PendingFileRenameOperations", marker == "rename" ? new[] { @"\??\C:\old.dll", "" } : new string[0], RegistryValueKind.MultiString);
            if (marker == "cbs")
                Registry.LocalMachine.CreateSubKey(RebootPending).Close();
            if (marker == "wu")
                Registry.LocalMachine.CreateSubKey(RebootRequired).Close();

            Assert.Equal(pending, PendingRebootCheck.IsRebootPending());
        }
    }
}
