/*
 * Waits for a set of mail items to show up in the online view of a store, checking them by folder
 * rather than one at a time. The constructor records each item as unsynced in SyncDatabase, loads
 * every unsynced ID into syncItems and then maps each ID to its parent folder's entry ID.
 * IsSyncCompleted polls every 10 seconds. Each pass opens every distinct parent folder online,
 * lists the entry IDs it holds, and drops the items found there from both the map and the
 * database. Polling stops when CancelSync returns true or after a run of passes with no progress.
 */
using JaldaRel.Helpers;
using Redemption;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;

namespace JaldaRel.SyncObserver
{

    public class SyncFolderObserver
    {
        private readonly int ONLINE_MODE = 0x200;
        private readonly RDOStore storeForSync;
        private SyncDatabase dataBase;
        private List<string> itemsToSync;
        private Action<string> sendMessageAction;
        /// <summary>
        /// Minutes without progress before giving up; IsSyncing turns this into a number of passes.
        /// </summary>
        private int MAX_NO_RESPONSE_TIME = 10;
        /// <summary>
        /// Maps entry ID to parent folder entry ID. An empty value means the folder is not known
        /// yet, and RemoveSyncedItems never checks such items.
        /// </summary>
        private Dictionary<string, string> syncItems;
        /// <summary>
        /// Counts passes in a row that removed nothing; any progress resets it.
        /// </summary>
        private int noResponseCounter;
        /// <summary>
        /// Once set, this is never cleared, so any later IsSyncCompleted call returns false at its
        /// first pass that still finds items.
        /// </summary>
        private bool noResponseStopOperation;
        private MAPIUtils mapiUtils;

        public SyncFolderObserver(List<string> ItemsToSync, RDOStore storeToSync, MAPIUtils utils, string databasePath, Action<string> messageToLogAction, int timeOutInMins)
        {
            itemsToSync = ItemsToSync;
            storeForSync = storeToSync;
            sendMessageAction = messageToLogAction;
            MAX_NO_RESPONSE_TIME = timeOutInMins;
            dataBase = new SyncDatabase(databasePath);
            syncItems = new Dictionary<string, string>();
            mapiUtils = utils;
            // Order matters: the map must be filled from the database before folders can be
            // matched to its keys.
            SetInitialDataToDB();
            MatchItemIdsToFolderIds();
        }

        public double TotalCount { get; set; }
        public int SyncedCount { get; set; }

        public Func<bool> CancelSync { get; set; }

        /// <summary>
        /// Blocks the calling thread, polling every 10 seconds. Returns true once no item remains,
        /// which happens at once for an empty map; returns false on cancel or on reaching the
        /// no-progress limit.
        /// </summary>
        public bool IsSyncCompleted()
        {
            while (IsSyncing())
            {
                if (CancelSync?.Invoke() == true || noResponseStopOperation)
                {
                    var endMessage = $"Observation canceled {(noResponseStopOperation ? " due to no response from online store" : "...")}";
                    sendMessageAction.Invoke(endMessage);
                    return false;
                }

                Thread.Sleep(10000);
            }

            return true;
        }

        /// <summary>
        /// A pass that removes something resets the counter and recurses at once without sleeping.
        /// Every such pass removes at least one item, so the recursion depth is at most the item
        /// count.
        /// </summary>
        private bool IsSyncing()
        {
            if (!syncItems.Any())
            {
                return false;
            }

            var successfullySyncedItemList = RemoveSyncedItems();
            bool anyOfItemsWasSynced = successfullySyncedItemList.Any();
            if (anyOfItemsWasSynced)
            {
                noResponseCounter = 0;
                return IsSyncing();
            }

            noResponseCounter++;
            // Passes are 10 seconds apart, so there are six per minute: a 10-minute timeout allows
            // 60 passes in a row with no progress, plus the time the checks themselves take.
            var pollLimit = MAX_NO_RESPONSE_TIME * 6;
            if (noResponseCounter >= pollLimit)
            {
                noResponseStopOperation = true;
            }

            return syncItems.Any();
        }

        private List<string> RemoveSyncedItems()
        {
            // Distinct, so a folder holding several pending items is opened only once per pass.
            var parentFolderIds = syncItems.Where(x => !string.IsNullOrEmpty(x.Value)).Select(x => x.Value).Distinct();
            var parentFoldersToCheck = new Queue<string>();
            foreach (var parentId in parentFolderIds)
            {
                parentFoldersToCheck.Enqueue(parentId);
            }

            RDOFolder currentFolder = null;
            var currentSyncedItems = new List<string>();
            while (parentFoldersToCheck.Any())
            {
                // Each folder has its own try, so a folder the server cannot open yet is reported
                // and the folders after it are still checked.
                try
                {
                    var currentId = parentFoldersToCheck.Dequeue();
                    currentFolder = storeForSync.GetFolderFromID(currentId, ONLINE_MODE);
                    var allEntryIds = GetAllEntryIds(currentFolder);
                    // Exact string match against the IDs as HrArrayToString formats them.
                    var itemIds = syncItems.Where(x => allEntryIds.Any(y => y.Equals(x.Key))).Select(x => x.Key);
                    currentSyncedItems.AddRange(itemIds);

                    // The list holds IDs from every folder checked so far in this pass, so earlier
                    // ones are removed again. Both removals do nothing for a missing key, so the
                    // only cost is extra database calls.
                    foreach (var currentItemId in currentSyncedItems)
                    {
                        dataBase.RemoveFromDatabase(currentItemId);
                        syncItems.Remove(currentItemId);
                    }
                }
                catch (Exception ex)
                {
                    sendMessageAction?.Invoke(ex.Message);
                }
                finally
                {
                    FTComObjects.ReleaseComObject(currentFolder);
                    // Cleared so that if the next fetch throws, this finally block does not
                    // release the previous folder a second time.
                    currentFolder = null;
                }
            }

            return currentSyncedItems;
        }

        /// <summary>
        /// Marks every requested item unsynced, then reads back all unsynced rows, so items left
        /// from earlier runs in the same file are also observed and counted.
        /// </summary>
        private void SetInitialDataToDB()
        {
            foreach (string itemId in itemsToSync)
            {
                dataBase.UpdateLastSyncData(itemId, false);
            }

            SyncedCount = 0;
            var allItems = dataBase.GetAllSyncData(true);
            TotalCount = allItems.Count;

            foreach (var item in allItems)
            {
                syncItems.Add(item.Key, string.Empty);
            }
        }

        private void MatchItemIdsToFolderIds()
        {
            // Iterating over a copied key list lets the loop write folder IDs into syncItems.
            var syncKeys = syncItems.Select(x => x.Key).ToList();
            foreach (var entryId in syncKeys)
            {
                // Each item has its own try, so an item the store cannot open is reported and the
                // items after it are still matched.
                try
                {
                    // An item already filled in through an earlier item's folder is skipped: with
                    // A and B in folder F, handling A sets both, so F is listed once.
                    if (string.IsNullOrEmpty(syncItems[entryId]))
                    {
                        RDOFolder itemFolder = (RDOFolder)storeForSync.GetMessageFromID(entryId).Parent;
                        var folderItemIds = GetAllEntryIds(itemFolder);

                        foreach (var folderItemId in folderItemIds)
                        {
                            if (syncItems.ContainsKey(folderItemId))
                            {
                                syncItems[folderItemId] = itemFolder.EntryID;
                            }
                        }

                        FTComObjects.ReleaseComObject(itemFolder);
                    }
                }
                catch (Exception ex)
                {
                    // A failed item keeps its empty folder ID and is therefore left out of every
                    // pass.
                    sendMessageAction?.Invoke(ex.Message);
                }
            }
        }

        private List<string> GetAllEntryIds(RDOFolder currentFolder)
        {
            // Reads the folder's contents table cut down to a single column, so each row carries
            // just one value.
            var table = currentFolder.Items.MAPITable;
            table.Columns = new int[1] { 0x6670_0102 };
            var itemIds = new List<string>();
            var rowCount = table.RowCount;
            // GetRows can return fewer rows than asked, so the loop keeps going until the full row
            // count has been read, or a fetch returns no rows because items went in the meantime.
            while (rowCount > 0)
            {
                var rows = table.GetRows(rowCount) as object[];
                if (rows == null || rows.Length == 0)
                    break;
                rowCount -= rows.Count();
                // Each row is an array whose first element is turned into the entry ID string.
                itemIds.AddRange(rows.Select(x => mapiUtils.HrArrayToString((x as Array).GetValue(0))));
            }

            FTComObjects.ReleaseComObject(table);
            return itemIds;
        }
    }
}
