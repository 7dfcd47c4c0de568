using System;
using System.IO;
using JaldaRel.SyncObserver;
using Xunit;

namespace JaldaRel.Tests
{
    /// <summary>The sync database (006): pending items and discovery-file stats.</summary>
    public class SyncDatabaseTests
    {
        [Fact]
        public void PendingItemsAreAddedReadAndRemoved()
        {
            var folder = TestPaths.NewFolder();
            var db = new SyncDatabase(Path.Combine(folder, "items.db"));
            Assert.True(File.Exists(Path.Combine(folder, "items.syncDB")));

            db.UpdateLastSyncData("AB01", false);
            db.UpdateLastSyncData("AB02", false);
            db.UpdateLastSyncData("AB03", false);
            db.UpdateLastSyncData("AB01", false);
            db.UpdateLastSyncData("AB04", false);
            Assert.Equal(4, db.GetAllSyncData().Count);
            Assert.Equal(4, db.GetAllSyncData(true).Count);
            Assert.False(db.IsLastSyncCompleted("AB01"));
            Assert.False(db.IsLastSyncCompleted("unknown"));

            db.UpdateLastSyncData("AB01", true);
            db.RemoveFromDatabase("AB02");
            var left = db.GetAllSyncData(true);
            Assert.Equal(2, left.Count);
            Assert.False(left["AB03"]);
            Assert.False(left["AB04"]);
        }

        [Fact]
        public void DiscoveryStatsAreStoredReadAndUpdated()
        {
            var db = new SyncDatabase(Path.Combine(TestPaths.NewFolder(), "stats.db"));
            Assert.Null(db.GetDiscoveredFileStats("/mail/a.pst").Id);

            db.UpdateDiscoveredFileStats(new DiscoveryFileStats { FilePath = "/mail/a.pst", FileSizeInMB = 12.5, AccountName = "ann", IsConnectedToOutlook = true, Id = "id-1" });
            var stats = db.GetDiscoveredFileStats("/mail/a.pst");
            Assert.Equal("id-1", stats.Id);
            Assert.Equal(12.5, stats.FileSizeInMB);
            Assert.Equal("ann", stats.AccountName);
            Assert.True(stats.IsConnectedToOutlook);

            db.UpdateDiscoveredFileStats(new DiscoveryFileStats { FilePath = "/mail/a.pst", FileSizeInMB = 20, AccountName = "bob", IsConnectedToOutlook = false, Id = "id-1" });
            stats = db.GetDiscoveredFileStats("/mail/a.pst");
            Assert.Equal(20, stats.FileSizeInMB);
            Assert.Equal("bob", stats.AccountName);
            Assert.False(stats.IsConnectedToOutlook);
        }

        [Fact]
        public void ADatabaseNamedWithoutAFolderHoldsNothing()
        {
            var db = new SyncDatabase("bare.db");
            db.UpdateLastSyncData("AB01", false);
            Assert.Empty(db.GetAllSyncData());
        }
    }
}
