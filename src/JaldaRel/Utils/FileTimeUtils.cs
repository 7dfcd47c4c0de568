using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace JaldaRel.Utils
{
    public static class FileTimeUtils
    {
        private static readonly Dictionary<string, DateTime[]> LockedTimes = new Dictionary<string, DateTime[]>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// A hash of the file's creation and last write times, so an unchanged hash means an
        /// unchanged file; "" when the file cannot be read.
        /// </summary>
        public static string GetFileTimeHash(string path)
        {
            try
            {
                if (!File.Exists(path))
                    return string.Empty;
                var times = File.GetCreationTimeUtc(path).Ticks + "|" + File.GetLastWriteTimeUtc(path).Ticks;
                using (var md5 = MD5.Create())
                    return BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(times))).Replace("-", "");
            }
            catch (Exception)
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Keeps the file's present times: whatever this process does to the file, they are put
        /// back when the process ends, so its own work does not count as a change of the file.
        /// </summary>
        public static void LockFileTimes(string path)
        {
            if (!File.Exists(path))
                return;
            lock (LockedTimes)
            {
                if (LockedTimes.Count == 0)
                    AppDomain.CurrentDomain.ProcessExit += (sender, e) => RestoreFileTimes();
                if (!LockedTimes.ContainsKey(path))
                    LockedTimes[path] = new[] { File.GetCreationTimeUtc(path), File.GetLastWriteTimeUtc(path) };
            }
        }

        private static void RestoreFileTimes()
        {
            lock (LockedTimes)
            {
                foreach (var locked in LockedTimes)
                {
                    try
                    {
                        if (!File.Exists(locked.Key))
                            continue;
                        File.SetCreationTimeUtc(locked.Key, locked.Value[0]);
                        File.SetLastWriteTimeUtc(locked.Key, locked.Value[1]);
                    }
                    catch (Exception)
                    {
                    }
                }
            }
        }
    }
}
