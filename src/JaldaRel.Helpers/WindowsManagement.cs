/*
 * Reads the Organization value of the Windows operating system through WMI and returns it, falling
 * back to an empty string when the query or the read fails.
 */
using JaldaRel.Log;
using System;
using System.Management;

namespace JaldaRel.Helpers
{
    public static class WindowsManagement
    {
        public static string GetWindowsOrganization()
        {
            string organization = string.Empty;
            FTLog.Debug("[WindowsOrganization] Started to get windows organization.");
            try
            {
                // The using blocks dispose the class and its instance collection even when the
                // read throws.
                using (ManagementClass mc = new ManagementClass("Win32_OperatingSystem"))
                using (ManagementObjectCollection instances = mc.GetInstances())
                {
                    // Only the first operating system instance is read.
                    foreach (ManagementObject mo in instances)
                    {
                        // Disposing the enumerated object frees its WMI resources once its value
                        // is copied out.
                        using (mo)
                        {
                            // A null Organization property throws here and is caught, so the
                            // result stays empty.
                            organization = mo["Organization"].ToString();
                        }
                        break;
                    }
                }
            }
            catch (Exception e)
            {
                // Errors are logged rather than rethrown, so callers get a non-null string, empty
                // on failure.
                FTLog.Error("[WindowsOrganization] Failed to get windows organization.", e);
            }
            FTLog.Debug($"[WindowsOrganization] Returning organization value. [Organization: {organization}]");
            return organization;
        }
    }
}
