using System.Collections.Generic;

namespace SafePSTMonitor.Common.SpbClient.Data
{
    /// <summary>
    /// The settings file (Settings.config), read and written with XmlSerializer. A value left
    /// unset is null, and FTSettings then reads the default; each profile holds its own values.
    /// </summary>
    public class Settings : BackupValues
    {
        public List<Profile> Profiles { get; set; } = new List<Profile>();
        public string ActivationCode { get; set; }
        public string ConfigPath { get; set; }
        public string DetailLogPath { get; set; }
        public string EncryptedBackupPassword { get; set; }
        public string ServiceHost { get; set; }
        public string SyncStartTime { get; set; }
        public bool? ActivationIn14Days { get; set; }
        public bool? AllowProfileManagement { get; set; }
        public bool? HideGUI { get; set; }
        public bool? StartWithWindows { get; set; }
        public bool? UseMonitoringServiceActivation { get; set; }
        public int? DelayWhenStartedWithWindows { get; set; }
        public int? ServicePort { get; set; }
        public int? SyncInterval { get; set; }
        public int? SyncIntervalMinutes { get; set; }
        public IgnoredPSTForPassword BackupPasswordIgnore { get; set; }
        public SourcePathIgnoreFolder SourcePathIgnoreFolder { get; set; }
        public WebClientSettings WebClientSettings { get; set; }
    }
}
