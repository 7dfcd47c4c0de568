/*
 * Tests FTStoreAgent, which pairs data files found under a source folder with backup files under a
 * destination folder. It records store GUIDs and hashes through FTDbProvider and deletes backups
 * whose source stores are gone. Sql writes rows straight into that database so a test can preset
 * what the agent later reads: a known GUID for a path, an unchanged file-time hash, or pairs whose
 * source file no longer exists. Run wraps GetBeStores and always excludes a subfolder named
 * "ignored". Pairs hold open sessions that each test ends with Release.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using JaldaRel.Database;
using JaldaRel.Helpers;
using JaldaRel.Helpers.Metadata;
using JaldaRel.StoreProvider;
using JaldaRel.Utils;
using Redemption;
using Xunit;

namespace JaldaRel.Tests
{
    /// <summary>The store provider (003): data files paired with their backups.</summary>
    public class StoreProviderTests
    {
        private static void Sql(string sql, params object[] values)
        {
            // The result is discarded; the call runs only for its effect on FTDbProvider's
            // database before a direct connection is opened on DatabasePath.
            FTDbProvider.GetStoreHash("");
            using (var connection = new SQLiteConnection("Data Source=" + FTDbProvider.DatabasePath + ";"))
            {
                connection.Open();
                using (var cmd = connection.CreateCommand())
                {
                    cmd.CommandText = sql;
                    for (int i = 0; i < values.Length; i++)
                        cmd.Parameters.AddWithValue("@p" + i, values[i]);
                    cmd.ExecuteNonQuery();
                }
            }
        }

        private static List<FTSyncBEStore> Run(FTStoreAgent agent, string left, string right, bool createPst, params string[] filter)
        {
            var list = new StringCollection();
            list.AddRange(filter);
            // The filter arrives as a params array and is copied into the StringCollection that
            // GetBeStores takes; an empty filter is also passed.
            return agent.GetBeStores(left, right, new List<string> { Path.Combine(left, "ignored") }, createPst, list, true).ToList();
        }

        [Fact]
        public void DataFilesArePairedWithBackupsAndFoundAgain()
        {
            var root = TestPaths.NewFolder();
            // The backup folder is not created here; pairing has to produce it.
            var left = Directory.CreateDirectory(Path.Combine(root, "source")).FullName + "/";
            var right = Path.Combine(root, "backup") + "/";
            var loose = TestPaths.NewPst(left, "Loose");
            var held = TestPaths.NewPst(Directory.CreateDirectory(Path.Combine(left, "sub")).FullName, "Held");
            // This file lies under the excluded folder, so it is not among the three files found
            // below.
            TestPaths.NewPst(Directory.CreateDirectory(Path.Combine(left, "ignored")).FullName, "Ignored");
            var ost = Path.Combine(left, "box.ost");
            // The .ost file uses the same markup as a store file, so it opens as a store named
            // "box".
            File.WriteAllText(ost, "<pst name=\"box\" />");
            // The profile lists the .ost and Held; Loose is in no profile.
            TestPaths.UseProfiles("[Work]\nost=" + ost + "\npst=" + held);

            var errors = new FTSyncErrors();
            var agent = new FTStoreAgent(ref errors, false, true, "Test", true, TestPaths.NewFolder());
            var pairs = Run(agent, left, right, true);
            // Three files are found (Loose, Held and box.ost), two of them counted as new, and
            // each found file yields one pair.
            Assert.Equal(3, errors.FoundFiles);
            Assert.Equal(2, errors.NewFiles);
            Assert.Equal(0, errors.Failed);
            Assert.Equal(3, pairs.Count);

            var loosePair = pairs.Single(p => p.LeftStorePath == loose);
            // Loose, which is in no profile, is copied to the top of the backup folder, and both
            // sides of its pair use one session.
            Assert.True(loosePair.StoreCopied);
            Assert.Equal(Path.Combine(right, "Loose.pst"), loosePair.RightStorePath);
            Assert.Same(loosePair.LeftSession, loosePair.RightSession);
            var heldPair = pairs.Single(p => p.LeftStorePath == held);
            // Held is in the profile and is not copied, yet its backup still keeps the relative
            // subfolder "sub" and opens under the same name.
            Assert.False(heldPair.StoreCopied);
            Assert.Equal(Path.Combine(right, "sub", "Held.pst"), heldPair.RightStorePath);
            Assert.Equal("Held", heldPair.RightStore.Name);
            var boxPair = pairs.Single(p => p.LeftStorePath == ost);
            // The .ost file's backup takes a .pst extension.
            Assert.Equal(Path.Combine(right, "box.pst"), boxPair.RightStorePath);
            // The source GUID is both in the source store's metadata and in the NTFS stream of the
            // backup file.
            Assert.Equal(heldPair.SRCGuid, StoreMetaUtils.GetMetaDataForStore(heldPair.LeftStore).GUID);
            Assert.Equal(heldPair.SRCGuid, StoreMetaUtils.GetMetaDataForFile(heldPair.RightStorePath, MetaDataLocation.NTFSStream).SrcGUID);
            foreach (var pair in pairs)
            {
                var leftSession = pair.LeftSession;
                var rightSession = pair.RightSession;
                // Release logs off both sessions and clears the pair's LeftSession.
                pair.Release();
                Assert.False(leftSession.LoggedOn);
                Assert.False(rightSession.LoggedOn);
                Assert.Null(pair.LeftSession);
            }

            File.Delete(loose);
            TestPaths.NewPst(left, "Loose");
            // Loose is recreated as a new file, and a row ties its path to the old source GUID
            // with an empty hash, so the agent finds the earlier pairing by GUID and reuses the
            // same backup.
            Sql("INSERT OR REPLACE INTO tblStores (FilePath, StoreGUID, StoreHash) VALUES (@p0, @p1, @p2)", loose, loosePair.SRCGuid.ToString(), "");
            errors = new FTSyncErrors();
            agent = new FTStoreAgent(ref errors, false, true, "Test", true, TestPaths.NewFolder());
            var byGuid = Run(agent, left, right, true, loose);
            Assert.Equal(loosePair.DESTGuid, byGuid.Single().DESTGuid);
            Assert.Equal(loosePair.RightStorePath, byGuid.Single().RightStorePath);
            // The filter limits the pairs returned to the one file, but all three files are still
            // counted as found.
            Assert.Equal(3, errors.FoundFiles);
            byGuid.ForEach(p => p.Release());

            // Copy.pst has the same content as Loose, yet gets its own source GUID and backup
            // path: four distinct values of each below.
            File.Copy(loose, Path.Combine(left, "Copy.pst"));
            errors = new FTSyncErrors();
            agent = new FTStoreAgent(ref errors, false, true, "Test", true, TestPaths.NewFolder());
            var again = Run(agent, left, right, true);
            Assert.Equal(4, again.Count);
            Assert.Equal(0, errors.NewFiles);
            // Of the four pairs only one is copied, and Held and box keep their earlier
            // destination GUIDs.
            Assert.Single(again, p => p.StoreCopied);
            Assert.Equal(heldPair.DESTGuid, again.Single(p => p.LeftStorePath == held).DESTGuid);
            Assert.Equal(boxPair.DESTGuid, again.Single(p => p.LeftStorePath == ost).DESTGuid);
            Assert.Equal(4, again.Select(p => p.SRCGuid).Distinct().Count());
            Assert.Equal(4, again.Select(p => p.RightStorePath).Distinct().Count());
            again.ForEach(p => p.Release());

            // The stored hash is set to Held's current file-time hash, so the agent sees the file
            // as unchanged, marks the pair NothingChanged and opens no session for it.
            Sql("INSERT OR REPLACE INTO tblStores (FilePath, StoreHash) VALUES (@p0, @p1)", held, FileTimeUtils.GetFileTimeHash(held));
            var unchanged = Run(new FTStoreAgent(false, true, true, TestPaths.NewFolder()), left, right, true, held).Single();
            Assert.True(unchanged.NothingChanged);
            Assert.Null(unchanged.LeftSession);
            unchanged.Release();
        }

        [Fact]
        public void WithoutCreatePstAProfilesStoreIsSkipped()
        {
            var left = TestPaths.NewFolder();
            var held = TestPaths.NewPst(left, "Held");
            TestPaths.UseProfiles("[Work]\npst=" + held);
            var errors = new FTSyncErrors();
            var agent = new FTStoreAgent(ref errors, false, true, "Test", true, TestPaths.NewFolder());
            // With createPst false, the store listed in the profile is found but skipped: no pair
            // and nothing new.
            Assert.Empty(Run(agent, left, TestPaths.NewFolder(), false));
            Assert.Equal(1, errors.FoundFiles);
            Assert.Equal(1, errors.SkippedFiles);
            Assert.Equal(0, errors.NewFiles);
        }

        [Fact]
        public void StoresAreFoundByPathAndOstFilesListed()
        {
            var folder = TestPaths.NewFolder();
            var pst = TestPaths.NewPst(folder, "Plain");
            var ost = Path.Combine(folder, "second.ost");
            TestPaths.UseProfiles("[First]\npst=" + TestPaths.NewPst(folder, "Other") + "\n[Second]\nost=" + ost);
            var agent = new FTStoreAgent(false, true);
            // Logging on to the default session succeeds while profiles exist and fails once the
            // profile list is empty.
            Assert.True(agent.TryLogOnToDefaultSession());
            RDOSession session = null;
            Assert.Equal("Plain", agent.GetStore(ref session, pst).Name);
            // second.ost is never written to disk; it is found through its profile entry, while
            // missing.ost, which is in no profile, gives null.
            Assert.Equal("second", agent.GetStore(ref session, ost).Name);
            Assert.Null(agent.GetStore(ref session, Path.Combine(folder, "missing.ost")));
            // GetStore filled the session passed by reference as null, so it can be logged off
            // here.
            session.Logoff();
            Assert.Equal(new[] { ost }, agent.GetOstStores(folder, new List<string>(), false));
            // A backup path is mapped back under the source folder: "/backup/x/a.pst" with root
            // "/backup" gives the folder plus x/a.pst.
            Assert.Equal(Path.Combine(folder, "x", "a.pst"), agent.GetLeftStorePath("/backup/x/a.pst", folder, "/backup"));

            TestPaths.UseProfiles("");
            Assert.False(agent.TryLogOnToDefaultSession());
        }

        [Fact]
        public void BackupsOfDeletedStoresAreDeleted()
        {
            var folder = TestPaths.NewFolder();
            var backup = TestPaths.NewPst(folder, "Backup");
            Guid gone = Guid.NewGuid(), kept = Guid.NewGuid(), lost = Guid.NewGuid();
            // Gone's and Lost's files do not exist; Gone is paired with the store whose path is
            // the existing backup file, and Lost with a GUID that has no store row.
            Sql("INSERT INTO tblStores (FilePath, StoreGUID) VALUES (@p0, @p1), (@p2, @p3), (@p4, @p5)",
                Path.Combine(folder, "Gone.pst"), gone.ToString(), backup, kept.ToString(), Path.Combine(folder, "Lost.pst"), lost.ToString());
            Sql("INSERT INTO tblStorePairs (SrcGUID, DestGUID) VALUES (@p0, @p1), (@p2, @p3)", gone.ToString(), kept.ToString(), lost.ToString(), Guid.NewGuid().ToString());

            var errors = new FTSyncErrors();
            new FTStoreAgent(ref errors, false, true, "Test").SyncDeletedStores();
            // Only the backup of Gone is deleted (one deletion); both missing stores leave the
            // store list, and Gone no longer has a pair.
            Assert.False(File.Exists(backup));
            Assert.Equal(1, errors.DeletedFiles);
            Assert.False(FTDbProvider.GetStoreIDList().ContainsKey(gone));
            Assert.False(FTDbProvider.GetStoreIDList().ContainsKey(lost));
            Assert.Equal(Guid.Empty, FTDbProvider.GetStorePairGUID(gone, true));
        }
    }
}
