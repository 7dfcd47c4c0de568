using System;
using System.IO;
using System.Linq;

namespace JaldaRel.FileSystem
{
    /// <summary>
    /// Tells network paths from local ones: a UNC path (\\server\share or //server/share), or a
    /// path on a mounted network file system, whose UNC form is the mount's source.
    /// </summary>
    public static class Network
    {
        private static readonly string[] NetworkFileSystems = { "cifs", "smbfs", "smb3", "nfs", "nfs4", "fuse.sshfs" };

        /// <summary>
        /// True for a UNC path, and for a path on a network mount, which is then replaced by its
        /// UNC form.
        /// </summary>
        public static bool IsUNCPath(ref string path)
        {
            if (string.IsNullOrEmpty(path))
                return false;
            if (path.StartsWith(@"\\") || path.StartsWith("//"))
                return true;
            var unc = GetUNCPath(path);
            if (unc == path)
                return false;
            path = unc;
            return true;
        }

        /// <summary>True when the path lies on a mounted network file system.</summary>
        public static bool IsThisUNCPath(string path)
        {
            return FindMount(path) != null;
        }

        /// <summary>The mount's source followed by the rest of the path; other paths stay as they are.</summary>
        public static string GetUNCPath(string path)
        {
            var mount = FindMount(path);
            if (mount == null)
                return path;
            var rest = Path.GetFullPath(path).Substring(mount[1].Length).TrimStart('/');
            return mount[0].TrimEnd('/') + "/" + rest;
        }

        /// <summary>The source and mount point of the network mount holding the path, or null.</summary>
        private static string[] FindMount(string path)
        {
            const string mounts = "/proc/mounts";
            if (string.IsNullOrEmpty(path) || !File.Exists(mounts))
                return null;
            var full = Path.GetFullPath(path);
            var mount = File.ReadAllLines(mounts)
                .Select(line => line.Split(' '))
                .Where(f => f.Length > 2 && (full == f[1] || full.StartsWith(f[1].TrimEnd('/') + "/")))
                .OrderByDescending(f => f[1].Length)
                .FirstOrDefault();
            return mount != null && NetworkFileSystems.Contains(mount[2]) ? mount : null;
        }
    }
}
