// Part of the Redemption stand-in (see Session.cs): stores.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Redemption
{
    public interface IRDOStore
    {
        string EntryID { get; }
    }

    public class RDOStore : IRDOStore
    {
        private const int MAPI_NO_CACHE = 0x200;
        /// <summary>Each default folder kind's name and folder class.</summary>
        internal static readonly Dictionary<string, string[]> DefaultFolders = new Dictionary<string, string[]>
        {
            { "olFolderDeletedItems", new[] { "Deleted Items", "IPF.Note" } }, { "olFolderOutbox", new[] { "Outbox", "IPF.Note" } },
            { "olFolderSentMail", new[] { "Sent Items", "IPF.Note" } }, { "olFolderInbox", new[] { "Inbox", "IPF.Note" } },
            { "olFolderCalendar", new[] { "Calendar", "IPF.Appointment" } }, { "olFolderContacts", new[] { "Contacts", "IPF.Contact" } },
            { "olFolderJournal", new[] { "Journal", "IPF.Journal" } }, { "olFolderNotes", new[] { "Notes", "IPF.StickyNote" } },
            { "olFolderTasks", new[] { "Tasks", "IPF.Task" } }, { "olFolderDrafts", new[] { "Drafts", "IPF.Note" } },
            { "olFolderJunk", new[] { "Junk E-mail", "IPF.Note" } }
        };

        internal readonly PstData Data;
        /// <summary>A profile's password-protected PST, opened without its password: only its path,
        /// entry ID and account can be read.</summary>
        private readonly bool locked;

        internal RDOStore(RDOSession session, PstData data, bool locked)
        {
            Session = session;
            Data = data;
            this.locked = locked;
        }

        public RDOSession Session { get; private set; }

        public string EntryID { get { return Redemption.Session.StoreId(Data.Path); } }

        public string Name { get { Check(); Data.Refresh(); return Data.Name; } }

        public virtual TxStoreKind StoreKind { get { Check(); return Data.Unicode ? TxStoreKind.skPstUnicode : TxStoreKind.skPstAnsi; } }

        public virtual RDOAccount StoreAccount { get { return null; } }

        public RDOFolder IPMRootFolder { get { Check(); return new RDOFolder(this, false, Data.Root.Id); } }

        internal virtual PstData DataFor(bool online) { Check(); return Data; }

        public RDOFolder GetFolderFromID(string EntryIDFolder, object Flags = null)
        {
            // Only the MAPI_NO_CACHE bit of Flags is read here and any other flag is ignored,
            // whereas Redemption passes Flags on to MAPI when it opens the entry.
            bool online = Flags is int && ((int)Flags & MAPI_NO_CACHE) != 0;
            DataFor(online).Folder(EntryIDFolder);
            return new RDOFolder(this, online, EntryIDFolder);
        }

        public RDOMail GetMessageFromID(string EntryIDMessage, object Flags = null)
        {
            bool online = Flags is int && ((int)Flags & MAPI_NO_CACHE) != 0;
            DataFor(online).Message(EntryIDMessage);
            return new RDOMail(this, online, EntryIDMessage, null);
        }

        /// <summary>Finds the default folder of that kind, making it under the top folder when missing.</summary>
        public RDOFolder GetDefaultFolder(rdoDefaultFolders FolderType)
        {
            Check();
            Data.Refresh();
            var kind = FolderType.ToString();
            var folder = Data.AllFolders.FirstOrDefault(f => f.Default == kind);
            if (folder == null)
            {
                var spec = DefaultFolders[kind];
                folder = Data.Root.Folders.FirstOrDefault(f => f.Name == spec[0] && f.Default == null);
                if (folder == null)
                {
                    folder = new FolderData { Id = Data.NewId(), Name = spec[0], Class = spec[1], Parent = Data.Root };
                    Data.Root.Folders.Add(folder);
                }
                folder.Default = kind;
                Data.Save();
            }
            return new RDOFolder(this, false, folder.Id);
        }

        private void Check()
        {
            if (locked)
                throw Redemption.Session.PasswordError(Data.Path, true);
        }
    }

    public class RDOPstStore : RDOStore
    {
        internal RDOPstStore(RDOSession session, PstData data, bool locked) : base(session, data, locked) { }

        public string PstPath { get { return Data.Path; } }
    }

    public class RDOEASStore : RDOStore
    {
        internal RDOEASStore(RDOSession session, PstData data) : base(session, data, false) { }

        public string OstPath { get { return Data.Path; } }
    }

    /// <summary>
    /// An Exchange mailbox in cached mode: its items come from the OST file, and with the flag
    /// MAPI_NO_CACHE (0x200) from the file that stands for the server's copy. While that file is
    /// missing the server does not answer.
    /// </summary>
    public class RDOExchangeMailboxStore : RDOStore
    {
        private readonly string serverPath;

        internal RDOExchangeMailboxStore(RDOSession session, PstData data, string serverPath) : base(session, data, false)
        {
            this.serverPath = serverPath;
        }

        internal RDOAccount Account;

        public string OstPath { get { return Data.Path; } }

        public override TxStoreKind StoreKind { get { return TxStoreKind.skPrimaryExchangeMailbox; } }

        public override RDOAccount StoreAccount { get { return Account; } }

        internal override PstData DataFor(bool online)
        {
            if (!online)
                return Data;
            if (string.IsNullOrEmpty(serverPath) || !System.IO.File.Exists(serverPath))
                throw Redemption.Session.Error(0x80040115, "MAPI_E_NETWORK_ERROR", "The server does not answer.", 0);
            return PstData.Open(serverPath, false);
        }
    }
}
