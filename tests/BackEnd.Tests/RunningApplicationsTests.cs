using System.Diagnostics;
using System.IO;
using CheckRunningApplications;
using Xunit;

namespace BackEnd.Tests
{
    /// <summary>028: the scan behind the running-applications page (the page itself is WPF, which Mono lacks).</summary>
    public class RunningApplicationsTests
    {
        [Fact]
        public void TheScanListsTheRunningApplicationsUntilTheyAreClosed()
        {
            string exe = Path.Combine(Path.GetTempPath(), "BentleyScanProbe" + Process.GetCurrentProcess().Id);
            File.Copy("/bin/sleep", exe, true);
            Process app = Process.Start(exe, "60");
            try
            {
                Assert.Contains(Path.GetFileName(exe), BentleyApplicationSearch.GetBentleyRunningApplications());
                app.Kill();
                app.WaitForExit();
                Assert.DoesNotContain(Path.GetFileName(exe), BentleyApplicationSearch.GetBentleyRunningApplications());
            }
            finally
            {
                if (!app.HasExited)
                    app.Kill();
                File.Delete(exe);
            }
        }
    }
}
