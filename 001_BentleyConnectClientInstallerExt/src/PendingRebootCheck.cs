using Microsoft.Win32;
using System;

namespace Bentley.Connect.Client.Installer.Extensions
{
    /// <summary>
    /// Reports a pending reboot when any one of three registry markers is present; read failures
    /// count as not pending.
    /// </summary>
    public class PendingRebootCheck
    {


        public static bool IsRebootPending()
        {
            // Evaluation stops at the first check that reports true.
            if (ArePendingFileRenameOperationsDetected() || IsRebootPendingFlagSet() || IsRebootRequiredFlagSet())
                return true;

            return false;
        }

        static bool ArePendingFileRenameOperationsDetected()
        {
            try
            {
                // A missing key gives null, and the resulting exception is swallowed so the answer
                // is false.
                var subKey = Registry.LocalMachine.OpenSubKey(@"System\CurrentControlSet\Control\Session Manager");

                const string valueName = "PendingFileRenameOperations";

                if (subKey.ValueExists("PendingFileRenameOperations"))
                {

                    // The value is expected to be a multi-string; any other type throws, and the
                    // catch turns that into false.
                    var fileRenameValue = (string[])subKey.GetValue(valueName);

                    if (null != fileRenameValue && fileRenameValue.Length > 0)
                    {
                        return true;
                    }
                }
            }
            catch (Exception)
            {
            }

            //No need to log as these checks were just added this wont help our deployments specifically
            return false;
        }

        /// <summary>
        /// Counts as pending when Component Based Servicing has a RebootPending subkey.
        /// </summary>
        static bool IsRebootPendingFlagSet()
        {
            try
            {
                var subKey = Registry.LocalMachine.OpenSubKey(@"Software\Microsoft\Windows\CurrentVersion\Component Based Servicing");
                if (subKey.SubKeyExists("RebootPending"))
                {
                    return true;
                }
            }
            catch (Exception)
            {
            }

            //No need to log as these checks were just added this wont help our deployments specifically
            return false;
        }

        /// <summary>
        /// Counts as pending when Windows Update's Auto Update key has a RebootRequired subkey.
        /// </summary>
        static bool IsRebootRequiredFlagSet()
        {
            try
            {
                var subKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate\Auto Update");
                if (subKey.SubKeyExists("RebootRequired"))
                {
                    return true;
                }
            }
            catch (Exception)
            {
            }

            //No need to log as these checks were just added this wont help our deployments specifically
            return false;
        }

    }
}
