/*
 * Waits for items to become openable from the online store, checking one item at a time. The
 * constructor records the item IDs as unsynced and sets TotalCount from all unsynced rows.
 * IsSyncCompleted queues the unsynced rows and keeps calling IsItemsStillSyncing, sleeping 10
 * seconds between calls. IsItemsStillSyncing dequeues items, tries to open each one online,
 * deletes the rows that are done and requeues those that fail. Dispose releases the store that was
 * handed to the constructor.
 */
using JaldaRel.Helpers;
using Redemption;
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading;

namespace JaldaRel.SyncObserver
{

    public class SyncObserver : IDisposable
    {
        private readonly int ONLINE_MODE = 0x200;
        private readonly RDOStore storeForSync;
        private SyncDatabase dataBase;
        private List<string> itemsToSync;
        private Action<string> sendMessageAction;
        private int MAX_NO_RESPONSE_TIME = 10;
        private Queue<KeyValuePair<string, bool>> syncItems;
        private int noResponseCounter;
        private bool noResponseStopOperation;

        public SyncObserver(List<string> ItemsToSync, RDOStore storeToSync, string databasePath, Action<string> messageToLogAction, int timeOutInMins)
        {
            itemsToSync = ItemsToSync;
            storeForSync = storeToSync;
            sendMessageAction = messageToLogAction;
            MAX_NO_RESPONSE_TIME = timeOutInMins;
            dataBase = new SyncDatabase(databasePath);
            syncItems = new Queue<KeyValuePair<string, bool>>();
            SetInitialDataToDB();
        }

        public double TotalCount { get; set; }
        public int SyncedCount { get; set; }

        public Func<bool> CancelSync { get; set; }

        /// <summary>
        /// Releases the same store object the caller passed to the constructor.
        /// </summary>
        public void Dispose()
        {
            if (storeForSync != null)
            {
                FTComObjects.ReleaseComObject(storeForSync);
            }
        }

        public bool IsSyncCompleted(bool provideStats = false)
        {
            // Every call queues all unsynced rows again, so a second call made before the queue
            // drains holds those items twice.
            foreach (var syncItem in dataBase.GetAllSyncData(true))
            {
                syncItems.Enqueue(syncItem);
            }

            while (IsItemsStillSyncing())
            {
                // A missing callback counts as not cancelled.
                if ((CancelSync?.Invoke() ?? false) || noResponseStopOperation)
                {
                    var endMessage = string.Format("{0} {1}", "Observation canceled", (noResponseStopOperation ? " due to no response from online store" : "..."));
                    sendMessageAction.Invoke(endMessage);
                    return false;

                }

                // Sleeps only after a call that ended on an item that is still pending.
                System.Threading.Thread.Sleep(10000);
            }

            return true;
        }

        private void SetInitialDataToDB()
        {
            foreach (string itemId in itemsToSync)
            {
                dataBase.UpdateLastSyncData(itemId, false);
            }

            SyncedCount = 0;
            TotalCount = dataBase.GetAllSyncData(true).Count;
        }

        /// <summary>
        /// Dequeues items until one is still pending or the queue is empty, and returns whether
        /// that last item needs syncing. An item the store cannot open locally, whether it returns
        /// null or throws, counts as synced and its row is deleted.
        /// </summary>
        private bool IsItemsStillSyncing()
        {
            while (true)
            {
                if (syncItems == null || syncItems.Count < 1)
                {
                    return false;
                }

                RDOMail cachedItem = null;
                RDOMail onlineItem = null;
                bool needToSync = true;
                KeyValuePair<string, bool> item = syncItems.Dequeue();
                try
                {
                    cachedItem = storeForSync.GetMessageFromID(item.Key);
                    if (cachedItem != null)
                    {
                        try
                        {
                            onlineItem = storeForSync.GetMessageFromID(item.Key, ONLINE_MODE);
                        }
                        catch
                        {
                            // The check comes before the increment: with a 10-minute timeout the
                            // counter is 60 at the check on the 61st failure with no success in
                            // between, which sets the flag.
                            if (noResponseCounter >= MAX_NO_RESPONSE_TIME * 6)
                            {
                                noResponseStopOperation = true;
                            }

                            noResponseCounter++;
                            sendMessageAction.Invoke("No response from server so far... Waiting...");
                            // Put back at the end of the queue so the other items are tried before
                            // it on the next call.
                            syncItems.Enqueue(item);
                        }

                        // When the online lookup threw, onlineItem is null, so the item stays
                        // pending.
                        needToSync = cachedItem == null || onlineItem == null;
                    }
                    else
                    {
                        needToSync = false;
                    }
                }
                catch
                {
                    needToSync = false;
                }
                finally
                {
                    if (!needToSync)
                    {
                        noResponseCounter = 0;
                        sendMessageAction.Invoke("Already synced: " + (++SyncedCount));
                        // Divides SyncedCount by one percent of TotalCount: 3 of 40 gives 3 / 0.4
                        // = 7.5, which Math.Round takes to 8, the even neighbour.
                        sendMessageAction.Invoke((Math.Round((SyncedCount / (TotalCount / 100.0)))) + " % completed...");
                        // Deleting the row keeps a later run from checking this item again.
                        dataBase.RemoveFromDatabase(item.Key);
                    }

                    // Both objects are released in finally, so they are freed whichever lookup
                    // threw.
                    if (cachedItem != null)
                    {
                        FTComObjects.ReleaseComObject(cachedItem);
                    }

                    if (onlineItem != null)
                    {
                        FTComObjects.ReleaseComObject(onlineItem);
                    }
                }

                // Every success moves straight on to the next item, so one call can drain the whole
                // queue; the loop does so without a nested call for each item.
                if (!needToSync && syncItems?.Count > 0)
                {
                    continue;
                }

                return needToSync;
            }
        }
    }
}
