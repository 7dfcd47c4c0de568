using System.Linq;

namespace SafePSTMonitor.Common.SpbClient.Data
{
    /// <summary>
    /// One backup profile in the settings file; an unset value is null, and FTProfile then reads
    /// the global value, then the default.
    /// </summary>
    public class Profile : BackupValues
    {
        public string Name { get; set; }
        public bool Disabled { get; set; }

        /// <summary>
        /// A profile name fit for a file name: each character that a file name cannot hold becomes
        /// "_", so "D:\Backup" gives "D__Backup".
        /// </summary>
        public static string ValidateName(string name)
        {
            return new string((name ?? string.Empty).Trim().Select(c => "<>:\"/\\|?*".IndexOf(c) >= 0 || char.IsControl(c) ? '_' : c).ToArray());
        }
    }
}
