// Part of the Redemption stand-in (see Session.cs): folders, items, messages and attachments.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Redemption
{
    public interface IRDOFolder
    {
        int DefaultItemType { get; }
        int GetIDsFromNames(string GUID, object ID);
    }

    public interface IRDOItems
    {
        MAPITable MAPITable { get; }
    }

    public interface IRDOColumns
    {
    }

    public class RDOFolder : IRDOFolder
    {
        private readonly bool online;
        private readonly string id;

        internal RDOFolder(RDOStore store, bool online, string id)
        {
            Store = store;
            this.online = online;
            this.id = id;
        }

        internal PstData Pst { get { return Store.DataFor(online); } }
        internal FolderData Data { get { return Pst.Folder(id); } }

        public RDOStore Store { get; private set; }

        public string EntryID { get { return id; } }

        public string Name { get { return Data.Name; } }

        /// <summary>"\\" and the store's name, then each folder's name, with %, / and \ escaped.</summary>
        public string FolderPath
        {
            get
            {
                var names = new List<string>();
                for (var f = Data; f.Parent != null; f = f.Parent)
                    names.Insert(0, f.Name.Replace("%", "%25").Replace("/", "%2F").Replace("\\", "%5C"));
                names.Insert(0, "\\\\" + Pst.Name);
                return string.Join("\\", names);
            }
        }

        public RDOFolders Folders { get { return new RDOFolders(this); } }

        public RDOItems Items { get { return new RDOItems(this); } }

        /// <summary>The message class and item type of each folder class but mail's.</summary>
        private static readonly Dictionary<string, (string MessageClass, rdoItemType ItemType)> ItemKinds = new Dictionary<string, (string, rdoItemType)>
        {
            { "IPF.Appointment", ("IPM.Appointment", rdoItemType.olAppointmentItem) }, { "IPF.Contact", ("IPM.Contact", rdoItemType.olContactItem) },
            { "IPF.Journal", ("IPM.Activity", rdoItemType.olJournalItem) }, { "IPF.StickyNote", ("IPM.StickyNote", rdoItemType.olNoteItem) },
            { "IPF.Task", ("IPM.Task", rdoItemType.olTaskItem) }
        };

        private (string MessageClass, rdoItemType ItemType) ItemKind
        {
            get { return ItemKinds.TryGetValue(Data.Class, out var kind) ? kind : ("IPM.Note", rdoItemType.olMailItem); }
        }

        public string DefaultMessageClass { get { return ItemKind.MessageClass; } }

        public int DefaultItemType { get { return (int)ItemKind.ItemType; } }

        /// <summary>Messages whose PR_MESSAGE_FLAGS lack MSGFLAG_READ.</summary>
        public int UnReadItemCount { get { return Data.Messages.Count(m => ((m.Props.Get(0x0E070003) as int?) & 1) == 0); } }

        /// <summary>The object that MAPIUtils reads and writes properties on.</summary>
        public object MAPIOBJECT { get { return this; } }

        /// <summary>The property ID (in the high word) of a named property in this store.</summary>
        public int GetIDsFromNames(string GUID, object ID)
        {
            return Pst.NamedId(GUID, ID) << 16;
        }
    }

    public class RDOFolders
    {
        private readonly RDOFolder parent;

        internal RDOFolders(RDOFolder parent) { this.parent = parent; }

        public int Count { get { return parent.Data.Folders.Count; } }

        /// <summary>1-based by index; by name, null when no child has that name.</summary>
        public RDOFolder this[int Index] { get { return new RDOFolder(parent.Store, false, parent.Data.Folders[Index - 1].Id); } }

        public RDOFolder this[string Name]
        {
            get
            {
                var f = parent.Data.Folders.FirstOrDefault(c => string.Equals(c.Name, Name, StringComparison.OrdinalIgnoreCase));
                return f == null ? null : new RDOFolder(parent.Store, false, f.Id);
            }
        }

        /// <summary>Type is a folder class such as "IPF.Task", or a default folder kind.</summary>
        public RDOFolder Add(string Name, object Type = null)
        {
            var data = parent.Data;
            if (data.Folders.Any(c => string.Equals(c.Name, Name, StringComparison.OrdinalIgnoreCase)))
                throw Session.Error(0x80040604, "MAPI_E_COLLISION", "A folder named " + Name + " already exists.", 0);
            string cls = Type as string;
            string[] kind;
            if ((Type is rdoDefaultFolders || Type is int) && RDOStore.DefaultFolders.TryGetValue(((rdoDefaultFolders)Convert.ToInt32(Type)).ToString(), out kind))
                cls = kind[1];
            var pst = parent.Pst;
            var folder = new FolderData { Id = pst.NewId(), Name = Name, Class = cls ?? "IPF.Note", Parent = data };
            data.Folders.Add(folder);
            pst.Save();
            return new RDOFolder(parent.Store, false, folder.Id);
        }
    }

    public class RDOItems : IRDOItems
    {
        private readonly RDOFolder folder;

        internal RDOItems(RDOFolder folder) { this.folder = folder; }

        public int Count { get { return folder.Data.Messages.Count; } }

        /// <summary>A new message of that class; it joins the folder when it is saved.</summary>
        public RDOMail Add(object Type = null)
        {
            var data = new MessageData { Id = folder.Pst.NewId(), Parent = folder.Data };
            data.Props.Set(0x001A001F, Type as string ?? folder.DefaultMessageClass);
            data.Props.Set(0x0E070003, 1);
            data.Props.Set(0x00360003, 0);
            data.Props.Set(0x30070040, DateTime.Now);
            return new RDOMail(folder.Store, false, data.Id, data);
        }

        /// <summary>1-based by index; by subject, null when no message has it.</summary>
        public RDOMail this[object Index]
        {
            get
            {
                var messages = folder.Data.Messages;
                var m = Index is int ? messages[(int)Index - 1] : messages.FirstOrDefault(x => string.Equals(x.Props.Get(0x0037001F) as string, Index as string, StringComparison.OrdinalIgnoreCase));
                return m == null ? null : new RDOMail(folder.Store, false, m.Id, null);
            }
        }

        public MAPITable MAPITable { get { return new MAPITable(folder); } }
    }

    public class RDOMail
    {
        private readonly bool online;
        private MessageData pending;

        internal RDOMail(RDOStore store, bool online, string id, MessageData pending)
        {
            Store = store;
            this.online = online;
            EntryID = id;
            this.pending = pending;
        }

        internal RDOStore Store;
        internal PstData Pst { get { return Store.DataFor(online); } }
        internal MessageData Data { get { return pending ?? Pst.Message(EntryID); } }

        public string EntryID { get; private set; }

        public string Subject { get { return Data.Props.Get(0x0037001F) as string; } set { Data.Props.Set(0x0037001F, value); } }

        public string Body { get { return Data.Props.Get(0x1000001F) as string; } set { Data.Props.Set(0x1000001F, value); } }

        public string MessageClass { get { return Data.Props.Get(0x001A001F) as string; } }

        /// <summary>Recipients separated by ";".</summary>
        public string To
        {
            get { return string.Join(";", Data.To); }
            set
            {
                Data.To.Clear();
                Data.To.AddRange((value ?? "").Split(';').Select(s => s.Trim()).Where(s => s.Length > 0));
            }
        }

        public RDOAttachments Attachments { get { return new RDOAttachments(this); } }

        /// <summary>The folder that holds the message.</summary>
        public object Parent { get { return new RDOFolder(Store, online, Data.Parent.Id); } }

        /// <summary>Any property by its tag.</summary>
        public RDOFields Fields { get { return new RDOFields(Data.Props); } }

        public void Save()
        {
            var data = Data;
            data.Props.Set(0x30080040, DateTime.Now);
            if (pending != null)
            {
                data.Parent.Messages.Add(data);
                pending = null;
            }
            Pst.Save();
        }

        /// <summary>Sends the message: it is filed in the store's Sent Items folder.</summary>
        public void Send()
        {
            // Nothing is delivered here: the message goes straight into Sent Items, whereas
            // Redemption's Send submits it to the transport, which files it afterwards.
            var data = Data;
            if (data.To.Count == 0)
                throw Session.Error(0x80040607, "MAPI_E_NO_RECIPIENTS", "The message has no recipients.", 0);
            var sent = Store.GetDefaultFolder(rdoDefaultFolders.olFolderSentMail).Data;
            if (pending == null) data.Parent.Messages.Remove(data);
            pending = null;
            data.Parent = sent;
            data.Props.Set(0x0E060040, DateTime.Now);
            data.Props.Set(0x30080040, DateTime.Now);
            sent.Messages.Add(data);
            Pst.Save();
        }
    }

    public class RDOFields
    {
        private readonly PropBag bag;
        internal RDOFields(PropBag bag) { this.bag = bag; }

        /// <summary>
        /// Only integer property tags are taken here; Redemption's Fields also accepts a named
        /// property given as a string.
        /// </summary>
        public object this[int PropTag] { get { return bag.Get(PropTag); } set { bag.Set(PropTag, value); } }
    }

    public class RDOAttachments
    {
        private readonly RDOMail mail;

        internal RDOAttachments(RDOMail mail) { this.mail = mail; }

        public int Count { get { return mail.Data.Attachments.Count; } }

        /// <summary>1-based.</summary>
        public RDOAttachment this[int Index] { get { return new RDOAttachment { FileName = mail.Data.Attachments[Index - 1].Key }; } }

        /// <summary>Attaches a copy of the file at Source.</summary>
        public void Add(object Source, object Type = null)
        {
            // Source must be a file path string and Type is ignored here, whereas Redemption can
            // also attach a message object as an embedded item and honours Type.
            var path = (string)Source;
            using (var file = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
            using (var copy = new MemoryStream())
            {
                file.CopyTo(copy);
                mail.Data.Attachments.Add(new KeyValuePair<string, byte[]>(Path.GetFileName(path), copy.ToArray()));
            }
        }
    }

    public class RDOAttachment
    {
        public string FileName { get; internal set; }
    }
}
