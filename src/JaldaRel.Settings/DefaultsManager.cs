/*
 * Holds one process-wide table of built-in default values for every named setting, filled by
 * Initialize and read by GetValue. Initialize must run first; until then the table is empty and
 * every GetValue call throws. Per-connection defaults use composite keys of the form
 * Connection[type]\name, which callers build by passing a format string and arguments to GetValue.
 * Some entries carry a second value that replaces the first when the free edition flag is set.
 */
using System.Collections.Generic;
using SafePSTMonitor.Common.SpbClient.Data;
using SafePSTMonitor.Common.SpbClient.Data.Enums;

namespace JaldaRel.Settings
{
    public static class DefaultsManager
    {
        /// <summary>
        /// Maps each setting name to its boxed default. Reference-type values such as lists and
        /// Scheduling objects are stored once and the same instance goes to every caller, so
        /// mutating a returned list changes the default for later readers.
        /// </summary>
        private static readonly Dictionary<string, object> Defaults = new Dictionary<string, object>();
        /// <summary>
        /// Read only by Insert while Initialize runs, to choose which of an entry's two values gets
        /// stored.
        /// </summary>
        private static bool _isFreeEdition = false;

        /// <summary>
        /// May be called again: existing keys are overwritten, so a second call with a different
        /// flag switches every edition-dependent entry. The flag is assigned before the Insert
        /// calls because Insert reads it.
        /// </summary>
        public static void Initialize(bool isFree)
        {
            _isFreeEdition = isFree;

            Insert("DriveFreeSpaceLimit", 0);
            Insert("SourcePathIgnoreFolder", new SourcePathIgnoreFolder { Type = DetectionType.Both });
            Insert("BackupFileExtension", ".pst");
            Insert("HideDestinationPath", false);
            Insert("EncryptedBackupPassword", "");
            Insert("OverrideCorruptPST", false);
            Insert("CloseValidatedPST", false);
            Insert("MigrateConnectedPSTOnly", false);
            Insert("RetryFailedBackup", 1);
            Insert("MigrateToFolder", "");
            Insert("MigrationProfile", "");
            Insert("CreateFolderForEveryFile", false);
            Insert("OnlineStoreValidation", false);
            Insert("UseMigrationMode", false);
            Insert("ScanAllDrives", false);
            Insert("IgnoreNewFolders", false);
            Insert("MigrationAccount", "");
            Insert("DestinationFile", "");
            Insert("SourcePath", "");
            Insert("ActivationCode", "");
            Insert("DestinationPath", "");
            Insert("DestinationFolderCheck", 3);
            Insert("DestinationFolderCheckInterval", 5);
            Insert("DestinationFolderRequiredSpace", 0);
            Insert("CreateDestinationPath", true);
            Insert("CreatePST", true);
            Insert("ServerLogPath", "");
            Insert("DetailLogPath", "");
            Insert("TruncateLogsWhenExceed", 1024);
            Insert("TruncateLogsTo", 200);
            Insert("AdminEmail", "");
            Insert("ConfigPath", "");
            Insert("FailuresLimit", 3);
            Insert("FileNameFilters", new List<string>());
            Insert("SyncInterval", 0);
            Insert("SyncIntervalMinutes", 0);
            // A null default is stored as-is and GetValue returns null for it.
            Insert("SyncStartTime", null);
            Insert("HideGUI", false);
            Insert("AllowProfileManagement", false);
            Insert("PasswordMode", PasswordMode.Cache);
            Insert("PSTToBackup", "*");
            Insert("FolderToBackup", "*");
            Insert("FolderClassToBackup", "*");
            Insert("BackupPasswordIgnore", "*");
            Insert("SkipFolders", new List<string>());
            Insert("SyncPrivateItems", true);
            Insert("SyncCustomForms", true);
            Insert("SyncInLastMonths", 0);
            Insert("SyncInLastMonthsCalendar", 0);
            Insert("SyncInLastMonthsJournal", 0);
            Insert("SyncInLastMonthsMails", 0);
            Insert("SyncInLastMonthsTasks", 0);
            Insert("StartWithWindows", true);
            Insert("DelayWhenStartedWithWindows", 3);
            Insert("DeleteDeletedItems", true);
            Insert("DeleteDeletedFolders", false);
            Insert("DeleteDeletedPSTFiles", false);
            Insert("SkipNonLocalPSTs", false);
            Insert("BackupType", BackupType.Incremental);
            Insert("Scheduling", new Scheduling
            {
                Type = ScheduleType.H,
                Every = 240
            });

            Insert("HistoryScheduling", new Scheduling
            {
                Type = ScheduleType.W,
                Every = 1,
                Days = "Fri",
                Times = new List<time>{ new time {Selected = true, Time ="1700"}} //friday 5pm
            });
            Insert("ServiceHost", "");
            Insert("ServicePort", 0);

            Insert("UseMonitoringServiceActivation", false);

            Insert("UseShadowCopy", true);
            Insert("CreateNewPSTOnFileCopy", false);
            Insert("EnableHistoryBackup", false);
            Insert("MergeDestinationFiles", false);

            Insert("LimitBackupSpace", new EnabledValue { Enabled = true, Value = 30 });
            Insert("LimitBackupCount", new EnabledValue { Enabled = true, Value = 10 });

            Insert("RetryInterval", 5);

            // Four groups follow with the same ten names for Lan, Wan, Other and IPRange. The
            // bracketed text must match what string.Format produces for each ConnectionType value,
            // because FTConnection builds these keys by formatting its Type into them. The doubled
            // backslash in source is a single backslash in the key.
            Insert("Connection[Lan]\\UsagePercentMaxValue", 70);
            // The third argument is the free-edition value: in the free edition the connection
            // test is on for all four types, and SkipBackup below becomes Never for all four.
            Insert("Connection[Lan]\\RunConnectionTest", false, true);
            Insert("Connection[Lan]\\PingMaxValue", 300);
            Insert("Connection[Lan]\\BackupSizeThreshold", 500);
            Insert("Connection[Lan]\\EstTimeMaxValueBelowThreshold", 60);
            Insert("Connection[Lan]\\EstTimeMaxValueOverThreshold", 120);
            Insert("Connection[Lan]\\SkipBackup", SkipBackup.Manual, SkipBackup.Never);
            Insert("Connection[Lan]\\RetryTimes", 3);
            Insert("Connection[Lan]\\RetryInterval", 5);
            Insert("Connection[Lan]\\IPRange", new List<string>());

            Insert("Connection[Wan]\\UsagePercentMaxValue", 70);
            Insert("Connection[Wan]\\RunConnectionTest", true, true);
            Insert("Connection[Wan]\\PingMaxValue", 300);
            Insert("Connection[Wan]\\BackupSizeThreshold", 500);
            Insert("Connection[Wan]\\EstTimeMaxValueBelowThreshold", 60);
            Insert("Connection[Wan]\\EstTimeMaxValueOverThreshold", 120);
            Insert("Connection[Wan]\\SkipBackup", SkipBackup.Never, SkipBackup.Never);
            Insert("Connection[Wan]\\RetryTimes", 3);
            Insert("Connection[Wan]\\RetryInterval", 5);
            Insert("Connection[Wan]\\IPRange", new List<string>());

            Insert("Connection[Other]\\UsagePercentMaxValue", 70);
            Insert("Connection[Other]\\RunConnectionTest", false, true);
            Insert("Connection[Other]\\PingMaxValue", 300);
            Insert("Connection[Other]\\BackupSizeThreshold", 500);
            Insert("Connection[Other]\\EstTimeMaxValueBelowThreshold", 60);
            Insert("Connection[Other]\\EstTimeMaxValueOverThreshold", 120);
            Insert("Connection[Other]\\SkipBackup", SkipBackup.Auto, SkipBackup.Never);
            Insert("Connection[Other]\\RetryTimes", 3);
            Insert("Connection[Other]\\RetryInterval", 5);
            Insert("Connection[Other]\\IPRange", new List<string>());

            Insert("Connection[IPRange]\\UsagePercentMaxValue", 70);
            Insert("Connection[IPRange]\\RunConnectionTest", false, true);
            Insert("Connection[IPRange]\\PingMaxValue", 300);
            Insert("Connection[IPRange]\\BackupSizeThreshold", 500);
            Insert("Connection[IPRange]\\EstTimeMaxValueBelowThreshold", 60);
            Insert("Connection[IPRange]\\EstTimeMaxValueOverThreshold", 120);
            Insert("Connection[IPRange]\\SkipBackup", SkipBackup.Manual, SkipBackup.Never);
            Insert("Connection[IPRange]\\RetryTimes", 3);
            Insert("Connection[IPRange]\\RetryInterval", 5);
            Insert("Connection[IPRange]\\IPRange", new List<string>());

            Insert("WebClientSettings", null);

            Insert("Profiles", new List<FTProfile>());
        }

        /// <summary>
        /// freeVal is used only when the free flag is set and freeVal is not null, so a null free
        /// value means no override and null can never be chosen as a free-only default. Example:
        /// Insert("Connection[Lan]\\SkipBackup", Manual, Never) stores Never when free and Manual
        /// otherwise.
        /// </summary>
        private static void Insert(string name, object proVal, object freeVal = null)
        {
            // A key already present from an earlier Initialize is replaced instead, since Add
            // would throw on a duplicate.
            if (!Defaults.ContainsKey(name))
            {
                if (_isFreeEdition && (freeVal != null))
                    Defaults.Add(name, freeVal);
                else
                    Defaults.Add(name, proVal);
            }
            else
            {
                if(_isFreeEdition && (freeVal != null))
                    Defaults[name] = freeVal;
                else
                    Defaults[name] = proVal;
            }
        }

        /// <summary>
        /// string.Format runs only when args are given, so a name containing braces can be read
        /// without arguments. Example: GetValue("Connection[{0}]\\PingMaxValue",
        /// ConnectionType.Wan) looks up Connection[Wan]\PingMaxValue and returns 300.
        /// </summary>
        public static object GetValue(string name, params object[] args)
        {
            string key = name;
            if (args.Length != 0)
            {
                key = string.Format(name, args);
            }
            if (!Defaults.ContainsKey(key))
            {
                // The unformatted name is passed as the parameter name, while the message carries
                // the formatted key that was missing.
                throw new System.ArgumentOutOfRangeException(name, string.Format("Setting {0} not found in defaults", key));
            }

            // Returned boxed; callers cast it, and a cast to a value type fails on entries whose
            // default is null.
            return Defaults[key];
        }
    }
}
