/*
 * Adds case-insensitive existence checks for subkey and value names on a RegistryKey; the
 * pending-reboot checks use them.
 */
using Microsoft.Win32;

namespace Bentley.Connect.Client.Installer.Extensions
{
    public static class RegistryExtensions
    {
        /// <summary>
        /// Scans the subkey names, so "RebootPending" also matches "rebootpending".
        /// </summary>
        public static bool SubKeyExists(this RegistryKey regKey, string subKeyName)
        {
            if (regKey.SubKeyCount > 0)
            {
                foreach (string subKey in regKey.GetSubKeyNames())
                {
                    if (string.Compare(subKey, subKeyName, true) == 0)
                        return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Runs the same scan over value names and returns false when the key has no values.
        /// </summary>
        public static bool ValueExists(this RegistryKey regKey, string valueName)
        {
            if (regKey.ValueCount > 0)
            {
                foreach (string subValue in regKey.GetValueNames())
                {
                    if (string.Compare(subValue, valueName, true) == 0)
                        return true;
                }
            }

            return false;
        }
    }
}
