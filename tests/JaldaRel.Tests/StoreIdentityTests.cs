/*
 * Builds a fake mail profile with TestPaths.UseProfiles, logs a Redemption session on to it, and
 * checks how FTOutlookProvider identifies each store: by entry ID, file path, display name, kind,
 * and whether it counts as Exchange. The second test covers a password-protected PST and an OST
 * that no profile lists, and both get bracketed tags in their names.
 */
using System.IO;
using JaldaRel.Helpers;
using Redemption;
using Xunit;

namespace JaldaRel.Tests
{
    /// <summary>Store identity (004): IDs, paths, names, kinds and Exchange or not.</summary>
    public class StoreIdentityTests
    {
        [Fact]
        public void StoresAreKnownByIdPathNameAndKind()
        {
            var folder = TestPaths.NewFolder();
            var pst = TestPaths.NewPst(folder, "Personal");
            var ost = Path.Combine(folder, "box.ost");
            // One profile section lists an OST with its server file and then a PST. The session
            // exposes them in that order as Stores[1] and Stores[2], since Redemption collections
            // are 1-based.
            TestPaths.UseProfiles("[Work]\nost=" + ost + "\nserver=" + Path.Combine(folder, "box.server") + "\npst=" + pst);

            RDOSession session = new RDOSession();
            session.Logon();
            RDOStore box = session.Stores[1];
            RDOStore personal = session.Stores[2];

            var id = FTOutlookProvider.GetStoreID(personal);
            Assert.Equal(personal.EntryID, id);
            Assert.Equal(Path.GetFullPath(pst), FTOutlookProvider.GetStorePathFromID(id));
            // Only the PST's ID resolves to a path; the server-backed store gives an empty string.
            Assert.Equal("", FTOutlookProvider.GetStorePathFromID(box.EntryID));
            Assert.Equal("Personal", FTOutlookProvider.GetStoreName(personal));
            // Without the flag the server-backed store reports its OST path; with true it reports
            // an empty string.
            Assert.Equal(Path.GetFullPath(ost), FTOutlookProvider.GetStorePath(box, false));
            Assert.Equal("", FTOutlookProvider.GetStorePath(box, true));

            // GetStoreInfo returns a nullable, and .Value expects the store to be found.
            var info = FTOutlookProvider.GetStoreInfo(ref personal).Value;
            Assert.Equal(FTOutlookProvider.FTStoreKind.Normal, info.StoreKind);
            Assert.Equal(Path.GetFullPath(pst), info.StorePath);
            info = FTOutlookProvider.GetStoreInfo(ref box).Value;
            Assert.Equal(FTOutlookProvider.FTStoreKind.Exchange, info.StoreKind);
            Assert.Equal("box", info.Name);

            Assert.True(FTOutlookProvider.GetIsExchange(ref box));
            Assert.False(FTOutlookProvider.GetIsExchange(ref personal));
            Assert.True(FTOutlookProvider.GetIsExchange(box.IPMRootFolder));
            Assert.False(FTOutlookProvider.GetIsExchange(personal.IPMRootFolder));
            // By path, the .ost counts as Exchange and the .pst does not.
            Assert.True(FTOutlookProvider.GetIsExchange(ost));
            Assert.False(FTOutlookProvider.GetIsExchange(pst));
            Assert.True(FTOutlookProvider.ProfileHasExchange(ref session));
            // In the second test a profile holding only a password-protected PST has no backupable
            // stores.
            Assert.True(FTOutlookProvider.GetAnyBackupableStores());
            Assert.Equal("box", FTOutlookProvider.GetPSTDisplayName(ost));
            Assert.Equal("Personal", FTOutlookProvider.GetPSTDisplayName(pst));
            Assert.True(FTOutlookProvider.StoreExistsInProfiles(pst));
            // A PST listed in no profile is not found.
            Assert.False(FTOutlookProvider.StoreExistsInProfiles(TestPaths.NewPst(folder, "Loose")));
            session.Logoff();
        }

        [Fact]
        public void ProtectedAndUnknownStoresAreReportedAsSuch()
        {
            var folder = TestPaths.NewFolder();
            var secret = TestPaths.NewPst(folder, "Secret", "pw");
            var ost = Path.Combine(folder, "gone.ost");
            File.WriteAllText(ost, "<pst name=\"gone\" />");
            TestPaths.UseProfiles("[Home]\npst=" + secret);

            RDOSession session = new RDOSession();
            session.Logon();
            RDOStore store = session.Stores[1];
            var info = FTOutlookProvider.GetStoreInfo(ref store).Value;
            // The protected store is flagged, and its name becomes the file name with a
            // [Password-protected] tag.
            Assert.True(info.Password);
            Assert.Equal("Secret.pst [Password-protected]", info.Name);
            Assert.Equal(FTOutlookProvider.FTStoreKind.Normal, info.StoreKind);
            Assert.False(FTOutlookProvider.GetIsExchange(ref store));
            Assert.False(FTOutlookProvider.ProfileHasExchange(ref session));
            Assert.False(FTOutlookProvider.GetAnyBackupableStores());
            Assert.Equal("Secret.pst [Password-protected]", FTOutlookProvider.GetPSTDisplayName(secret));
            // An OST that no profile lists still gets a display name: its file name tagged
            // [Exchange].
            Assert.Equal("gone.ost [Exchange]", FTOutlookProvider.GetPSTDisplayName(ost));
            session.Logoff();
        }
    }
}
