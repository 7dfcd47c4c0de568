// Part of the Redemption stand-in (see Session.cs): the file behind a PST or OST store.
//
// A store file is XML: <pst name="..." format="unicode|ansi" password="..." guid="...">, holding
// <named> entries (the named-property map) and one <folder> element, the top of the store. A
// folder has id, name, class and, for a default folder, default="olFolderInbox" (and so on); it
// holds <prop>, <folder> and <message> elements. A message holds <prop tag="hex">value</prop>
// (multi-valued ones as <v> children), <to> recipients and <attachment name="...">base64</attachment>.
// Only <pst name="..."/> is needed to make one: missing ids, the top folder and the GUID are
// added the first time it is opened.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;

namespace Redemption
{
    internal sealed class PropBag
    {
        public readonly Dictionary<int, object> Values = new Dictionary<int, object>();

        public object Get(int tag)
        {
            object v;
            return Values.TryGetValue(tag >> 16, out v) ? v : null;
        }

        public void Set(int tag, object value)
        {
            if (value == null) { Values.Remove(tag >> 16); return; }
            switch (tag & 0xFFFF)
            {
                case 0x0003: value = Convert.ToInt32(value); break;
                case 0x000B: value = Convert.ToBoolean(value); break;
                case 0x0040: value = Convert.ToDateTime(value); break;
                case 0x001E: case 0x001F: value = Convert.ToString(value); break;
                case 0x101E: case 0x101F: value = ((System.Collections.IEnumerable)value).Cast<object>().Select(Convert.ToString).ToArray(); break;
            }
            Values[tag >> 16] = value;
        }

        public void Load(XElement owner)
        {
            foreach (var p in owner.Elements("prop"))
            {
                int tag = int.Parse((string)p.Attribute("tag"), NumberStyles.HexNumber);
                string text = p.Value;
                switch (tag & 0xFFFF)
                {
                    case 0x0003: Values[tag >> 16] = int.Parse(text); break;
                    case 0x000B: Values[tag >> 16] = bool.Parse(text); break;
                    case 0x0040: Values[tag >> 16] = DateTime.Parse(text, null, DateTimeStyles.RoundtripKind); break;
                    case 0x0102: Values[tag >> 16] = Session.FromHex(text); break;
                    case 0x101E: case 0x101F: Values[tag >> 16] = p.Elements("v").Select(v => v.Value).ToArray(); break;
                    default: Values[tag >> 16] = text; break;
                }
            }
        }

        public void Store(XElement owner)
        {
            foreach (var kv in Values)
            {
                object v = kv.Value;
                int type = v is int ? 0x0003 : v is bool ? 0x000B : v is DateTime ? 0x0040 : v is byte[] ? 0x0102 : v is string[] ? 0x101F : 0x001F;
                var p = new XElement("prop", new XAttribute("tag", ((kv.Key << 16) | type).ToString("X8")));
                if (v is string[]) p.Add(((string[])v).Select(s => new XElement("v", s)));
                else if (v is DateTime) p.Value = ((DateTime)v).ToString("o");
                else if (v is byte[]) p.Value = Session.ToHex((byte[])v);
                else p.Value = v is bool ? ((bool)v ? "true" : "false") : Convert.ToString(v, CultureInfo.InvariantCulture);
                owner.Add(p);
            }
        }
    }

    internal sealed class FolderData
    {
        public string Id, Name, Class, Default;
        public FolderData Parent;
        public readonly PropBag Props = new PropBag();
        public readonly List<FolderData> Folders = new List<FolderData>();
        public readonly List<MessageData> Messages = new List<MessageData>();
    }

    internal sealed class MessageData
    {
        public string Id;
        public FolderData Parent;
        public readonly PropBag Props = new PropBag();
        public readonly List<string> To = new List<string>();
        public readonly List<KeyValuePair<string, byte[]>> Attachments = new List<KeyValuePair<string, byte[]>>();
    }

    /// <summary>
    /// One store file, shared by every session of the process and read again whenever the file
    /// changed on disk since it was last read or written here.
    /// </summary>
    internal sealed class PstData
    {
        private static readonly Dictionary<string, PstData> Cache = new Dictionary<string, PstData>(StringComparer.OrdinalIgnoreCase);

        public readonly string Path;
        public string Name, Password;
        public bool Unicode;
        public Guid Guid;
        public FolderData Root;
        private Dictionary<string, int> named = new Dictionary<string, int>();
        private Dictionary<string, object> index = new Dictionary<string, object>();
        private DateTime stamp;
        private long length;

        private PstData(string path) { Path = path; }

        public static PstData Open(string path, bool create, object displayName = null, bool unicode = true, string password = null)
        {
            path = System.IO.Path.GetFullPath(path);
            lock (Cache)
            {
                PstData data;
                if (File.Exists(path))
                {
                    if (!Cache.TryGetValue(path, out data)) Cache[path] = data = new PstData(path);
                    data.Refresh();
                    return data;
                }
                if (!create)
                    throw Session.Error(0x8004010F, "MAPI_E_NOT_FOUND", "The file " + path + " could not be found.", 0);
                var dir = System.IO.Path.GetDirectoryName(path);
                if (!Directory.Exists(dir)) Directory.CreateDirectory(dir);
                data = new PstData(path)
                {
                    Name = displayName as string ?? System.IO.Path.GetFileNameWithoutExtension(path),
                    Password = password ?? "",
                    Unicode = unicode,
                    Guid = Guid.NewGuid()
                };
                data.Root = new FolderData { Id = data.NewId(), Name = data.Name, Class = "IPF.Note" };
                data.Root.Folders.Add(new FolderData { Id = data.NewId(), Name = "Deleted Items", Class = "IPF.Note", Default = "olFolderDeletedItems", Parent = data.Root });
                data.Reindex();
                data.Save();
                Cache[path] = data;
                return data;
            }
        }

        /// <summary>
        /// Entry IDs here are hex text made of four zero bytes, the store GUID and a fresh random
        /// GUID. A real PST entry ID ends in a four-byte node ID instead of a second GUID, so it is
        /// 24 bytes long, not 36.
        /// </summary>
        public string NewId() { return "00000000" + Guid.ToString("N").ToUpperInvariant() + System.Guid.NewGuid().ToString("N").ToUpperInvariant(); }

        /// <summary>Reads the file again when it changed on disk since this process last touched it.</summary>
        public void Refresh()
        {
            var info = new FileInfo(Path);
            if (!info.Exists || (info.LastWriteTimeUtc == stamp && info.Length == length)) return;
            XElement x;
            try { x = XElement.Load(Path); }
            catch (Exception e) { throw Session.Error(0x80040116, "MAPI_E_CORRUPT_DATA", "The file " + Path + " is not a data file: " + e.Message, 0); }
            bool changed = false;
            Name = (string)x.Attribute("name") ?? System.IO.Path.GetFileNameWithoutExtension(Path);
            Password = (string)x.Attribute("password") ?? "";
            Unicode = (string)x.Attribute("format") != "ansi";
            Guid g;
            if (!Guid.TryParse((string)x.Attribute("guid"), out g)) { g = Guid.NewGuid(); changed = true; }
            Guid = g;
            named = x.Elements("named").ToDictionary(n => NamedKey((string)n.Attribute("set"), (object)(string)n.Attribute("name") ?? int.Parse((string)n.Attribute("lid"))), n => int.Parse((string)n.Attribute("id"), NumberStyles.HexNumber));
            var top = x.Element("folder");
            if (top == null) { Root = new FolderData { Id = NewId(), Name = Name, Class = "IPF.Note" }; changed = true; }
            else Root = LoadFolder(top, null, ref changed);
            Reindex();
            if (changed) Save();
            else { stamp = info.LastWriteTimeUtc; length = info.Length; }
        }

        private FolderData LoadFolder(XElement x, FolderData parent, ref bool changed)
        {
            var f = new FolderData { Id = (string)x.Attribute("id"), Name = (string)x.Attribute("name") ?? "", Class = (string)x.Attribute("class") ?? "IPF.Note", Default = (string)x.Attribute("default"), Parent = parent };
            if (f.Id == null) { f.Id = NewId(); changed = true; }
            f.Props.Load(x);
            foreach (var c in x.Elements("folder")) f.Folders.Add(LoadFolder(c, f, ref changed));
            foreach (var m in x.Elements("message"))
            {
                var msg = new MessageData { Id = (string)m.Attribute("id"), Parent = f };
                if (msg.Id == null) { msg.Id = NewId(); changed = true; }
                msg.Props.Load(m);
                msg.To.AddRange(m.Elements("to").Select(t => t.Value));
                msg.Attachments.AddRange(m.Elements("attachment").Select(a => new KeyValuePair<string, byte[]>((string)a.Attribute("name"), Convert.FromBase64String(a.Value))));
                f.Messages.Add(msg);
            }
            return f;
        }

        public void Save()
        {
            var x = new XElement("pst", new XAttribute("name", Name ?? ""), new XAttribute("format", Unicode ? "unicode" : "ansi"), new XAttribute("guid", Guid.ToString("N")));
            // The password is written into the file as plain text here, whereas a real PST file
            // holds only a CRC-32 checksum of it.
            if (!string.IsNullOrEmpty(Password)) x.Add(new XAttribute("password", Password));
            x.Add(named.Select(n => new XElement("named", new XAttribute("id", n.Value.ToString("X4")), new XAttribute("set", n.Key.Split('|')[0]),
                n.Key.Split('|')[1].StartsWith("#") ? new XAttribute("lid", n.Key.Split('|')[1].Substring(1)) : new XAttribute("name", n.Key.Split('|')[1]))));
            x.Add(SaveFolder(Root));
            // Every save rewrites the whole store as XML text, whereas the real library writes the
            // binary PST format and changes only the parts that changed.
            try { x.Save(Path); }
            catch (IOException e) { throw Session.Error(0x8004010E, "MAPI_E_NOT_ENOUGH_DISK", e.Message, 0); }
            Reindex();
            var info = new FileInfo(Path);
            stamp = info.LastWriteTimeUtc;
            length = info.Length;
        }

        private static XElement SaveFolder(FolderData f)
        {
            var x = new XElement("folder", new XAttribute("id", f.Id), new XAttribute("name", f.Name), new XAttribute("class", f.Class));
            if (f.Default != null) x.Add(new XAttribute("default", f.Default));
            f.Props.Store(x);
            foreach (var c in f.Folders) x.Add(SaveFolder(c));
            foreach (var m in f.Messages)
            {
                var mx = new XElement("message", new XAttribute("id", m.Id));
                m.Props.Store(mx);
                mx.Add(m.To.Select(t => new XElement("to", t)));
                mx.Add(m.Attachments.Select(a => new XElement("attachment", new XAttribute("name", a.Key), Convert.ToBase64String(a.Value))));
                x.Add(mx);
            }
            return x;
        }

        private void Reindex()
        {
            index = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            var stack = new Stack<FolderData>();
            stack.Push(Root);
            while (stack.Count > 0)
            {
                var f = stack.Pop();
                index[f.Id] = f;
                foreach (var m in f.Messages) index[m.Id] = m;
                foreach (var c in f.Folders) stack.Push(c);
            }
        }

        /// <summary>Every folder of the store, as last read or written.</summary>
        public IEnumerable<FolderData> AllFolders { get { return index.Values.OfType<FolderData>(); } }

        public FolderData Folder(string id)
        {
            Refresh();
            object o;
            if (id != null && index.TryGetValue(id, out o) && o is FolderData) return (FolderData)o;
            throw Session.Error(0x8004010F, "MAPI_E_NOT_FOUND", "No folder with entry ID " + id + " in " + Path + ".", 0);
        }

        public MessageData Message(string id)
        {
            Refresh();
            object o;
            if (id != null && index.TryGetValue(id, out o) && o is MessageData) return (MessageData)o;
            throw Session.Error(0x8004010F, "MAPI_E_NOT_FOUND", "No message with entry ID " + id + " in " + Path + ".", 0);
        }

        private static string NamedKey(string set, object id)
        {
            return set.ToUpperInvariant() + "|" + (id is string ? (string)id : "#" + Convert.ToInt32(id));
        }

        /// <summary>Maps a named property to this file's property ID, adding it when new.</summary>
        public int NamedId(string set, object id)
        {
            Refresh();
            var key = NamedKey(set, id);
            int value;
            if (!named.TryGetValue(key, out value))
            {
                value = 0x8000 + named.Count;
                named[key] = value;
                Save();
            }
            return value;
        }
    }
}
