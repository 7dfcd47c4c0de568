/*
 * Command-line entry point that backs up the stores of a source folder into a backup folder. It
 * sets up logging, licence-based defaults and settings, then asks the store agent for
 * source/backup pairs, printing and releasing each one. After that it syncs deleted stores and
 * reports the counters the agent wrote into the shared error object. It returns 0 when nothing
 * failed, 1 on failures or an exception, and 2 on wrong arguments.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using JaldaRel.Helpers;
using JaldaRel.Log;
using JaldaRel.Settings;
using JaldaRel.StoreProvider;

namespace JaldaRel.Example
{
    /// <summary>
    /// The caller's part, in short: backs up the mail data files of a source folder into a backup
    /// folder, pairing each with its backup, and prints the pairs and counts.
    /// </summary>
    public static class Program
    {
        private const string ProductName = "JaldaRel.Example";

        public static int Main(string[] args)
        {
            if (args.Length != 2)
            {
                Console.Error.WriteLine("usage: JaldaRel.Example.exe <source folder> <backup folder>");
                // This return comes before the try block, so for a usage error the log is never
                // configured or flushed.
                return 2;
            }
            // The roots end with a separator, as the settings give folders.
            var source = Path.GetFullPath(args[0]).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            // Trimming first leaves exactly one separator, so "D:\Bak\" and "D:\Bak" both become
            // "D:\Bak\".
            var backup = Path.GetFullPath(args[1]).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            try
            {
                var logFolder = Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "JaldaRel"), "Logs");
                FTLog.Configure(logFolder, ProductName, 1024, 200);
                Console.WriteLine("Log: " + FTLog.LocalLogFile);

                var licence = ProductLicensing.ActivationStatus();
                Console.WriteLine("Licence: " + licence);
                // Runs before FTSettings is created and receives only whether the licence is Free.
                DefaultsManager.Initialize(licence == Activationstatus.Free);

                var settings = new FTSettings(ProductName);
                var filter = new StringCollection();
                // PSTToBackup is either a list of names or a single string, so the filter gets
                // every list item or that one value.
                var pstToBackup = settings.PSTToBackup as List<string>;
                filter.AddRange(pstToBackup != null ? pstToBackup.ToArray() : new[] { (string)settings.PSTToBackup });
                var ignored = SettingsHelper.GetOtherKnownIgnoredFolders(new List<string>(), settings);

                var errors = new FTSyncErrors();
                // errors is passed by ref, and the counts printed after the loop are read from it.
                var agent = new FTStoreAgent(ref errors, true, true, ProductName, settings.AllFiltersOff(), logFolder);
                foreach (var pair in agent.GetBeStores(source, backup, ignored, settings.CreatePST, filter, settings.SkipNonLocalPSTs))
                {
                    // NothingChanged is tested before StoreCopied, so a pair with neither flag
                    // prints as "paired".
                    var state = pair.NothingChanged ? "unchanged" : pair.StoreCopied ? "copied" : "paired";
                    Console.WriteLine("{0} -> {1} ({2}, {3})", pair.LeftStorePath, pair.RightStorePath ?? "-", state, pair.SRCGuid);
                    // Each pair is released inside the loop, right after it is printed.
                    pair.Release();
                }
                // Runs only after every pair has been enumerated.
                agent.SyncDeletedStores();

                Console.WriteLine("Found {0}, new {1}, skipped {2}, failed {3}, deleted {4}",
                    errors.FoundFiles, errors.NewFiles, errors.SkippedFiles, errors.Failed, errors.DeletedFiles);
                return errors.Failed == 0 ? 0 : 1;
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine("Error: " + ex);
                return 1;
            }
            finally
            {
                // Runs after both a normal return and an exception, but not after the usage return
                // above the try.
                FTLog.FlushAndDispose();
            }
        }
    }
}
