// Stand-in for Redemption, the library through which the project reaches Outlook's MAPI stores.
// Redemption and MAPI cannot be had here, so this plain stand-in does the same work on files: a
// PST or an OST is an XML file at its path (see Data.cs), and the profiles are this stand-in's own
// setting, the file named by the environment variable REDEMPTION_PROFILES:
//
//   # one section per profile; the first one is the default profile
//   [Outlook]
//   pst=/home/me/Mail/Personal.pst      (any number of PST files)
//   ost=/home/me/Mail/me.ost            (at most one Exchange mailbox: its cached store,
//   server=/home/me/Mail/me.server.ost   and the file that stands for the server's copy)
//
// Only the types and members that the project calls are here. Errors are COMExceptions whose text
// follows MAPI's (an "Error:" line, a "Component:" line and the "ulContext" code last).
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;

namespace Redemption
{
    public interface IRDOSession
    {
        RDOStores Stores { get; }
    }

    public class RDOSession : IRDOSession
    {
        /// <summary>PST files opened by path, and the session that holds each until it logs off.</summary>
        private static readonly Dictionary<string, RDOSession> Holders = new Dictionary<string, RDOSession>(StringComparer.OrdinalIgnoreCase);
        private readonly List<RDOStore> stores = new List<RDOStore>();
        private readonly List<RDOAccount> accounts = new List<RDOAccount>();

        public bool LoggedOn { get; private set; }

        public RDOStores Stores
        {
            get
            {
                CheckLoggedOn();
                return new RDOStores(this, stores);
            }
        }

        public RDOAccounts Accounts
        {
            get
            {
                CheckLoggedOn();
                return new RDOAccounts(accounts);
            }
        }

        public RDOProfiles Profiles
        {
            get { return new RDOProfiles(Session.ReadProfiles().Select(p => p.Name).ToList()); }
        }

        /// <summary>Opens the named profile, or the default one when no name is given.</summary>
        public void Logon(object ProfileName = null, object Password = null, object ShowDialog = null, object NewSession = null, object ParentWindowHandle = null, object NoMailbox = null)
        {
            Logoff();
            var profiles = Session.ReadProfiles();
            var name = ProfileName as string;
            var profile = string.IsNullOrEmpty(name) ? profiles.FirstOrDefault() : profiles.FirstOrDefault(p => p.Name == name);
            if (profile == null)
                throw Session.Error(0x80040111, "MAPI_E_LOGON_FAILED", "The profile " + (name ?? "(default)") + " was not found in " + (Environment.GetEnvironmentVariable(Session.ProfilesVariable) ?? "the unset " + Session.ProfilesVariable) + ".", 0);
            if (profile.Ost != null)
            {
                var box = new RDOExchangeMailboxStore(this, PstData.Open(profile.Ost, true), profile.Server);
                stores.Add(box);
                accounts.Add(new RDOAccount { Name = box.Name, IsExchange = true });
                box.Account = accounts[0];
            }
            foreach (var pst in profile.Psts)
            {
                var data = PstData.Open(pst, true);
                stores.Add(new RDOPstStore(this, data, !string.IsNullOrEmpty(data.Password)));
            }
            LoggedOn = true;
        }

        public void Logoff()
        {
            lock (Holders)
            {
                foreach (var path in Holders.Where(h => h.Value == this).Select(h => h.Key).ToList())
                    Holders.Remove(path);
            }
            stores.Clear();
            accounts.Clear();
            LoggedOn = false;
        }

        /// <summary>Opens the session on one PST file alone, creating the file where it is missing.</summary>
        public RDOPstStore LogonPstStore(string Path, rdoStoreType Format = rdoStoreType.olStoreDefault, object DisplayName = null, object Password = null)
        {
            Logoff();
            var store = OpenPst(Path, Format, DisplayName, Password as string);
            LoggedOn = true;
            return store;
        }

        internal RDOPstStore OpenPst(string path, rdoStoreType format, object displayName, string password)
        {
            if (string.Equals(System.IO.Path.GetExtension(path), ".ost", StringComparison.OrdinalIgnoreCase))
                throw Session.Error(0x80040116, "MAPI_E_CORRUPT_DATA", "The file " + path + " is an offline store, not a personal folders file.", 0);
            var full = System.IO.Path.GetFullPath(path);
            lock (Holders)
            {
                RDOSession holder;
                if (Holders.TryGetValue(full, out holder) && holder != this && holder.LoggedOn)
                    throw Session.Error(0x8004011D, "MAPI_E_FAILONEPROVIDER", "The file " + full + " is in use by another session.", 0);
                var data = PstData.Open(full, true, displayName, format != rdoStoreType.olStoreANSI, password);
                if (!string.IsNullOrEmpty(data.Password) && data.Password != password)
                    throw Session.PasswordError(full, string.IsNullOrEmpty(password));
                Holders[full] = this;
                var store = new RDOPstStore(this, data, false);
                stores.Add(store);
                return store;
            }
        }

        public RDOFolder GetDefaultFolder(rdoDefaultFolders FolderType)
        {
            return Stores.DefaultStore.GetDefaultFolder(FolderType);
        }

        public RDOStore GetStoreFromID(string EntryID, object Flags = null)
        {
            var store = Stores.Cast<RDOStore>().FirstOrDefault(s => string.Equals(s.EntryID, EntryID, StringComparison.OrdinalIgnoreCase));
            if (store == null)
                throw Session.Error(0x8004010F, "MAPI_E_NOT_FOUND", "No store with entry ID " + EntryID + " in this session.", 0);
            return store;
        }

        private void CheckLoggedOn()
        {
            if (!LoggedOn)
                throw Session.Error(0x80040605, "MAPI_E_NOT_INITIALIZED", "The session is not logged on.", 0);
        }
    }

    public class RDOSessionClass : RDOSession
    {
    }

    public class RDOStores : IEnumerable
    {
        private readonly RDOSession session;
        private readonly List<RDOStore> stores;

        internal RDOStores(RDOSession session, List<RDOStore> stores)
        {
            this.session = session;
            this.stores = stores;
        }

        public int Count { get { return stores.Count; } }

        /// <summary>1-based, as in MAPI collections.</summary>
        public RDOStore this[int Index] { get { return stores[Index - 1]; } }

        /// <summary>The Exchange mailbox when the profile has one, else the first store.</summary>
        public RDOStore DefaultStore
        {
            get
            {
                var store = stores.OfType<RDOExchangeMailboxStore>().FirstOrDefault() ?? stores.FirstOrDefault();
                if (store == null)
                    throw Session.Error(0x8004010F, "MAPI_E_NOT_FOUND", "The session has no default store.", 0);
                return store;
            }
        }

        /// <summary>No store is wrapped by another provider here, so each store is its own.</summary>
        public RDOStore UnwrapStore(RDOStore Store)
        {
            return Store;
        }

        public RDOPstStore AddPSTStore(string Path, object Format = null, object DisplayName = null)
        {
            return session.OpenPst(Path, Format is rdoStoreType ? (rdoStoreType)Format : rdoStoreType.olStoreDefault, DisplayName, null);
        }

        public RDOPstStore AddPstStoreWithPassword(string Path, object Format, object DisplayName, object Password, object RememberPassword = null)
        {
            return session.OpenPst(Path, Format is rdoStoreType ? (rdoStoreType)Format : rdoStoreType.olStoreDefault, DisplayName, Password as string);
        }

        public IEnumerator GetEnumerator()
        {
            return stores.GetEnumerator();
        }
    }

    public class RDOAccount
    {
        public string Name { get; internal set; }
        public bool IsExchange { get; internal set; }
    }

    public class RDOAccounts : IEnumerable
    {
        private readonly List<RDOAccount> accounts;
        internal RDOAccounts(List<RDOAccount> accounts) { this.accounts = accounts.ToList(); }
        public IEnumerator GetEnumerator() { return accounts.GetEnumerator(); }
    }

    /// <summary>The names of the profiles, in the order of the profiles file.</summary>
    public class RDOProfiles : IEnumerable
    {
        private readonly List<string> names;
        internal RDOProfiles(List<string> names) { this.names = names; }
        public IEnumerator GetEnumerator() { return names.GetEnumerator(); }
    }

    internal sealed class Session
    {
        public const string ProfilesVariable = "REDEMPTION_PROFILES";

        public sealed class Profile
        {
            public string Name, Ost, Server;
            public readonly List<string> Psts = new List<string>();
        }

        public static List<Profile> ReadProfiles()
        {
            var result = new List<Profile>();
            var file = Environment.GetEnvironmentVariable(ProfilesVariable);
            if (string.IsNullOrEmpty(file) || !File.Exists(file))
                return result;
            foreach (var raw in File.ReadAllLines(file))
            {
                var line = raw.Trim();
                if (line.Length == 0 || line.StartsWith("#")) continue;
                if (line.StartsWith("[") && line.EndsWith("]"))
                {
                    result.Add(new Profile { Name = line.Substring(1, line.Length - 2).Trim() });
                    continue;
                }
                int eq = line.IndexOf('=');
                if (eq < 0 || result.Count == 0) continue;
                var key = line.Substring(0, eq).Trim().ToLowerInvariant();
                var value = line.Substring(eq + 1).Trim();
                var profile = result[result.Count - 1];
                if (key == "pst") profile.Psts.Add(value);
                else if (key == "ost") profile.Ost = value;
                else if (key == "server") profile.Server = value;
            }
            return result;
        }

        public static COMException Error(uint hresult, string name, string text, int context)
        {
            return new COMException(string.Format("Error in MAPI call: {0}\nulVersion: 0\nError: {1}\nComponent: Redemption stand-in\nulLowLevelError: 0\nulContext: {2}", name, text, context), unchecked((int)hresult));
        }

        /// <summary>ulContext 805700609 marks a missing password, 805700610 a wrong one.</summary>
        public static COMException PasswordError(string path, bool missing)
        {
            return Error(0x80040111, "MAPI_E_LOGON_FAILED", (missing ? "A password is needed to open " : "The password is wrong for ") + path + ".", missing ? 805700609 : 805700610);
        }

        public static string ToHex(byte[] bytes)
        {
            return string.Concat(bytes.Select(b => b.ToString("X2")));
        }

        public static byte[] FromHex(string hex)
        {
            return Enumerable.Range(0, hex.Length / 2).Select(i => Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray();
        }

        /// <summary>A store's entry ID follows from its path, so two copies of one file differ.</summary>
        public static string StoreId(string path)
        {
            using (var md5 = MD5.Create())
                return "00000000" + ToHex(md5.ComputeHash(Encoding.UTF8.GetBytes(path.ToLowerInvariant())));
        }
    }
}
