using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Bentley.Connect.Client.Installer.Extensions;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;
using Microsoft.Win32;
using WixInstallBA.Burn;

namespace Examples
{
    /// <summary>001: seeds the registry that MONO_REGISTRY_PATH points at, starts stand-in client and
    /// licensing processes, then hosts the extension in the WixInstallBA stand-in and raises the
    /// engine's events: register, apply (before apply), shutdown.
    /// Arguments: any of old-net (.NET below 4.6.2), no-net (no .NET 4 key), nostart (NoStartPostInstall=1),
    /// rename, cbs, wu (the three pending-reboot markers).</summary>
    public static class Part001
    {
        const string Ndp = @"SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full";
        const string SessionManager = @"System\CurrentControlSet\Control\Session Manager";
        const string Cbs = @"Software\Microsoft\Windows\CurrentVersion\Component Based Servicing";
        const string AutoUpdate = @"SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate\Auto Update";

        public static int Run(string[] args)
        {
            if (string.IsNullOrEmpty(Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")))
            {
                Console.Error.WriteLine("Set MONO_REGISTRY_PATH to a folder for the seeded registry.");
                return 2;
            }
            SeedRegistry(args);

            string dir = Path.Combine(Path.GetTempPath(), "part001-" + Process.GetCurrentProcess().Id);
            Directory.CreateDirectory(dir);
            string launched = Path.Combine(dir, "launched.txt");
            foreach (string app in new[] { "app1.sh", "app2.sh" })
            {
                File.WriteAllText(Path.Combine(dir, app), "#!/bin/sh\necho \"$0 $*\" >> '" + launched + "'\n");
                Process.Start("chmod", "+x '" + Path.Combine(dir, app) + "'").WaitForExit();
            }
            Process[] running = new[] { "bentley.connect.client", "bentley.licensing.service" }.Select(name =>
            {
                string exe = Path.Combine(dir, name);
                File.Copy("/bin/sleep", exe, true);
                return Process.Start(exe, "60");
            }).ToArray();

            var engine = new BurnEngine();
            engine.StringVariables["PostInstallLaunchApplication"] = string.Join(";", Path.Combine(dir, "app1.sh"), Path.Combine(dir, "missing.sh"), Path.Combine(dir, "app2.sh"), "");
            engine.StringVariables["PostInstallLaunchApplicationArgs"] = "--after-install";
            if (args.Contains("nostart"))
                engine.StringVariables["NoStartPostInstall"] = "1";

            Console.WriteLine("== register");
            engine.Start(LaunchAction.Install, Display.Full);
            Console.WriteLine("BeBundleUIlevel={0} BeInstallTime={1}", engine.StringVariables["BeBundleUIlevel"], engine.StringVariables["BeInstallTime"]);

            Console.WriteLine("== apply");
            engine.Apply();
            foreach (Process p in running)
                Console.WriteLine("{0} (pid {1}) stopped: {2}", Path.GetFileName(p.StartInfo.FileName), p.Id, p.WaitForExit(5000));

            Console.WriteLine("== shutdown");
            engine.Shutdown();
            Thread.Sleep(500);
            Console.WriteLine("launched:");
            Console.Write(File.Exists(launched) ? File.ReadAllText(launched) : "(nothing)\n");
            Console.WriteLine("IsRebootPending={0}", PendingRebootCheck.IsRebootPending());

            Console.WriteLine("== engine log");
            engine.LogLines.ForEach(Console.WriteLine);
            Directory.Delete(dir, true);
            return 0;
        }

        static void SeedRegistry(string[] args)
        {
            foreach (string key in new[] { Ndp, Cbs + @"\RebootPending", AutoUpdate + @"\RebootRequired" })
                Registry.LocalMachine.DeleteSubKeyTree(key, false);
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(SessionManager))
                key.DeleteValue("PendingFileRenameOperations", false);
            Registry.LocalMachine.CreateSubKey(Cbs).Close();
            Registry.LocalMachine.CreateSubKey(AutoUpdate).Close();

            if (!args.Contains("no-net"))
                using (RegistryKey key = Registry.LocalMachine.CreateSubKey(Ndp))
                    key.SetValue("Release", args.Contains("old-net") ? 394254 : 528040, RegistryValueKind.DWord);
            if (args.Contains("rename"))
                using (RegistryKey key = Registry.LocalMachine.CreateSubKey(SessionManager))
                    key.SetValue("PendingFileRenameOperations", new[] { @"\??\C:\old.dll", "" }, RegistryValueKind.MultiString);
            if (args.Contains("cbs"))
                Registry.LocalMachine.CreateSubKey(Cbs + @"\RebootPending").Close();
            if (args.Contains("wu"))
                Registry.LocalMachine.CreateSubKey(AutoUpdate + @"\RebootRequired").Close();
        }
    }
}
