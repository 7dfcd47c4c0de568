/*
 * Holds the options that both the top level of the settings file and each profile can carry, so
 * Settings and Profile inherit them alike. Value-type options are nullable, so an option missing
 * from the file stays null and can be told apart from an explicit false or zero. The lists start
 * empty instead.
 */
using System.Collections.Generic;
using SafePSTMonitor.Common.SpbClient.Data.Enums;

namespace SafePSTMonitor.Common.SpbClient.Data
{
    /// <summary>
    /// The backup values that the settings file holds both for all profiles (Settings) and for
    /// each profile (Profile); an unset value is null.
    /// </summary>
    public abstract class BackupValues
    {
        /// <summary>
        /// Initialised to an empty list rather than null, unlike the single-valued options, so code
        /// reading a profile with no connections gets an empty list.
        /// </summary>
        public List<Connection> Connections { get; set; } = new List<Connection>();
        public List<string> FileNameFilters { get; set; } = new List<string>();
        public string AdminEmail { get; set; }
        public string BackupFileExtension { get; set; }
        public string DestinationFile { get; set; }
        public string DestinationPath { get; set; }
        public string MigrateToFolder { get; set; }
        public string MigrationAccount { get; set; }
        public string MigrationProfile { get; set; }
        public string ServerLogPath { get; set; }
        public string SourcePath { get; set; }
        public bool? CloseValidatedPST { get; set; }
        public bool? CreateDestinationPath { get; set; }
        public bool? CreateFolderForEveryFile { get; set; }
        public bool? CreateNewPSTOnFileCopy { get; set; }
        public bool? CreatePST { get; set; }
        public bool? DeleteDeletedFolders { get; set; }
        public bool? DeleteDeletedItems { get; set; }
        public bool? DeleteDeletedPSTFiles { get; set; }
        public bool? EnableHistoryBackup { get; set; }
        public bool? HideDestinationPath { get; set; }
        public bool? IgnoreNewFolders { get; set; }
        public bool? MergeDestinationFiles { get; set; }
        public bool? MigrateConnectedPSTOnly { get; set; }
        public bool? OnlineStoreValidation { get; set; }
        public bool? OverrideCorruptPST { get; set; }
        public bool? ScanAllDrives { get; set; }
        public bool? SkipNonLocalPSTs { get; set; }
        public bool? SyncCustomForms { get; set; }
        public bool? SyncPrivateItems { get; set; }
        public bool? UseMigrationMode { get; set; }
        public bool? UseShadowCopy { get; set; }
        public int? DestinationFolderCheck { get; set; }
        public int? DestinationFolderCheckInterval { get; set; }
        public int? DestinationFolderRequiredSpace { get; set; }
        public int? DriveFreeSpaceLimit { get; set; }
        public int? FailuresLimit { get; set; }
        public int? RetryFailedBackup { get; set; }
        public int? RetryInterval { get; set; }
        /// <summary>
        /// A general month count, then one each for calendar, journal, mails and tasks; contacts
        /// have none, as FTContactsFilter has no month setting either.
        /// </summary>
        public int? SyncInLastMonths { get; set; }
        public int? SyncInLastMonthsCalendar { get; set; }
        public int? SyncInLastMonthsJournal { get; set; }
        public int? SyncInLastMonthsMails { get; set; }
        public int? SyncInLastMonthsTasks { get; set; }
        public int? TruncateLogsTo { get; set; }
        public int? TruncateLogsWhenExceed { get; set; }
        /// <summary>
        /// BackupType has only Incremental and PasswordMode only Cache, so null is the one other
        /// state either can hold.
        /// </summary>
        public BackupType? BackupType { get; set; }
        public PasswordMode? PasswordMode { get; set; }
        /// <summary>
        /// Class-typed options are null when absent; a schedule without times can get 17:00 through
        /// Scheduling.SetDefaultTimes.
        /// </summary>
        public Scheduling Scheduling { get; set; }
        public Scheduling HistoryScheduling { get; set; }
        /// <summary>
        /// Each limit carries its own Enabled flag, so a value can be kept while the limit is
        /// switched off.
        /// </summary>
        public EnabledValue LimitBackupCount { get; set; }
        public EnabledValue LimitBackupSpace { get; set; }
        public PSTToBackup PSTToBackup { get; set; }
        public FolderClassToBackup FolderClassToBackup { get; set; }
        public FolderToBackup FolderToBackup { get; set; }
        public SkipFolders SkipFolders { get; set; }
    }
}
