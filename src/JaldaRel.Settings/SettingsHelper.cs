/*
 * Keeps folder and extension settings consistent with the configured profiles. One method merges
 * configured ignore folders into a caller's list, one rebuilds the automatic ignore list from
 * profile destination paths, and one puts a leading dot on profile backup extensions. The last two
 * edit the settings object in place and call Save on it with no arguments.
 */
using SafePSTMonitor.Common.SpbClient.Data;
using System;
using System.Collections.Generic;
using System.Linq;

namespace JaldaRel.Settings
{
    public static  class SettingsHelper
    {
        /// <summary>
        /// Edits and returns the caller's list itself; with no ignore setting or with detection Off
        /// it comes back untouched. List.Contains is case-sensitive, so "c:\\backup" and
        /// "C:\\Backup\\" count as different folders.
        /// </summary>
        public static List<string> GetOtherKnownIgnoredFolders(List<string> currentIgnored, IFTSettings _settings)
        {          
            if (_settings.SourcePathIgnoreFolder == null
                || _settings.SourcePathIgnoreFolder.Type == DetectionType.Off)
                return currentIgnored;

            if (_settings.SourcePathIgnoreFolder.FolderPaths.Any())
            {
                foreach (string folder in _settings.SourcePathIgnoreFolder.FolderPaths)
                {
                    if (!currentIgnored.Contains(folder) && !currentIgnored.Contains(folder + "\\"))
                    {
                        var folderString = folder;
                        // New entries are stored with a trailing backslash, so "C:\\Backup"
                        // becomes "C:\\Backup\\". The check above looks for both forms, so a
                        // repeated call adds nothing.
                        if (!folder.EndsWith("\\"))
                        {
                            folderString = folder + "\\";
                        }
                        currentIgnored.Add(folderString);
                    }
                }
            }

            return currentIgnored;
        }

        /// <summary>
        /// In Manually or Off mode the stored list is left alone. In Auto mode it is rebuilt:
        /// cleared, then filled with the DestinationPath of every profile that has a SourcePath.
        /// Any other detection type keeps its existing entries and is only appended to.
        /// </summary>
        public static void UpdateSourcePathIgnoreFolder(FTSettings _settings) 
        {
            if (_settings.SourcePathIgnoreFolder == null)
                return;

            if (_settings.SourcePathIgnoreFolder.Type == DetectionType.Manually
                || _settings.SourcePathIgnoreFolder.Type == DetectionType.Off)
                return;

            // All returns true on an empty sequence, so with no profiles at all the list is also
            // cleared and saved here.
            if (_settings.Profiles.All(x => string.IsNullOrEmpty(x.SourcePath))
                && _settings.SourcePathIgnoreFolder.Type == DetectionType.Auto)
            {
                _settings.SourcePathIgnoreFolder.FolderPaths.Clear();
                _settings.Save();
                return;
            }

            if (_settings.SourcePathIgnoreFolder.Type == DetectionType.Auto
                && _settings.SourcePathIgnoreFolder.FolderPaths.Any())
            {
                _settings.SourcePathIgnoreFolder.FolderPaths.Clear();
            }

            // Only additions set this flag, so in Auto mode, where at least one profile has a
            // SourcePath and the list was emptied, the first profile always adds and Save always
            // runs.
            var anyChanged = false;
            foreach (var profile in _settings.Profiles)
            {
                if (!string.IsNullOrEmpty(profile.SourcePath)
                    && !_settings.SourcePathIgnoreFolder.FolderPaths.Contains(profile.DestinationPath))
                { 
                    _settings.SourcePathIgnoreFolder.FolderPaths.Add(profile.DestinationPath);
                    anyChanged = true;
                }
            }

            if (anyChanged)
                _settings.Save();
        }

        /// <summary>
        /// Profiles whose extension equals the configured default are skipped; the rest get a
        /// leading dot, so "bak" becomes ".bak" while ".bak" stays as is, and Save runs only if one
        /// changed.
        /// </summary>
        public static void ReviewExtension(FTSettings _settings)
        {
            var anyChanged = false;
            foreach (var profile in _settings.Profiles.Where(x => x.BackupFileExtension != (string)DefaultsManager.GetValue("BackupFileExtension")))
            {
                if (!profile.BackupFileExtension.StartsWith("."))
                {
                    profile.BackupFileExtension = "." + profile.BackupFileExtension;
                    anyChanged = true;
                }
            }

            if (anyChanged)
                _settings.Save();
        }
    }
}
