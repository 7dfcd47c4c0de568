using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using SafePSTMonitor.Common.SpbClient.Data.Enums;

namespace SafePSTMonitor.Common.SpbClient.Data
{
    /// <summary>
    /// A connection's settings for one network type; an unset value is null and falls back to
    /// the WAN entry, then to the defaults (FTConnection).
    /// </summary>
    public class Connection
    {
        public ConnectionType Type { get; set; }
        [XmlArrayItem("IP")]
        public List<string> IPRange { get; set; }
        public int? UsagePercentMaxValue { get; set; }
        public bool? RunConnectionTest { get; set; }
        public int? PingMaxValue { get; set; }
        public int? BackupSizeThreshold { get; set; }
        public int? EstTimeMaxValueBelowThreshold { get; set; }
        public int? EstTimeMaxValueOverThreshold { get; set; }
        public SkipBackup? SkipBackup { get; set; }
        public int? RetryTimes { get; set; }
        public int? RetryInterval { get; set; }

        /// <summary>True when any value is set, so an entry holding only its type is not written.</summary>
        public bool ShouldSerialize()
        {
            return IPRange != null || UsagePercentMaxValue.HasValue || RunConnectionTest.HasValue || PingMaxValue.HasValue ||
                   BackupSizeThreshold.HasValue || EstTimeMaxValueBelowThreshold.HasValue || EstTimeMaxValueOverThreshold.HasValue ||
                   SkipBackup.HasValue || RetryTimes.HasValue || RetryInterval.HasValue;
        }
    }

    /// <summary>One time of day, as "HHmm", that a schedule can run at.</summary>
    public class time
    {
        public bool Selected { get; set; }
        public string Time { get; set; }
    }

    public class Scheduling
    {
        public ScheduleType Type { get; set; }
        public int Every { get; set; }
        public string Days { get; set; }
        public int MonthDay { get; set; }
        public List<time> Times { get; set; } = new List<time>();
        public bool AttemptBackupWhenMissed { get; set; }

        /// <summary>A schedule without times runs at 17:00.</summary>
        public void SetDefaultTimes()
        {
            Times = new List<time> { new time { Selected = true, Time = "1700" } };
        }
    }

    /// <summary>A limit that can be switched on or off.</summary>
    public class EnabledValue
    {
        public bool Enabled { get; set; }
        public int Value { get; set; }
    }

    public class SourcePathIgnoreFolder
    {
        public DetectionType Type { get; set; }
        [XmlElement("FolderPath")]
        public List<string> FolderPaths { get; set; } = new List<string>();
    }

    public class WebClientSettings
    {
        public string WebServerHost { get; set; }
    }

    public class PSTToBackup
    {
        [XmlElement("PST")]
        public List<string> PSTs { get; set; } = new List<string>();
    }

    public class IgnoredPSTForPassword
    {
        [XmlElement("PST")]
        public List<string> PSTs { get; set; } = new List<string>();
    }

    public class FolderClassToBackup
    {
        [XmlElement("FolderClass")]
        public List<string> FolderClassesToBackup { get; set; } = new List<string>();
    }

    public class FolderToBackup
    {
        [XmlElement("Folder")]
        public List<string> FoldersToBackup { get; set; } = new List<string>();
    }

    public class SkipFolders
    {
        [XmlElement("Folder")]
        public List<string> Folders { get; set; } = new List<string>();
    }
}
