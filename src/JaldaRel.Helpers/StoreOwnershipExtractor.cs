/*
 * Finds which mail profile and account own a given Outlook data file, using Redemption RDO objects
 * created through a shared session factory. ExtractOwner logs on to each profile in turn and walks
 * its stores. It matches each store's file path, read by GetStorePath, against the requested path
 * and records the account name, profile and entry ID. When a store has no account name,
 * TryGetRecipient reads inbox recipient addresses (or sent-mail sender addresses) through
 * CollectReceivedBy and picks the most frequent one. COM objects are released in finally blocks,
 * and most failures are swallowed so a partly filled Ownership is still returned.
 */
using JaldaRel.Log;
using Redemption;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace JaldaRel.Helpers
{
    public static class StoreOwnershipExtractor
    {
        /// <summary>
        /// If no store matches, or every profile fails, the Ownership comes back as constructed,
        /// with none of the fields below set.
        /// </summary>
        public static Ownership ExtractOwner(string storePath)
        {
            Ownership ownership = new Ownership();
            RDOSession session = null;
            RDOProfiles profiles = null;
            var isFound = false;
            try
            {
                // This session only enumerates profile names; each profile gets its own session
                // below, released before the next profile is tried.
                session = RDOLeader.STATaskSheduler.GetNewSession;
                profiles = session.Profiles;
                var profilePath = string.Empty;
                foreach (var item in profiles)
                {
                    RDOSession currSession = null;
                    RDOStores iRDOStores = null;

                    // A failure inside one profile, such as a logon error, is swallowed by the
                    // empty catch, and the loop moves on to the next profile.
                    try
                    {
                        currSession = RDOLeader.STATaskSheduler.GetNewSession;
                        currSession.Logon(item, null, null, true, null, true);
                        iRDOStores = currSession.Stores;
                        // RDO collections are indexed from 1, so the loop runs from 1 to Count
                        // inclusive.
                        for (int i = 1; i <= iRDOStores.Count; i++)
                        {
                            RDOStore store = null;
                            try
                            {
                                profilePath = GetStorePath(iRDOStores[i]);
                                store = iRDOStores[i];
                                // The file must exist on disk, and case is ignored, so
                                // "C:\Mail\A.pst" matches "c:\mail\a.pst".
                                if (!string.IsNullOrEmpty(profilePath) && File.Exists(profilePath) && profilePath.ToLower().Equals(storePath.ToLower()))
                                {
                                    ownership.IsConnectedToOutlook = true;
                                    // An empty or missing account name falls back to the most
                                    // common address found in the store's mail.
                                    ownership.Owner = string.IsNullOrEmpty(store.StoreAccount?.Name) ? TryGetRecipient(store) : store.StoreAccount.Name;
                                    ownership.UsedUnderProfile = item.ToString();
                                    ownership.ID = store.EntryID;
                                    isFound = true;
                                    // This break leaves only the store loop, and the finally still
                                    // releases the store; the isFound check then stops the profile
                                    // loop.
                                    break;
                                }
                            }
                            finally
                            {
                                if (store != null)
                                    Marshal.ReleaseComObject(store);
                            }
                        }
                        if (isFound)
                            break;
                    }
                    catch { }
                    finally
                    {
                        if (iRDOStores != null)
                            Marshal.ReleaseComObject(iRDOStores);
                        if (currSession != null)
                            Marshal.ReleaseComObject(currSession);
                    }
                }
            }
            catch { }
            finally
            {
                if (profiles != null)
                    Marshal.ReleaseComObject(profiles);
                if (session != null)
                    Marshal.ReleaseComObject(session);
            }
            return ownership;
        }

        /// <summary>
        /// Returns false when either name is null or empty; otherwise the names are compared
        /// ignoring case.
        /// </summary>
        public static bool IsSame(this Ownership ownership, string owner)
        {
            if (string.IsNullOrEmpty(owner) || string.IsNullOrEmpty(ownership.Owner))
                return false;
            return owner.ToLower() == ownership.Owner.ToLower();
        }

        /// <summary>
        /// Logon with no arguments uses the default profile. Errors are logged, and fields set
        /// before the failure stay set: a store without an account leaves ID and
        /// IsConnectedToOutlook filled but Owner unset.
        /// </summary>
        public static Ownership TryGetDefaultOwner()
        {
            Ownership ownership = new Ownership();
            RDOSession session = null;
            RDOStore store = null;

            try
            {
                session = RDOLeader.STATaskSheduler.GetNewSession;
                session.Logon();
                store = session.Stores.DefaultStore;
                ownership.ID = store.EntryID;
                ownership.IsConnectedToOutlook = true;
                ownership.Owner = store.StoreAccount.Name;
                ownership.UsedUnderProfile = session.ProfileName;
            }
            catch (Exception exception) 
            {
                FTLog.Error(exception);
            }
            finally
            {
                if (session != null)
                    Marshal.ReleaseComObject(session);
                if (store != null)
                    Marshal.ReleaseComObject(store);
            }

            return ownership;
        }

        /// <summary>
        /// Attaches the file as a PST store just long enough to read its owner.
        /// IsConnectedToOutlook is false because the store is not kept in the profile.
        /// </summary>
        private static Ownership TryGetPstOwnership(string filePath)
        {
            Ownership ownership = new Ownership();
            RDOSession session = null;
            RDOStore store = null;
            try
            {
                session = RDOLeader.STATaskSheduler.GetNewSession;
                session.Logon();
                store = (RDOStore)session.Stores.AddPSTStore(filePath);
                ownership.IsConnectedToOutlook = false;
                ownership.Owner = string.IsNullOrEmpty(store.StoreAccount?.Name) ? TryGetRecipient(store) : store.StoreAccount.Name;
            }
            catch { }
            finally
            {
                if (store != null)
                {
                    // Detaches the temporarily added store so the profile is left as it was.
                    store.Remove();
                    Marshal.ReleaseComObject(store);
                }
                if (session != null)
                    Marshal.ReleaseComObject(session);
            }
            return ownership;
        }

        private static string TryGetRecipient(RDOStore store)
        {
            var result = new List<string>();
            var utils = RDOLeader.STATaskSheduler.GetNewMapiUtils;
            try
            {
                // Recipient addresses from the inbox are tried first; only an exception, not an
                // empty inbox, switches to the sent-mail sender addresses below.
                var inbox = store.GetDefaultFolder(rdoDefaultFolders.olFolderInbox);
                var table = inbox.Items.MAPITable;
                table.Columns = new object[] { MAPITags.PR_ADDR_TO };
                result.AddRange(CollectReceivedBy(table, utils));
                if (inbox != null)
                    Marshal.ReleaseComObject(inbox);
                if (table != null)
                    Marshal.ReleaseComObject(table);
            }
            catch
            {
                try
                {
                    var sent = store.GetDefaultFolder(rdoDefaultFolders.olFolderSentMail);
                    var table = sent.Items.MAPITable;
                    table.Columns = new object[] { MAPITags.PR_SENDER_EMAIL_ADDRESS };
                    result.AddRange(CollectReceivedBy(table, utils));
                    if (sent != null)
                        Marshal.ReleaseComObject(sent);
                    if (table != null)
                        Marshal.ReleaseComObject(table);
                }
                catch { }
            }
            finally
            {
                if (utils != null)
                    Marshal.ReleaseComObject(utils);
            }
            // Counts each distinct address. For example, ["a","b","a"] gives a:2 and b:1, so "a"
            // is returned. When no address was collected, FirstOrDefault yields a default pair and
            // the result is null.
            var uniqueItems = result.Distinct();
            var dict = new Dictionary<string, int>();
            foreach (var item in uniqueItems)
                dict.Add(item, result.Where(x => x == item).Count());
            return dict.OrderByDescending(x => x.Value).FirstOrDefault().Key;
        }

        /// <summary>
        /// Reads column 0, which is the single column the caller set. It moves to the first row and
        /// reads rows until GetRow returns something other than an object array. A failing row is
        /// skipped, and a table error returns the addresses gathered so far.
        /// </summary>
        private static List<string> CollectReceivedBy(MAPITable table, MAPIUtils utils)
        {
            var result = new List<string>();
            try
            {
                table.GoToFirst();
                while (table.GetRow() is object[] row)
                {
                    try
                    {
                        // A value that is not a string, such as a missing address, is skipped.
                        if (row[0] is string address)
                            result.Add(address);
                    }
                    catch { }
                }
            }
            catch { }
            return result;
        }

        /// <summary>
        /// Tries the PST path, then the EAS OST path, then the Exchange mailbox OST path. When
        /// excludeExchange is set, the last step is skipped. A null result becomes an empty string.
        /// </summary>
        private static string GetStorePath(RDOStore store, bool excludeExchange = false)
        {
            var result = string.Empty;
            try
            {
                result = (store as RDOPstStore)?.PstPath;
                if (string.IsNullOrEmpty(result))
                {
                    result = (store as RDOEASStore)?.OstPath;
                    if (string.IsNullOrEmpty(result))
                    {
                        if (excludeExchange)
                            return string.Empty;
                        result = (store as RDOExchangeMailboxStore)?.OstPath;
                    }
                }
            }
            catch (Exception) { }
            return result ?? string.Empty;
        }
    }
}
