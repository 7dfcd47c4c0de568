/*
 * Tests SyncDatabase, which keeps pending item ids, each with a completed flag in the table
 * syncToExchange, and per-file discovery stats. The SQLite file sits beside the given path with a
 * .syncDB extension. The tests cover adding duplicates, marking an item done, removing an item,
 * overwriting stats, closing each connection a call opens, and a path with no folder.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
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
            // Constructing the database creates the file at once, with the given extension
            // replaced by .syncDB.
            Assert.True(File.Exists(Path.Combine(folder, "items.syncDB")));

            db.UpdateLastSyncData("AB01", false);
            db.UpdateLastSyncData("AB02", false);
            db.UpdateLastSyncData("AB03", false);
            // Adding AB01 a second time does not add a row: five calls leave four rows.
            db.UpdateLastSyncData("AB01", false);
            db.UpdateLastSyncData("AB04", false);
            using (var connection = db.GetSqlConnection())
            {
                connection.Open();
                Assert.Equal(4L, new SQLiteCommand("SELECT COUNT(*) FROM syncToExchange", connection).ExecuteScalar());
            }
            Assert.Equal(4, db.GetAllSyncData().Count);
            // With no item completed, the call with true also returns all four items.
            Assert.Equal(4, db.GetAllSyncData(true).Count);
            Assert.False(db.IsLastSyncCompleted("AB01"));
            // An unknown id reads as not completed rather than throwing.
            Assert.False(db.IsLastSyncCompleted("unknown"));

            db.UpdateLastSyncData("AB01", true);
            db.RemoveFromDatabase("AB02");
            var left = db.GetAllSyncData(true);
            // Marking AB01 completed drops it from the list returned with true, and AB02 is
            // removed outright, leaving AB03 and AB04, both still false.
            Assert.Equal(2, left.Count);
            Assert.False(left["AB03"]);
            Assert.False(left["AB04"]);
        }

        [Fact]
        public void DiscoveryStatsAreStoredReadAndUpdated()
        {
            var db = new SyncDatabase(Path.Combine(TestPaths.NewFolder(), "stats.db"));
            // An unknown path yields a stats object whose Id is null, not a null object.
            Assert.Null(db.GetDiscoveredFileStats("/mail/a.pst").Id);

            db.UpdateDiscoveredFileStats(new DiscoveryFileStats { FilePath = "/mail/a.pst", FileSizeInMB = 12.5, AccountName = "ann", IsConnectedToOutlook = true, Id = "id-1" });
            var stats = db.GetDiscoveredFileStats("/mail/a.pst");
            Assert.Equal("id-1", stats.Id);
            Assert.Equal(12.5, stats.FileSizeInMB);
            Assert.Equal("ann", stats.AccountName);
            Assert.True(stats.IsConnectedToOutlook);

            // A second write for the same FilePath and Id overwrites the earlier values.
            db.UpdateDiscoveredFileStats(new DiscoveryFileStats { FilePath = "/mail/a.pst", FileSizeInMB = 20, AccountName = "bob", IsConnectedToOutlook = false, Id = "id-1" });
            stats = db.GetDiscoveredFileStats("/mail/a.pst");
            Assert.Equal(20, stats.FileSizeInMB);
            Assert.Equal("bob", stats.AccountName);
            Assert.False(stats.IsConnectedToOutlook);
        }

        [Fact]
        public void EveryCallClosesTheConnectionItOpens()
        {
            var folder = TestPaths.NewFolder();
            var open = new HashSet<SQLiteConnection>();
            // Changed is a static event that sees every connection in the process, so the handler
            // keeps only connections to files under this test's folder and locks the set against
            // other threads.
            SQLiteConnectionEventHandler track = (sender, e) =>
            {
                var connection = (SQLiteConnection)sender;
                lock (open)
                {
                    if (e.EventType == SQLiteConnectionEventType.Opened && connection.FileName.StartsWith(folder))
                        open.Add(connection);
                    else if (e.EventType == SQLiteConnectionEventType.Closed)
                        open.Remove(connection);
                }
            };
            SQLiteConnection.Changed += track;
            try
            {
                var db = new SyncDatabase(Path.Combine(folder, "open.db"));
                db.UpdateLastSyncData("AB01", false);
                db.GetAllSyncData();
                db.RemoveFromDatabase("AB01");
                db.UpdateDiscoveredFileStats(new DiscoveryFileStats { FilePath = "/mail/a.pst", AccountName = "ann", Id = "id-1" });
                Assert.Empty(open);
            }
            finally
            {
                // Unsubscribed in finally because the static handler would otherwise outlive the
                // test.
                SQLiteConnection.Changed -= track;
            }
        }

        [Fact]
        public void ADatabaseNamedWithoutAFolderHoldsNothing()
        {
            var db = new SyncDatabase("bare.db");
            db.UpdateLastSyncData("AB01", false);
            // With no folder in the path, the write raises no error and nothing is read back.
            Assert.Empty(db.GetAllSyncData());
        }
    }
}
