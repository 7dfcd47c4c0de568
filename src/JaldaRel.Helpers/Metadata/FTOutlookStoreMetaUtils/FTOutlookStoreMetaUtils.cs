/*
 * Keeps one metadata string per Outlook store, through the Redemption library, in the body of a
 * single mail item whose subject is MetaName, inside a folder of the same name under the store's
 * IPM root. CreateRDOHiddenMeta writes it and creates the folder and item when they are absent,
 * marking the folder hidden. GetRDOHiddenMeta reads it without creating anything and returns an
 * empty string when either is missing. Both paths fetch the folder and then the item through the
 * private helpers. They release each COM object they obtained in finally blocks, while the caller
 * keeps ownership of the store.
 */
using System;

using Redemption;
using System.Runtime.InteropServices;
using System.Diagnostics.CodeAnalysis;

namespace JaldaRel.Helpers.Metadata.FTOutlookStoreMetaUtils
{
    [CLSCompliant(false)]
    public class FTOutlookStoreMetaUtils
    {
        /// <summary>
        /// Serves as both the folder name and the item subject, so a store written under one value
        /// reads as empty under another.
        /// </summary>
        public const string MetaName = "SPB_Metadata_{8B5A110A-F7EA-413B-AFCE-7E2B73EAD112}";

        public static void TestMethod()
        {
            var rdoSession = new RDOSession();
            // Passing only missing arguments lets Redemption log on with the default profile,
            // whose default store is used below.
            rdoSession.Logon(Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing);

            RDOStore store = rdoSession.Stores.DefaultStore;

            // The store's own record is written back, so the test keeps what the store holds.
            CreateRDOHiddenMeta(store, GetRDOHiddenMeta(store));

            rdoSession.Logoff();
            FTComObjects.ReleaseComObject(rdoSession);
        }

        public static void CreateRDOHiddenMeta(RDOStore rdoStore, string metaString)
        {
            RDOMail metaItem = null;
            RDOFolder metaFolder = null;

            try
            {
                // The helpers catch their own errors and return null, so these checks are where a
                // failed lookup or creation surfaces as an exception.
                metaFolder = GetMetaFolder(rdoStore);
                if (null == metaFolder)
                {
                    throw new Exception("RDOStore.Metadatafolder could not be created.");
                }

                metaItem = GetMetaItem(metaFolder);
                if (null == metaItem)
                {
                    throw new Exception("RDOFolder.Metadataitem could not be created.");
                }

                try
                {
                    // The whole body is replaced, not appended to; a newly created item was
                    // already saved once with an empty body.
                    metaItem.Body = metaString;
                    metaItem.Save();
                }
                catch (COMException ex)
                {
                    throw new Exception(string.Format("Unable to save metadata to Store. {0}", ex.Message));
                }
            }
            finally
            {
                // Only the item and folder are released here; the store stays with the caller.
                if (null != metaItem)
                {
                    FTComObjects.ReleaseComObject(metaItem);
                }

                if (null != metaFolder)
                {
                    FTComObjects.ReleaseComObject(metaFolder);
                }
            }
        }

        public static string GetRDOHiddenMeta(RDOStore rdoStore)
        {
            RDOMail metaItem = null;
            RDOFolder metaFolder = null;

            try
            {
                // Passing false keeps reading free of side effects: a store without metadata gets
                // no folder or item.
                metaFolder = GetMetaFolder(rdoStore, false);
                if (null == metaFolder)
                {
                    return string.Empty;
                }

                metaItem = GetMetaItem(metaFolder, false);
                if (null == metaItem)
                {
                    return string.Empty;
                }

                return metaItem.Body;
            }
            finally
            {
                if (null != metaItem)
                {
                    FTComObjects.ReleaseComObject(metaItem);
                }

                if (null != metaFolder)
                {
                    FTComObjects.ReleaseComObject(metaFolder);
                }

                // cleanup redemption
                GC.Collect();
                GC.WaitForPendingFinalizers();
                // The second collect-and-wait pass frees objects that only became unreachable
                // after the first pass ran their finalizers.
                GC.Collect();
                GC.WaitForPendingFinalizers();
            }
        }

        /// <summary>
        /// Reads the hidden item of the store file at storePath through a session of its own. A
        /// file that is missing or cannot be opened this way yields an empty string, as a missing
        /// item does; a missing file is not opened, since logging on would create it.
        /// </summary>
        public static string GetRDOHiddenMeta(string storePath)
        {
            if (!System.IO.File.Exists(storePath))
                return string.Empty;
            RDOSession session = new RDOSession();
            try
            {
                return GetRDOHiddenMeta(session.LogonPstStore(storePath));
            }
            catch (Exception)
            {
                return string.Empty;
            }
            finally
            {
                // LogonPstStore may throw before the session is logged on, so Logoff is called
                // only for a session that got that far.
                if (session.LoggedOn)
                    session.Logoff();
                FTComObjects.ReleaseComObject(session);
            }
        }

        public static bool ExistsRDOHiddenMeta(RDOStore rdoStore)
        {
            // An item whose body is empty counts as absent, just like a missing folder or item.
            return (!string.IsNullOrEmpty(GetRDOHiddenMeta(rdoStore)));
        }

        private static RDOMail GetMetaItem(RDOFolder metaFolder, bool create = true)
        {
            RDOMail item = null;

            try
            {
                // The lookup uses MetaName, which is also the subject given to a new item below,
                // so an item created here is found on later calls.
                item = metaFolder.Items[MetaName];

                if (null == item)
                {
                    if (create)
                    {
                        item = metaFolder.Items.Add("IPM.Note");
                        item.Subject = MetaName;
                        // Saving at once keeps the new item in the store even if the caller's
                        // later write fails.
                        item.Save();
                    }
                }
            }
            catch
            {
                // Any error, from the lookup or from creation, becomes null for the caller to
                // handle.
                return null;
            }

        
            return item;
        }

        private static RDOFolder GetMetaFolder(RDOStore rdoStore, bool create = true)
        {

            RDOFolder retFolder;
            RDOFolder folder = null;
            try
            {
                folder = rdoStore.IPMRootFolder;

                retFolder = folder.Folders[MetaName];

                if (null == retFolder)
                {
                    if (create)
                    {
                        retFolder = folder.Folders.Add(MetaName);

                        if (null != retFolder)
                        {
                            MAPIUtils mUtil = new MAPIUtils();
                            // Tag 0x10F4000B is the boolean PR_ATTR_HIDDEN property, so setting it
                            // to true hides the new folder from normal folder views.
                            mUtil.HrSetOneProp(retFolder.MAPIOBJECT, 0x10F4000B, 1, true);
                            mUtil.Cleanup();
                        }
                    }
                }
            }
            catch
            {
                retFolder = null;
            }
            finally
            {
                // Only the root folder is released here; the returned folder is released by the
                // caller.
                FTComObjects.ReleaseComObject(folder);
            }

            return retFolder;
        }
    }
}
