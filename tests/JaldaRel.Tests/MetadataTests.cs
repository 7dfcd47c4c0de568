/*
 * Checks where pairing metadata for PST stores is written and read: hidden inside the open store,
 * in a .metadata side file, and in an NTFS alternate stream. It also checks how source and
 * destination metadata are generated, matched and found again under a backup root. The last test
 * saves, reloads and deletes per-store folder filters through FolderFilterManager. Stores are
 * opened with a Redemption RDOSession on PSTs made by TestPaths.NewPst.
 */
using System;
using System.IO;
using JaldaRel.Helpers;
using JaldaRel.Helpers.Metadata;
using JaldaRel.Helpers.Metadata.FTOutlookStoreMetaUtils;
using Redemption;
using Xunit;

namespace JaldaRel.Tests
{
    /// <summary>Pairing metadata (004) and the folder filter file.</summary>
    public class MetadataTests
    {
        [Fact]
        public void MetadataIsKeptInTheStoreTheSideFileAndTheNamedStream()
        {
            TestPaths.UseProfiles("");
            var folder = TestPaths.NewFolder();
            var path = TestPaths.NewPst(folder, "Source");
            var meta = new StoreMetaData { GUID = Guid.NewGuid(), StorePath = path, DestPath = "/backup/Source.pst" };

            var session = new RDOSession();
            var store = session.LogonPstStore(path);
            // The hidden-metadata check turns from false to true once SetMetaDataForStore writes
            // into the open store.
            Assert.False(FTOutlookStoreMetaUtils.ExistsRDOHiddenMeta(store));
            StoreMetaUtils.SetMetaDataForStore(store, meta);
            Assert.True(FTOutlookStoreMetaUtils.ExistsRDOHiddenMeta(store));
            Assert.Equal(meta.GUID, StoreMetaUtils.GetMetaDataForStore(store).GUID);
            // Reading by path while the store is still logged on gives null. The path overload
            // also gives null for a missing file and does not create that file.
            Assert.Null(StoreMetaUtils.GetMetaDataForStore(path));
            Assert.Null(StoreMetaUtils.GetMetaDataForStore(Path.Combine(folder, "NoSuchStore.pst")));
            Assert.False(File.Exists(Path.Combine(folder, "NoSuchStore.pst")));
            session.Logoff();
            // After Logoff the same path read returns the metadata the store now holds.
            Assert.Equal("/backup/Source.pst", StoreMetaUtils.GetMetaDataForStore(path).DestPath);

            StoreMetaUtils.SetMetaDataForFile(path, meta, MetaDataLocation.MetaFile);
            Assert.True(File.Exists(Path.Combine(folder, "Source.metadata")));
            Assert.Equal(meta.GUID, StoreMetaUtils.GetMetaDataForFile(path, MetaDataLocation.MetaFile).GUID);
            // Only the locations asked for are read: the side file was written, yet asking for the
            // stream alone still gives null.
            Assert.Null(StoreMetaUtils.GetMetaDataForFile(path, MetaDataLocation.NTFSStream));
            var other = new StoreMetaData { GUID = Guid.NewGuid() };
            StoreMetaUtils.SetMetaDataForFile(path, meta, MetaDataLocation.NTFSStream);
            // A second write to the stream replaces the first, so other's GUID is what remains.
            StoreMetaUtils.SetMetaDataForFile(path, other, MetaDataLocation.NTFSStream);
            Assert.True(File.Exists(path + ":SPB_Metadata"));
            // With both locations flagged, the stream's value (other) is returned and not the side
            // file's (meta), so the stream takes precedence.
            Assert.Equal(other.GUID, StoreMetaUtils.GetMetaDataForFile(path, MetaDataLocation.NTFSStream | MetaDataLocation.MetaFile).GUID);
        }

        [Fact]
        public void PairsAreGeneratedValidatedAndFoundUnderABackupRoot()
        {
            var src = new StoreMetaData { GUID = Guid.NewGuid(), StoreID = "S1", StorePath = "/mail/a.pst" };
            var dest = StoreMetaUtils.GenerateDestMetaData(ref src);
            // IsAPair is directional: the generated destination pairs with src only in this order.
            Assert.True(StoreMetaUtils.IsAPair(src, dest));
            Assert.False(StoreMetaUtils.IsAPair(dest, src));

            var same = new StoreMetaData { GUID = src.GUID };
            Assert.True(StoreMetaUtils.StoresEqual(src, same));
            var copy = new StoreMetaData { GUID = src.GUID };
            // Two records with the same GUID validate as a pair; copy gets a new GUID, after which
            // the two form a proper pair.
            Assert.True(StoreMetaUtils.ValidatePair(ref copy, ref same));
            Assert.NotEqual(src.GUID, copy.GUID);
            Assert.True(StoreMetaUtils.IsAPair(copy, same));
            var stranger = new StoreMetaData { GUID = Guid.NewGuid() };
            // Records with unrelated GUIDs fail validation.
            Assert.False(StoreMetaUtils.ValidatePair(ref src, ref stranger));

            var left = new StoreMetaData();
            var right = new StoreMetaData();
            StoreMetaUtils.GenerateEqualPair(ref left, ref right);
            // The two records are cross-linked: left.DestPath takes right's path and right.SrcPath
            // takes left's.
            StoreMetaUtils.SetStoreIDAndPath(ref left, ref right, "L", "/mail/b.pst", "R", "/backup/b.pst");
            Assert.True(StoreMetaUtils.IsAPair(left, right));
            Assert.Equal("/backup/b.pst", left.DestPath);
            Assert.Equal("/mail/b.pst", right.SrcPath);

            var root = TestPaths.NewFolder();
            var sub = Directory.CreateDirectory(Path.Combine(root, "sub")).FullName;
            var backup = TestPaths.NewPst(sub, "moved");
            StoreMetaUtils.SetMetaDataForFile(backup, right, MetaDataLocation.NTFSStream);
            // The search goes into subfolders, so the PST under sub is found; with the true flag
            // the same root yields nothing.
            Assert.Equal(new[] { backup }, StoreMetaUtils.FindPSTFiles(root));
            Assert.Empty(StoreMetaUtils.FindPSTFiles(root, true));
            // The destination lookup must match both the pair and the source path: a different
            // source path gives null, and so does the true flag.
            Assert.Equal(backup, StoreMetaUtils.FindDestinationStoreFile(ref left, root, "/mail/b.pst").StorePath);
            Assert.Null(StoreMetaUtils.FindDestinationStoreFile(ref left, root, "/mail/b.pst", true));
            Assert.Equal(right.GUID, StoreMetaUtils.FindDestinationStoreFile(left.GUID, root, "/mail/b.pst").GUID);
            Assert.Null(StoreMetaUtils.FindDestinationStoreFile(left.GUID, root, "/mail/other.pst"));
        }

        [Fact]
        public void FolderFiltersAreSavedReadAndDeleted()
        {
            var folder = Path.Combine(TestPaths.NewFolder(), "settings");
            var manager = new FolderFilterManager(folder);
            Assert.False(manager.IsFilterOn("Store1"));
            var store = new StoreFilters { StorageID = "Store1" };
            store.Add(@"\\Mail\Inbox");
            store.Add(@"\\Mail", true);
            manager.Filters.StoreFilters.Add(store);
            manager.Save();

            var read = new FolderFilterManager(folder);
            // Storage IDs are matched regardless of case, both here and in the indexer and
            // DeleteFilter below.
            Assert.True(read.IsFilterOn("STORE1"));
            Assert.True(read.Filters["Store1"].Contains(@"\\Mail\Inbox"));
            // The entry added with true is what ContainsRoot reports.
            Assert.True(read.Filters["Store1"].ContainsRoot());
            read.DeleteFilter("store1");
            read.Save();
            // Refresh reloads from disk, so the older manager sees the deletion that another
            // instance saved.
            manager.Refresh();
            Assert.False(manager.IsFilterOn("Store1"));
        }
    }
}
