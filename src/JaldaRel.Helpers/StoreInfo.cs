/*
 * Records the entry IDs of five default folders (junk, deleted items, RSS subscriptions, public
 * folder favorites and sync issues), skipping any the store lacks or fails to return.
 * FolderListHelper builds one right after opening a store. Two IsDefaultFolder overloads then test
 * a folder against this set.
 */
namespace JaldaRel.Helpers
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Runtime.InteropServices;

    using Redemption;

    internal class StoreInfo
    {
        private readonly Dictionary<rdoDefaultFolders, string> defaultFolders = new Dictionary<rdoDefaultFolders, string>();

        public StoreInfo(IRDOStore store)
        {
            AddFolderIfExists(store, rdoDefaultFolders.olFolderJunk);
            AddFolderIfExists(store, rdoDefaultFolders.olFolderDeletedItems);
            AddFolderIfExists(store, rdoDefaultFolders.olFolderRssSubscriptions);
            AddFolderIfExists(store, rdoDefaultFolders.olPublicFoldersFavorites);
            AddFolderIfExists(store, rdoDefaultFolders.olFolderSyncIssues);

            // The lambda captures the store, which therefore stays referenced as long as this
            // object lives. Any comparison error counts as a mismatch.
            this.CompareFolderIDs = (entry1, entry2) =>
                {
                    try
                    {
                        return store.CompareEntryIDs(entry1, entry2);
                    }
                    catch
                    {
                        return false;
                    }
                };
            this.StoreID = store.EntryID;
        }

        public Func<string, string, bool> CompareFolderIDs { get; }

        public string StoreID { get; private set; }

        /// <summary>
        /// Exact string match, so an ID in another valid form of the same folder won't match. The
        /// string overload asks the store instead.
        /// </summary>
        public bool IsDefaultFolder(IRDOFolder folder)
        {
            return this.defaultFolders.ContainsValue(folder.EntryID);
        }

        public bool IsDefaultFolder(string entryId)
        {
            return this.defaultFolders.Any(x => this.CompareFolderIDs(x.Value, entryId));
        }

        private void AddFolderIfExists(IRDOStore store, rdoDefaultFolders folderType)
        {
            IRDOFolder folder = null;
            try
            {
                // Errors, including a folder type the store lacks, are swallowed, so that type is
                // just absent from the map.
                folder = store.GetDefaultFolder(folderType);
                if (folder != null)
                {
                    this.defaultFolders[folderType] = folder.EntryID;
                }
            }
            catch
            {
            }
            finally
            {
                if (folder != null)
                {
                    Marshal.ReleaseComObject(folder);
                }
            }
        }
    }
}
