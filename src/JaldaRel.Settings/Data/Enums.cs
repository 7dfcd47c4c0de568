namespace SafePSTMonitor.Common.SpbClient.Data.Enums
{
    /// <summary>The kinds of network a connection's settings apply to.</summary>
    public enum ConnectionType
    {
        Lan,
        Wan,
        IPRange,
        Other
    }

    public enum BackupType
    {
        Incremental
    }

    /// <summary>How the backup password is kept.</summary>
    public enum PasswordMode
    {
        Cache
    }

    /// <summary>When a backup over a connection is skipped.</summary>
    public enum SkipBackup
    {
        Never,
        Manual,
        Auto
    }

    /// <summary>Schedules run every so many hours (H) or weeks (W).</summary>
    public enum ScheduleType
    {
        H,
        W
    }
}

namespace SafePSTMonitor.Common.SpbClient.Data
{
    /// <summary>How the folders a source scan ignores are found.</summary>
    public enum DetectionType
    {
        Off,
        Auto,
        Manually,
        Both
    }

    /// <summary>The kinds of mail folder.</summary>
    public enum FolderClass
    {
        Mail,
        Calendar,
        Contact,
        Task,
        StickyNote,
        Journal,
        ConvHistory
    }
}
