using System;
using System.Collections.Generic;
using System.Diagnostics;

namespace CheckRunningApplications
{
    /// <summary>
    /// Finds the maker's applications that are running, which hold files that the setup replaces.
    /// </summary>
    public static class BentleyApplicationSearch
    {
        /// <summary>
        /// The product names (or process names where a program has none) of the running processes
        /// whose company or process name starts with "Bentley", sorted, each once; the setup's own
        /// process is left out.
        /// </summary>
        public static IEnumerable<string> GetBentleyRunningApplications()
        {
            var products = new SortedSet<string>(StringComparer.OrdinalIgnoreCase);
            int self = Process.GetCurrentProcess().Id;
            foreach (Process process in Process.GetProcesses())
            {
                try
                {
                    if (process.Id == self)
                        continue;
                    bool named = process.ProcessName.StartsWith("Bentley", StringComparison.OrdinalIgnoreCase);
                    FileVersionInfo version = null;
                    try { version = process.MainModule.FileVersionInfo; }
                    catch (Exception) when (named) { }
                    if (named || (version.CompanyName ?? string.Empty).StartsWith("Bentley", StringComparison.OrdinalIgnoreCase))
                        products.Add(string.IsNullOrEmpty(version?.ProductName) ? process.ProcessName : version.ProductName);
                }
                catch (Exception)
                {
                    // The process ended during the scan, or its module can't be read.
                }
                finally
                {
                    process.Dispose();
                }
            }
            return products;
        }
    }
}
