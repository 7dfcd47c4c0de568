/*
 * Declares the settings contract with typed properties for backup, sync, logging, connection and
 * filter options, a Save method and change events, plus a table of Outlook message class strings.
 * IPM.* values name item classes and IPF.* values name folder container classes;
 * SettingsConverter.MessageClassToFolderClass maps both forms onto FolderClass, and SettingsHelper
 * reads the ignore-folder property of this interface.
 */
using SafePSTMonitor.Common.SpbClient.Data;
using SafePSTMonitor.Common.SpbClient.Data.Enums;
using System.Collections.Generic;

namespace JaldaRel.Settings
{
    /// <summary>Interface for setting.xml file properties.</summary>
    // It contains list of properties for setting items.
    public interface IFTSettings
    {
		/// <summary>Method <c>IsDefault</c> compare default property and user property in setting.xml file.</summary>
		/// <param name="propName">Preoperty name.</param>
		bool IsDefault(string propName);

        bool AllFiltersOff();

        bool GlobalFiltersOff();

        /// <summary>Method saves settings.</summary>
        /// <param name="settingsFilePath">Will be used ApplicationState.SettingsFilePath when user not defined.</param>
        void Save(string settingsFilePath = "", SafePSTMonitor.Common.SpbClient.Data.Settings settings = null);

        /// <summary>
        /// Both event handler types are nested in FTSettings, so implementers and subscribers
        /// depend on that concrete class.
        /// </summary>
        event FTSettings.SettingsChangedType SettingsChanged;

        event FTSettings.DestinationPathChangedHandler DestinationPathChanged;

        /// <summary>
        /// Typed as the concrete FTSettings rather than this interface, so code reading defaults
        /// through it is tied to that class.
        /// </summary>
        FTSettings Default { get; }

        bool CreateDestinationPath { get; set; }

        bool CreateNewPSTOnFileCopy { get; set; }

        bool CreatePST { get; set; }

        bool DeleteDeletedItems { get; set; }

        bool DeleteDeletedFolders { get; set; }

        bool DeleteDeletedPSTFiles { get; set; }

        bool EnableHistoryBackup { get; set; }

        bool MergeDestinationFiles { get; set; }

        bool SkipNonLocalPSTs { get; set; }

        bool SyncPrivateItems { get; set; }

        bool SyncCustomForms { get; set; }

        bool UseShadowCopy { get; set; }

        bool UseMigrationMode { get; set; }

        bool OnlineStoreValidation { get; set; }

        bool OverrideCorruptPST { get; set; }

        bool ScanAllDrives { get; set; }

        bool MigrateConnectedPSTOnly { get; set; }

        bool CreateFolderForEveryFile { get; set; }

        bool CloseValidatedPST { get; set; }

        bool IgnoreNewFolders { get; set; }

        bool HideDestinationPath { get; set; }

        string AdminEmail { get; set; }

        string DestinationPath { get; set; }

        string ServerLogPath { get; set; }

        string SourcePath { get; set; }

        string MigrationAccount { get; set; }

        string MigrationProfile { get; set; }

        string DestinationFile { get; set; }

        string MigrateToFolder { get; set; }

        string EncryptedBackupPassword { get; set; }

        string BackupFileExtension { get; set; }

        int DestinationFolderRequiredSpace { get; set; }

        int DestinationFolderCheckInterval { get; set; }

        int DestinationFolderCheck { get; set; }

        int FailuresLimit { get; set; }

        int SyncInLastMonths { get; set; }

        int SyncInLastMonthsCalendar { get; set; }

        int SyncInLastMonthsJournal { get; set; }

        int SyncInLastMonthsMails { get; set; }

        int SyncInLastMonthsTasks { get; set; }

        int TruncateLogsWhenExceed { get; set; }

        int TruncateLogsTo { get; set; }

        int RetryFailedBackup { get; set; }

        int RetryInterval { get; set; }

        int DriveFreeSpaceLimit { get; set; }

        BackupType BackupType { get; set; }

        PasswordMode PasswordMode { get; set; }

        Scheduling Scheduling { get; set; }

        Scheduling HistoryScheduling { get; set; }

        /// <summary>
        /// SettingsConverter's object overloads read values like these only when they hold a
        /// List&lt;string&gt;; any other collection type comes out as an empty list.
        /// </summary>
        object PSTToBackup { get; set; }

        object FolderClassToBackup { get; set; }

        object FolderToBackup { get; set; }

        object BackupPasswordIgnore { get; set; }

        /// <summary>
        /// When null or of type Off, GetOtherKnownIgnoredFolders adds nothing from it; in Auto mode
        /// UpdateSourcePathIgnoreFolder rewrites its FolderPaths from profile destination paths.
        /// </summary>
        SourcePathIgnoreFolder SourcePathIgnoreFolder { get; set; }

        FTConnection ConnectionLan { get; set; }

        FTConnection ConnectionWan { get; set; }

        FTConnection ConnectionIPRange { get; set; }

        FTConnection ConnectionOther { get; set; }

        EnabledValue LimitBackupCount { get; set; }

        EnabledValue LimitBackupSpace { get; set; }

        List<string> SkipFolders { get; set; }

        List<string> FileNameFilters { get; set; }

        WebClientSettings WebClientSettings { get; set; }
    }

    /// <summary>
    /// Values are matched exactly and case-sensitively, and MessageClassToFolderClass uses many of
    /// them as case labels, so giving two of those the same value would stop the switch from
    /// compiling.
    /// </summary>
    public static class MessageClasses
    {
        public const string Default_Inbox = "Inbox";
        public const string Default_DeletedItems = "DeletedItems";
        public const string Default_Sent = "Sent";
        /// <summary>
        /// Not an IPM or IPF class string, yet MessageClassToFolderClass still maps it to
        /// ConvHistory alongside the two conversation classes.
        /// </summary>
        public const string Defalt_ConversationHystory = "ConversationHystory";

        public const string AppointmentMessageClass = "IPM.Appointment";
        public const string JournallMessageClass = "IPM.Activity";
        public const string JounalMessageClass_1 = "IPM.Journal";
        /// <summary>
        /// Like the RSS feed class below, this one has no case in MessageClassToFolderClass and
        /// falls through to the FolderClass name parse.
        /// </summary>
        public const string ConfigurationMessageClass = "IPM.Configuration";
        public const string ContactMessageClass = "IPM.Contact";
        public const string MailMessageClass = "IPM.Note";
        /// <summary>RSS Feed Messages</summary>
        public const string RssFeedMessageClass = "IPM.Note.OutlookHomepage";
        public const string StickyNoteMessageClass = "IPM.StickyNote";
        public const string TaskMessageClass = "IPM.Task";
        public const string ImapMessageClass = "IPM.Imap";
        /// <summary>
        /// Starts with "IPM.Note" but is its own exact case, so it maps to ConvHistory rather than
        /// Mail.
        /// </summary>
        public const string ConversationHistoryMessageClass = "IPM.Note.Microsoft.Conversation";


        /// <summary>
        /// Each IPF constant maps to the same FolderClass as its IPM counterpart, so a folder class
        /// and the items in it resolve alike.
        /// </summary>
        public const string FAppointmentMessageClass = "IPF.Appointment";
        public const string FJounalMessageClass = "IPF.Activity";
        public const string FJounalMessageClass_1 = "IPF.Journal";
        public const string FContactMessageClass = "IPF.Contact";
        public const string FMailMessageClass = "IPF.Note";
        public const string FStickyNoteMessageClass = "IPF.StickyNote";
        public const string FTaskMessageClass = "IPF.Task";
        public const string FImapMessageClass = "IPF.Imap";

        public const string FConversationHistoryMessageClass = "IPF.Note.Microsoft.Conversation";
    }
}
