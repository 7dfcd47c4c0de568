/*
 * Tests SyncObserver and SyncFolderObserver. Both take entry ids of items saved in a cached
 * mailbox store, wait until the server copy holds them, keep the pending ids in a SyncDatabase and
 * report progress through a log callback. OpenMailbox points a profile at an .ost and a server
 * file in the test's folder and saves three items. CompletesOnceTheServerHasThem then makes the
 * server hold them by copying the .ost file to the server path. With 1 as the last constructor
 * argument the watch waits for the server; with 0 it ends, logging that the online store did not
 * respond.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using JaldaRel.SyncObserver;
using Redemption;
using Xunit;
using Observer = JaldaRel.SyncObserver.SyncObserver;

namespace JaldaRel.Tests
{
    /// <summary>
    /// The sync observers (006): items written into an Exchange mailbox's cached store are watched
    /// until the server's copy has them. They poll every ten seconds.
    /// </summary>
    public class SyncObserverTests
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so every test gets a fresh folder and an
        /// empty message list.
        /// </summary>
        private readonly string folder = TestPaths.NewFolder();
        private readonly List<string> messages = new List<string>();
        private string Ost => Path.Combine(folder, "box.ost");
        private string Server => Path.Combine(folder, "box.server");

        private RDOStore OpenMailbox(out List<string> ids)
        {
            TestPaths.UseProfiles("[Work]\nost=" + Ost + "\nserver=" + Server);
            var session = new RDOSession();
            session.Logon();
            var box = session.Stores.DefaultStore;
            var inbox = box.GetDefaultFolder(rdoDefaultFolders.olFolderInbox);
            var sent = box.GetDefaultFolder(rdoDefaultFolders.olFolderSentMail);
            // Two items go to the Inbox and one to Sent Items, so the folder observer has two
            // folders to check.
            ids = new[] { inbox, inbox, sent }.Select(f =>
            {
                var mail = f.Items.Add();
                mail.Subject = "item";
                mail.Save();
                return mail.EntryID;
            }).ToList();
            return box;
        }

        /// <summary>Starts the wait, puts the items on the server a second later and returns its result.</summary>
        private async Task<bool> CompletesOnceTheServerHasThem(Func<bool> isSyncCompleted)
        {
            // The wait runs on the thread pool so the test can change the server's state
            // meanwhile.
            var waiting = Task.Run(isSyncCompleted);
            await Task.Delay(1000);
            // After one second the wait must still be running, since the server file does not
            // exist yet.
            Assert.False(waiting.IsCompleted);
            File.Copy(Ost, Server);
            // WhenAny returns whichever task ends first, so the wait must finish within 30 seconds
            // or Assert.Same fails.
            Assert.Same(waiting, await Task.WhenAny(waiting, Task.Delay(30000)));
            return await waiting;
        }

        private void Log(string message)
        {
            // Locked because the observer calls Log from a pool thread while the test reads the
            // list.
            lock (messages)
                messages.Add(message);
        }

        [Fact]
        public async Task ItemsAreWatchedUntilTheServerHasThem()
        {
            var box = OpenMailbox(out var ids);
            var observer = new Observer(ids, box, Path.Combine(folder, "sync.db"), Log, 1);
            Assert.Equal(3, observer.TotalCount);
            Assert.True(await CompletesOnceTheServerHasThem(() => observer.IsSyncCompleted()));
            Assert.Equal(3, observer.SyncedCount);
            Assert.Contains("No response from server so far... Waiting...", messages);
            Assert.Contains("100 % completed...", messages);
            // After completion no pending ids are left in the database.
            Assert.Empty(new SyncDatabase(Path.Combine(folder, "sync.db")).GetAllSyncData());
            observer.Dispose();
        }

        [Fact]
        public void CancellingOrASilentServerEndsTheWatch()
        {
            var box = OpenMailbox(out var ids);
            var cancelled = new Observer(ids, box, Path.Combine(folder, "cancel.db"), Log, 1) { CancelSync = () => true };
            // A CancelSync that returns true ends the watch without completing.
            Assert.False(cancelled.IsSyncCompleted());
            Assert.Contains("Observation canceled ...", messages);

            var silent = new Observer(ids, box, Path.Combine(folder, "silent.db"), Log, 0);
            Assert.False(silent.IsSyncCompleted());
            Assert.Contains("Observation canceled  due to no response from online store", messages);

            var folders = new SyncFolderObserver(ids, box, new MAPIUtils(), Path.Combine(folder, "folders-silent.db"), Log, 0);
            Assert.False(folders.IsSyncCompleted());
            // One no-response message each from the item observer and the folder observer;
            // EndsWith matches both wordings, including the one with a doubled space.
            Assert.Equal(2, messages.Count(m => m.EndsWith("due to no response from online store")));
        }

        [Fact]
        public async Task FoldersAreWatchedUntilTheServerHasTheirItems()
        {
            var box = OpenMailbox(out var ids);
            var observer = new SyncFolderObserver(ids, box, new MAPIUtils(), Path.Combine(folder, "folders.db"), Log, 1);
            Assert.Equal(3, observer.TotalCount);
            Assert.True(await CompletesOnceTheServerHasThem(() => observer.IsSyncCompleted()));
            Assert.Empty(new SyncDatabase(Path.Combine(folder, "folders.db")).GetAllSyncData());

            // An item the store cannot open and a folder the server does not have yet hold back
            // only their own items: the others are matched and checked in the same pass.
            var later = box.IPMRootFolder.Folders.Add("Later").Items.Add();
            later.Save();
            // "00FF" is an id the store cannot open, and the new item sits in a folder that exists
            // only in the cached store.
            var pending = new List<string> { "00FF", later.EntryID }.Concat(ids).ToList();
            var cancelled = new SyncFolderObserver(pending, box, new MAPIUtils(), Path.Combine(folder, "unknown.db"), Log, 1) { CancelSync = () => true };
            Assert.False(cancelled.IsSyncCompleted());
            // After the cancelled pass only those two ids remain pending, in that order.
            Assert.Equal(new[] { "00FF", later.EntryID }, new SyncDatabase(Path.Combine(folder, "unknown.db")).GetAllSyncData().Keys);
        }
    }
}
