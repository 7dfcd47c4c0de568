using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using JaldaRel.Helpers;
using JaldaRel.Helpers.Metadata.FTOutlookStoreMetaUtils;
using JaldaRel.OutlookFilters;
using Redemption;
using Xunit;

namespace JaldaRel.Tests
{
    /// <summary>Folders (004): paths, creation, hidden folders, copy validation, item filters and hashes.</summary>
    public class FolderTests
    {
        private const string PublicStrings = "{00020329-0000-0000-C000-000000000046}";

        /// <summary>
        /// Each call logs a new session on to a new PST in a new folder, so tests share no store;
        /// the name becomes the top of every folder path, as in \\Mail\Projects.
        /// </summary>
        private static RDOStore NewStore(string name = "Mail")
        {
            TestPaths.UseProfiles("");
            return new RDOSession().LogonPstStore(TestPaths.NewPst(TestPaths.NewFolder(), name));
        }

        /// <summary>
        /// The setter runs before Save, so the values it puts in Fields are stored with the item
        /// and are seen by the folder's table and hash.
        /// </summary>
        private static RDOMail AddItem(RDOFolder folder, string subject, Action<RDOMail> set = null)
        {
            var mail = folder.Items.Add();
            mail.Subject = subject;
            set?.Invoke(mail);
            mail.Save();
            return mail;
        }

        /// <summary>
        /// GetIDsFromNames gives the named property's id, and ORing 0x101E fills the low 16 bits
        /// with the property type to form a full tag; the filter test stores a string array under
        /// it.
        /// </summary>
        private static int Categories(RDOFolder folder)
        {
            return folder.GetIDsFromNames(PublicStrings, "Keywords") | 0x101E;
        }

        [Fact]
        public void FoldersAreMadeAndFoundByPathAndId()
        {
            var store = NewStore();
            // A slash inside a name stays in the folder's Name (Work/Home, checked below) but is
            // written as %2F in FolderPath; only backslashes split the path.
            var task = FTOutlookProvider.CreateFolder(store, @"\\Mail\Projects\Work/Home", "IPF.Task");
            Assert.Equal(@"\\Mail\Projects\Work%2FHome", task.FolderPath);
            Assert.Equal("IPM.Task", task.DefaultMessageClass);
            // Projects, made on the way to the last folder, gets the mail class rather than the
            // class asked for the last folder.
            Assert.Equal("IPM.Note", store.IPMRootFolder.Folders["Projects"].DefaultMessageClass);
            // Creating the same path again returns the existing folder rather than making a second
            // one.
            Assert.Equal(task.EntryID, FTOutlookProvider.CreateFolder(store, @"\\Mail\Projects\Work/Home", "IPF.Task").EntryID);
            Assert.Equal(task.EntryID, FTOutlookProvider.GetFolderFromPath(store, task.FolderPath).EntryID);
            Assert.Equal(store.IPMRootFolder.EntryID, FTOutlookProvider.GetFolderFromPath(store, @"\\Mail").EntryID);
            Assert.Null(FTOutlookProvider.GetFolderFromPath(store, @"\\Mail\Projects\Missing"));
            Assert.Equal("Work/Home", FTOutlookProvider.GetFolderFromID(task.EntryID, ref store).Name);
            // An entry ID that names no folder gives null rather than throwing.
            Assert.Null(FTOutlookProvider.GetFolderFromID("00", ref store));

            var copy = NewStore("Copy");
            // Given a source store, the path is rebased from the source's top name, Mail, to the
            // target's, Copy.
            var copied = FTOutlookProvider.CreateFolder(copy, store, @"\\Mail\Projects\Work%2FHome", "IPF.Task");
            Assert.Equal(@"\\Copy\Projects\Work%2FHome", copied.FolderPath);
            var calendar = FTOutlookProvider.CreateFolder(store, @"\\Mail\Dates", "IPF.Appointment");
            FTOutlookProvider.CreateFolder(store, @"\\Mail\Dates\Sub", "IPF.Note");
            // Dates is missing in Copy, so it is made with the class of the source's Dates folder
            // (IPM.Appointment) rather than the IPF.Note asked for Sub.
            FTOutlookProvider.CreateFolder(copy, store, @"\\Mail\Dates\Sub", "IPF.Note");
            Assert.Equal("IPM.Appointment", copy.IPMRootFolder.Folders["Dates"].DefaultMessageClass);

            // The \\ prefix and the top name are dropped; a path that is only the top name gives
            // an empty string, and a second argument names the prefix to drop instead.
            Assert.Equal(@"Inbox\Sub", FTOutlookProvider.PathWithoutTopName(@"\\Mailbox\Inbox\Sub"));
            Assert.Equal("", FTOutlookProvider.PathWithoutTopName(@"\\Mailbox"));
            Assert.Equal(@"Inbox\Sub", FTOutlookProvider.PathWithoutTopName(@"X\\Mailbox\Inbox\Sub", @"X\\Mailbox"));
            // IPM.Appointment.Custom maps by its leading IPM.Appointment part, IPM.Activity maps
            // to the journal class, and an unknown class falls back to IPF.Note.
            Assert.Equal("IPF.Appointment", FTOutlookProvider.GetRdoFolderTypeFromItemType("IPM.Appointment.Custom"));
            Assert.Equal("IPF.Journal", FTOutlookProvider.GetRdoFolderTypeFromItemType("IPM.Activity"));
            Assert.Equal("IPF.Note", FTOutlookProvider.GetRdoFolderTypeFromItemType("IPM.Unknown"));
            store.Session.Logoff();
            copy.Session.Logoff();
        }

        [Fact]
        public void HiddenFoldersAndCopyValidationFollowTheFilters()
        {
            var store = NewStore();
            FTOutlookStoreMetaUtils.CreateRDOHiddenMeta(store, "<StoreMeta />");
            var hidden = store.IPMRootFolder.Folders[FTOutlookStoreMetaUtils.MetaName];
            var inbox = store.GetDefaultFolder(rdoDefaultFolders.olFolderInbox);
            Assert.True(FTOutlookProvider.IsFolderHidden(ref hidden));
            Assert.False(FTOutlookProvider.IsFolderHidden(ref inbox));

            AddItem(inbox, "hello");
            var tasks = store.GetDefaultFolder(rdoDefaultFolders.olFolderTasks);
            AddItem(tasks, "to do");
            var empty = FTOutlookProvider.CreateFolder(store, @"\\Mail\Inbox\Empty", "IPF.Note");
            var root = store.IPMRootFolder;
            // The flag for each item class that ValidateRDOFolderCopy receives: true for IPM.Note
            // and false for IPM.Task.
            var classes = new Dictionary<string, bool> { { "IPM.Note", true }, { "IPM.Task", false } };

            // From the top folder with an empty list, the hidden folder's path is returned. The
            // inbox with its mail item, its empty subfolder, the tasks folder with its task and
            // the top folder itself are not.
            var valid = FTOutlookProvider.ValidateRDOFolderCopy(ref root, new List<string>(), classes);
            Assert.Contains(hidden.FolderPath, valid);
            Assert.DoesNotContain(inbox.FolderPath, valid);
            Assert.DoesNotContain(empty.FolderPath, valid);
            Assert.DoesNotContain(tasks.FolderPath, valid);
            Assert.DoesNotContain(root.FolderPath, valid);

            // A list that already holds the inbox path comes back as exactly that one path, with
            // nothing added from the inbox or its empty subfolder.
            valid = FTOutlookProvider.ValidateRDOFolderCopy(ref inbox, new List<string> { inbox.FolderPath }, classes);
            Assert.Equal(new[] { inbox.FolderPath }, valid);
            // With the last argument true, the inbox gives no path at all.
            valid = FTOutlookProvider.ValidateRDOFolderCopy(ref inbox, new List<string>(), classes, true);
            Assert.Empty(valid);
            store.Session.Logoff();
        }

        [Fact]
        public void FiltersLeaveOutPrivateOldCategorisedAndCompletedItems()
        {
            var store = NewStore();
            var mails = store.GetDefaultFolder(rdoDefaultFolders.olFolderInbox);
            // Every inbox item carries a time under 0x0E060040; only "old" is set seven months
            // back, past the six-month limit used below.
            AddItem(mails, "kept", m => m.Fields[0x0E060040] = DateTime.Now);
            AddItem(mails, "private", m => { m.Fields[0x0E060040] = DateTime.Now; m.Fields[0x00360003] = 2; });
            AddItem(mails, "old", m => m.Fields[0x0E060040] = DateTime.Now.AddMonths(-7));
            // The item stores "personal" while the filter excludes "Personal"; the stub's content
            // restriction matches that pair only under FL_IGNORECASE, so the filter must set that
            // level for this item to drop out.
            AddItem(mails, "personal", m => { m.Fields[0x0E060040] = DateTime.Now; m.Fields[Categories(mails)] = new[] { "Work", "personal" }; });

            var table = mails.Items.MAPITable;
            var filter = new FTMailsFilter { ExcludePrivate = true, ExcludeOldItems = true, ExcludedOldItemsMonthsCount = 6, ExcludeCategories = true, ExcludedCategories = { "Personal" } };
            FTOutlookProvider.ApplyFilter(table.Filter, mails, filter);
            // Private, old and personal are each left out, so kept is the single row.
            Assert.Equal(1, table.RowCount);
            // A tasks filter on the inbox brings back all four rows: ApplyFilter replaces the
            // earlier restriction rather than adding to it, and this filter restricts nothing on
            // mail.
            FTOutlookProvider.ApplyFilter(table.Filter, mails, new FTTasksFilter { ExcludePrivate = true });
            Assert.Equal(4, table.RowCount);

            var tasks = store.GetDefaultFolder(rdoDefaultFolders.olFolderTasks);
            // The named id with 0x0003 in the low bits forms the status tag; the item saved with 2
            // is the one that ExcludeCompleted leaves out.
            int status = tasks.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", 0x8101) | 0x0003;
            AddItem(tasks, "open", m => { m.Fields[status] = 1; m.Fields[0x30080040] = DateTime.Now; });
            AddItem(tasks, "done", m => m.Fields[status] = 2);
            table = tasks.Items.MAPITable;
            FTOutlookProvider.ApplyFilter(table.Filter, tasks, new FTTasksFilter { ExcludeCompleted = true });
            Assert.Equal(1, table.RowCount);

            var calendar = store.GetDefaultFolder(rdoDefaultFolders.olFolderCalendar);
            // With a one-month limit, the end one day ahead stays and the end two months back is
            // dropped.
            int end = calendar.GetIDsFromNames("{00062002-0000-0000-C000-000000000046}", 0x8236) | 0x0040;
            AddItem(calendar, "soon", m => m.Fields[end] = DateTime.Now.AddDays(1));
            AddItem(calendar, "past", m => m.Fields[end] = DateTime.Now.AddMonths(-2));
            table = calendar.Items.MAPITable;
            FTOutlookProvider.ApplyFilter(table.Filter, calendar, new FTAppointmentsFilter { ExcludeOldItems = true, ExcludedOldItemsMonthsCount = 1 });
            Assert.Equal(1, table.RowCount);

            var journal = store.GetDefaultFolder(rdoDefaultFolders.olFolderJournal);
            // With a three-month limit, the start set to now stays and the start a year back is
            // dropped.
            int start = journal.GetIDsFromNames("{0006200A-0000-0000-C000-000000000046}", 0x8706) | 0x0040;
            AddItem(journal, "recent", m => m.Fields[start] = DateTime.Now);
            AddItem(journal, "ancient", m => m.Fields[start] = DateTime.Now.AddYears(-1));
            table = journal.Items.MAPITable;
            FTOutlookProvider.ApplyFilter(table.Filter, journal, new FTJournalFilter { ExcludeOldItems = true, ExcludedOldItemsMonthsCount = 3 });
            Assert.Equal(1, table.RowCount);

            var contacts = store.GetDefaultFolder(rdoDefaultFolders.olFolderContacts);
            AddItem(contacts, "friend");
            AddItem(contacts, "secret", m => m.Fields[0x00360003] = 2);
            table = contacts.Items.MAPITable;
            // A mail filter leaves both contacts, while the contacts filter drops secret, which
            // carries 2 under 0x00360003 like the private mail above.
            FTOutlookProvider.ApplyFilter(table.Filter, contacts, new FTMailsFilter { ExcludePrivate = true });
            Assert.Equal(2, table.RowCount);
            FTOutlookProvider.ApplyFilter(table.Filter, contacts, new FTContactsFilter { ExcludePrivate = true });
            Assert.Equal(1, table.RowCount);
            store.Session.Logoff();
        }

        [Fact]
        public void AFolderHashChangesOnlyWithItsItemsOrFilter()
        {
            var store = NewStore();
            var inbox = store.GetDefaultFolder(rdoDefaultFolders.olFolderInbox);
            var first = AddItem(inbox, "one");
            var hash = FTOutlookProvider.GetFolderHash(inbox, "filter");
            // The hash is 30 characters long, repeats for the same items and filter, and changes
            // when only the filter text changes.
            Assert.Equal(30, hash.Length);
            Assert.Equal(hash, FTOutlookProvider.GetFolderHash(inbox, "filter"));
            Assert.NotEqual(hash, FTOutlookProvider.GetFolderHash(inbox, "other filter"));

            // The pause of just over a second keeps the edit out of the second of the first save,
            // so the test sees the edit alone change the hash.
            Thread.Sleep(1100);
            first.Subject = "changed";
            first.Save();
            var changed = FTOutlookProvider.GetFolderHash(inbox, "filter");
            Assert.NotEqual(hash, changed);
            // Adding an item changes the hash again while the filter stays the same.
            AddItem(inbox, "two");
            Assert.NotEqual(changed, FTOutlookProvider.GetFolderHash(inbox, "filter"));
            store.Session.Logoff();
        }
    }
}
