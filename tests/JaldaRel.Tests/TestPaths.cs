using System;
using System.IO;

namespace JaldaRel.Tests
{
    /// <summary>
    /// Every test works in folders of its own under one temporary root, which is also the user's
    /// application data folder (XDG_CONFIG_HOME) for the code under test.
    /// </summary>
    internal static class TestPaths
    {
        private static readonly string Root = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "jaldarel-tests-" + Guid.NewGuid().ToString("N"))).FullName;

        static TestPaths()
        {
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Root, "config"));
        }

        /// <summary>Makes these the Redemption stand-in's profiles (see stubs/Redemption).</summary>
        public static void UseProfiles(string profiles)
        {
            var file = Path.Combine(NewFolder(), "profiles.ini");
            File.WriteAllText(file, profiles);
            Environment.SetEnvironmentVariable("REDEMPTION_PROFILES", file);
        }

        /// <summary>A store file for the Redemption stand-in, with a password when one is given.</summary>
        public static string NewPst(string folder, string name, string password = null)
        {
            var path = Path.Combine(folder, name + ".pst");
            File.WriteAllText(path, "<pst name=\"" + name + "\"" + (password == null ? "" : " password=\"" + password + "\"") + " />");
            return path;
        }

        public static string NewFolder()
        {
            return Directory.CreateDirectory(Path.Combine(Root, Guid.NewGuid().ToString("N"))).FullName;
        }
    }
}
