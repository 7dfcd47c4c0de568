/*
 * Finds Outlook store files (PST and OST) under a source root, opens each through a Redemption RDO
 * session and pairs it with a backup store under a destination root, handing back FTSyncBEStore
 * objects that hold both open stores and their sessions. GetBeStores drives the work:
 * GetStoreFileList and the recursive GetFiles fill the shared storeFiles list, then GetBEStore
 * handles one file at a time. GetBEStore works out the source's identity from store metadata, a
 * side file or the database, picks the backup path, may copy a PST wholesale, logs on to both
 * stores and writes the pairing metadata back. Found, new, skipped, failed and deleted counts go
 * into the SyncErrors object, and SyncDeletedStores removes backups whose recorded source file is
 * gone.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using JaldaRel.FileSystem;
using JaldaRel.Helpers;
using JaldaRel.Helpers.Metadata;
using JaldaRel.PstBackup.Data;
using JaldaRel.PstBackup.Data.Enums;
using JaldaRel.Database;
using JaldaRel.Log;
using JaldaRel.Texts;
using JaldaRel.Utils;
using Redemption;

namespace JaldaRel.StoreProvider
{
    public class FTStoreAgent : IDisposable
    {

        #region Fields

        /// <summary>
        /// Scan result of the most recent GetStoreFileList enumeration. A new list replaces it each
        /// time that enumeration starts, and Dispose sets it to null.
        /// </summary>
        private List<string> storeFiles;
        /// <summary>
        /// Counters object that the first constructor shares with its caller; otherwise SyncErrors
        /// creates it on first access.
        /// </summary>
        private FTSyncErrors _syncErrors;

        private readonly bool skipPassworded;
        private readonly bool savePassword;
        private readonly string productShortname;

        #endregion

        #region Public propeties

        /// <summary>
        /// Never returns null. When no object was supplied, the first access creates one, so counts
        /// made by an agent from the second or third constructor stay inside that agent.
        /// </summary>
        public FTSyncErrors SyncErrors { get { return _syncErrors ?? (_syncErrors = new FTSyncErrors()); } }
        /// <summary>
        /// GetBEStore combines this with the store's folder filter list to decide whether a
        /// whole-file PST copy is allowed.
        /// </summary>
        public bool AllFiltersOff { get; private set; }
        private FolderFilterManager FilterManager { get; set; }

        #endregion

        /// <summary>
        /// Only this constructor sets productShortname, and GetFiles checks that value. syncErrors
        /// is passed by ref, but only the reference it holds at call time is stored, so the caller
        /// and this agent then update the same counters object.
        /// </summary>
        public FTStoreAgent(ref FTSyncErrors syncErrors, bool savePassword, bool SkipPassworded, string productShortname, bool allFiltersOff = true, string settingsFolder = "")
        {
            AllFiltersOff = allFiltersOff;
            _syncErrors = syncErrors;
            this.savePassword = savePassword;
            this.skipPassworded = SkipPassworded;
            FilterManager = new FolderFilterManager(settingsFolder);
            // The handler is static and empty, so each constructed agent adds another subscription
            // of the same method to this static event.
            StoreMetaUtils.GuidChanged += StoreMetaUtilsGuidChanged;
            this.productShortname = productShortname;
        }

        /// <summary>
        /// No counters object and no product short name: counts go to a lazily created object, and
        /// GetFiles scans for both patterns and recurses into subfolders.
        /// </summary>
        public FTStoreAgent(bool savePassword, bool SkipPassworded, bool allFiltersOff = true, string settingsFolder = "")
        {
            AllFiltersOff = allFiltersOff;
            this.savePassword = savePassword;
            this.skipPassworded = SkipPassworded;
            FilterManager = new FolderFilterManager(settingsFolder);
            StoreMetaUtils.GuidChanged += StoreMetaUtilsGuidChanged;
        }

        /// <summary>
        /// Sets nothing. FilterManager stays null, both password flags are false and AllFiltersOff
        /// is false.
        /// </summary>
        public FTStoreAgent()
        {
                        
        }

        #region Private methods

        /// <summary>
        /// This is an iterator, so neither the log calls nor the disk scan run until the caller
        /// starts enumerating. The whole tree is scanned into storeFiles before the first path is
        /// yielded. Each new enumeration rebuilds the list from scratch.
        /// </summary>
        private IEnumerable<string> GetStoreFileList(string leftRootPath, ICollection<string> ignoredFolders)
        {
            FTLog.Information(LogTexts.Errors_StoreHlp1);

            if (storeFiles != null) storeFiles.Clear();

            storeFiles = new List<string>();

            GetFiles(leftRootPath, ignoredFolders);

            FTLog.Information(string.Format(LogTexts.Errors_StoreHlp2, storeFiles.Count));

            foreach (var file in storeFiles)
            {
                yield return file;
            }
        }
        
        /// <summary>
        /// Tries three ways in order: a PST logon on the given or a new session, an Exchange store
        /// lookup, then each profile of the session in turn, logging on and trying Exchange first
        /// and then PST. Because rdoSession is by ref, the caller receives any session created
        /// here, still logged on to whichever profile was tried last. Returns null after logging an
        /// error when every attempt fails.
        /// </summary>
        public RDOStore GetStore(ref RDOSession rdoSession, string leftStorePath, bool exchange = false)
        {
            string error = null;
            RDOStore store = null;
            // A session is created only when the caller passes null, and it reaches the caller
            // through the ref parameter.
            if (rdoSession == null) rdoSession = new RDOSessionClass();

            try //we try to find pst store
            {
                // Exceptions from the PST logon are swallowed so that the Exchange lookup still
                // runs.
                store = FTOutlookProvider.LogonPSTStore(ref rdoSession, leftStorePath, TxStoreKind.skPstUnicode,
                    null, ref error, savePassword, true, false, skipPassworded);
            }
            catch (Exception) { }

            //if not found, then we try to find exchange store
            if (store == null)
                store = FTOutlookProvider.GetExchangeStore(ref rdoSession, leftStorePath);

            //if we failed to open store with current session, we try to iterate through available profiles, and to find proper store
            if (store == null)
            {
                // Any current logon is ended before each profile is tried. When a store is found,
                // the loop stops and the session stays logged on to that profile.
                foreach (object profile in rdoSession.Profiles)
                {
                    if (rdoSession.LoggedOn) rdoSession.Logoff();
                    rdoSession.Logon(profile, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing);
                    store = FTOutlookProvider.GetExchangeStore(ref rdoSession, leftStorePath);
                    if (store != null) break;

                    store = FTOutlookProvider.LogonPSTStore(ref rdoSession, leftStorePath, TxStoreKind.skPstUnicode,
                        null, ref error, savePassword, true, false, skipPassworded);
                    if (store != null) break;
                }

            }
            if (store == null)
            {
                FTLog.Debug("All methods of retrieving store failed");
                FTLog.Error(string.Format(LogTexts.Errors_StoreHlp9, leftStorePath));
                return null;
            }
            return store;
        }

        /// <summary>
        /// Narrows the shared scan to files whose extension is ost. When excludeNetworkStores is
        /// set, files in folders that Network.IsUNCPath reports as UNC paths are skipped. The
        /// folder variable is passed by ref but is not read afterwards.
        /// </summary>
        public IEnumerable<string> GetOstStores(string leftRootPath, List<string> ignoredFolders, bool excludeNetworkStores)
        {
            foreach (var file in this.GetStoreFileList(leftRootPath, ignoredFolders))
            {
                #region exclude

                if (excludeNetworkStores)
                {
                    var folder = Path.GetDirectoryName(file);
                    if (Network.IsUNCPath(ref folder)) continue;
                }
                var extension = Path.GetExtension(file).TrimStart('.');
                // The extension without its leading dot is compared case-insensitively with the
                // file type's value, "ost".
                if (string.Compare(extension, OutlookFileType.OLFT_OST, true) == 0)
                {
                    yield return file;
                }
                #endregion
            }

        }
        
        /// <summary>
        /// Lazily yields one paired store per scanned file. alreadyProcessed collects the source
        /// GUIDs of the stores yielded so far. This lets GetBEStore see when a second file carries
        /// a GUID already used in this run, such as a copied PST, and give it a fresh identity
        /// instead of pairing it with the first file's backup.
        /// </summary>
        public IEnumerable<FTSyncBEStore> GetBeStores(string leftRootPath, string rightRootPath, List<string> ignoredFolders, bool CreatePST, StringCollection filterPstList, bool excludeNetworkStores)
        {
            var alreadyProcessed = new List<Guid>();
            foreach (var filePath in GetStoreFileList(leftRootPath, ignoredFolders))
            {

                #region exclude
                if(excludeNetworkStores)
                {
                    var folder = Path.GetDirectoryName(filePath);
                    if (Network.IsUNCPath(ref folder)) continue;

                }
                #endregion

                // Counted for every file that survives the network check, including files that
                // GetBEStore then skips or fails.
                SyncErrors.FoundFiles++;
                var beStore = GetBEStore(filePath, rightRootPath, CreatePST, filterPstList, ref alreadyProcessed, leftRootPath);
                if (beStore == null) continue;
                // Only yielded stores are recorded, so a file for which GetBEStore returns null
                // does not reserve its GUID.
                alreadyProcessed.Add(beStore.SRCGuid);
                yield return beStore;
            }
        }

        /// <summary>
        /// Returns null when the path is empty, filtered out, missing or unopenable, or when no
        /// backup store could be opened or created. Returns a NothingChanged object with no
        /// sessions when the backup is up to date. Otherwise returns an object that owns both open
        /// sessions and stores. Each failure path that opened a session logs it off and releases it
        /// before returning.
        /// </summary>
        private FTSyncBEStore GetBEStore(string srcStorePath, string rightRootPath, bool createPST, StringCollection filterPstList, ref List<Guid> alreadyProcessed, string leftRootPath = "")
        {
            FTSyncBEStore beStore;
            string error = null;
            bool filterstatus = false;
            // The path list filters only when it is non-empty and has no "*" entry. With {} or
            // {"*"} every file passes. With {"C:\\m\\a.pst"} only that exact string passes,
            // because StringCollection.Contains compares case-sensitively.
            if (filterPstList.Count > 0 && !filterPstList.Contains("*"))
            {
                filterstatus = true;
            }
            FTLog.Debug(string.Format("Logging to store from source path: Store Path={0} Filters={1} ", srcStorePath, filterstatus));
            if (string.IsNullOrEmpty(srcStorePath))
            {
                FTLog.Debug("Left Store Path is empty: skipping.");
                return null;
            }

            if (filterstatus == true)
            {
                if (filterPstList.Contains(srcStorePath) == false)
                {
                    FTLog.Debug(string.Format("Filters are ON and Store file was not on the list of stores that have to be backed up: {0}", srcStorePath));
                    return null;
                }
            }
            if (File.Exists(srcStorePath) == false)
            {
                FTLog.Information(string.Format("Left Store Path is not empty, but Store file ({0}) was not found: skipping.", srcStorePath));
                return null;
            }

            List<Folder> folders;
            // Folder filters are keyed by the source path; a store with no entry is treated as
            // having no folder filters.
            if (FilterManager.Filters[srcStorePath] != null) folders = FilterManager.Filters[srcStorePath].Folders;
            else folders = new List<Folder>();

            // noFilters is true only when all filters are off and this store has no folder filter.
            // Only then may the backup be made by a whole-file copy.
            bool noFilters = AllFiltersOff && folders.Count == 0;
            // The database hash and the file-time hash are both read before LockFileTimes and
            // before any session opens the file. The comparison further down therefore sees the
            // file times as they were when the file was found.
            var storeHash = FTDbProvider.GetStoreHash(srcStorePath);
            var fileHash = FileTimeUtils.GetFileTimeHash(srcStorePath);
            FileTimeUtils.LockFileTimes(srcStorePath);
            bool storeCopied = false;

            #region search for store file

            // Metadata is first read from the file itself. Only if that yields nothing is the
            // store opened to read it.
            StoreMetaData sourceMetaData = StoreMetaUtils.GetMetaDataForStore(srcStorePath);
            StoreMetaData destMetaData;

            if (sourceMetaData == null) // nothing on store file or trying to read store file failed
            {
                // This session exists only to read metadata. It is logged off and released before
                // pairing starts. The two collect and finalizer passes let COM wrapper finalizers
                // queued by the first collection run before the same file is opened again below.
                RDOSession session = new RDOSessionClass();
                RDOStore rdoStore = null;
                // first try PST store
                try
                {
                    rdoStore = FTOutlookProvider.LogonPSTStore(ref session, srcStorePath, TxStoreKind.skPstUnicode,
                                                                    null, ref error, savePassword, true, false, skipPassworded);
                }
                catch (Exception)
                {
                }

                // if not found, then try a exchange
                if (rdoStore == null)
                    rdoStore = FTOutlookProvider.GetExchangeStore(ref session, srcStorePath);

                // try to retrieve the metadata, if is not inside, we stay as is (reading from store will have a null value)

                if (rdoStore != null)
                    sourceMetaData = StoreMetaUtils.GetMetaDataForStore(rdoStore);

                if (session != null && session.LoggedOn) session.Logoff();
                if (rdoStore != null) FTComObjects.ReleaseComObject(rdoStore);
                if (session != null) FTComObjects.ReleaseComObject(session);
                GC.Collect();
                GC.WaitForPendingFinalizers();
                GC.Collect();
                GC.WaitForPendingFinalizers();
            }

            // Read every time, but used only in the branch where the store itself carried no
            // metadata.
            var sideFileMetaData = StoreMetaUtils.GetMetaDataForFile(srcStorePath, MetaDataLocation.MetaFile);
            // Four cases are handled here. Store metadata with a GUID not yet yielded looks up its
            // backup. A GUID already yielded gets a new GUID and no backup, so a new backup path
            // is made below. If only the side file has metadata, the file is skipped when its
            // SrcGUID was already yielded, and otherwise that metadata is used. With no metadata
            // at all, the database GUID for the path is used, or a fresh GUID.
            if (sourceMetaData != null && alreadyProcessed.Contains(sourceMetaData.GUID) == false)
            {
                // sourceMetaData is passed by ref, so the lookup may replace it with the object it
                // resolves.
                destMetaData = StoreMetaUtils.FindDestinationStoreFile(ref sourceMetaData, rightRootPath, srcStorePath);
            }
            else if (sourceMetaData != null && alreadyProcessed.Contains(sourceMetaData.GUID) == true)
            {
                sourceMetaData = new StoreMetaData { GUID = Guid.NewGuid() };

                destMetaData = null;
            }
            else if (sourceMetaData == null && sideFileMetaData != null)
            {
                if (alreadyProcessed.Contains(sideFileMetaData.SrcGUID) == true)
                {
                    return null;
                }

                destMetaData = StoreMetaUtils.FindDestinationStoreFile(ref sideFileMetaData, rightRootPath, srcStorePath);
                sourceMetaData = sideFileMetaData;
            }
            else
            {
                var guid = FTDbProvider.GetStoreGUID(srcStorePath);
                if (guid != Guid.Empty)
                {
                    destMetaData = StoreMetaUtils.FindDestinationStoreFile(guid, rightRootPath, srcStorePath, true);
                    // DestGUID stays Guid.Empty when no backup file was found for the database
                    // GUID.
                    sourceMetaData = new StoreMetaData { GUID = guid, DestGUID = destMetaData == null ? Guid.Empty : destMetaData.GUID };
                }
                else
                {
                    sourceMetaData = new StoreMetaData { GUID = Guid.NewGuid() };

                    destMetaData = null;
                }
            }
            string destStorePath;
            #endregion


            if (destMetaData != null)
            {
                destStorePath = destMetaData.StorePath;
                // The short cut requires both hashes to be non-empty and equal, the backup file to
                // exist and the GUID not to be yielded yet. The returned object has null sessions
                // and stores, so callers must check NothingChanged before using them.
                if (
                    !string.IsNullOrEmpty(storeHash) &&
                    File.Exists(destStorePath) &&
                    !string.IsNullOrEmpty(fileHash) && 
                    (storeHash.Equals(fileHash)) && alreadyProcessed.Contains(sourceMetaData.GUID) == false)
                {
                    FTLog.Debug("Store has not changed. Creating BEStore and adding to collection.");
                    return new FTSyncBEStore(null, null, null, null, srcStorePath, null, sourceMetaData.GUID, destMetaData.GUID, false)
                               {
                                   NothingChanged = true
                               };
                }
            }
            else
            {
                // No known backup, so a free path is derived from the roots, with a numeric suffix
                // added when the path is already taken.
                destStorePath = GetDestinationStorePathEx(leftRootPath, rightRootPath, srcStorePath);
                
                bool exists = FTOutlookProvider.StoreExistsInProfiles(srcStorePath);
                string extension = Path.GetExtension(srcStorePath);
                // A PST gets a direct file copy as its new backup only if it is not in any
                // profile, has no backup file yet, has no pairing in the database, passes the file
                // filter and has no folder filters. A successful copy sets storeCopied.
                if (extension != null && extension.ToLower().Equals(".pst") && !exists && !File.Exists(destStorePath))
                {
                    if ((!filterstatus || filterPstList.Contains(srcStorePath)) && noFilters)
                    {
                        {
                            // The GUID recorded for this path is looked up again. An empty pair
                            // GUID means the database holds no pairing for it, which is required
                            // before copying.
                            Guid guid = FTDbProvider.GetStoreGUID(srcStorePath);
                            if (FTDbProvider.GetStorePairGUID(guid, true) == Guid.Empty)
                            {
                                if (PSTStoreFile.PSTStoreCopy(srcStorePath, destStorePath))
                                {
                                    storeCopied = true;
                                }
                            }
                        }
                    }
                }

                //We create metadata for destination store
                destMetaData = StoreMetaUtils.GenerateDestMetaData(ref sourceMetaData);
            }
            RDOSession srcSession = new RDOSessionClass();
            RDOStore srcStore = null;
            // first try PST store
            try
            {
                srcStore = FTOutlookProvider.LogonPSTStore(ref srcSession, srcStorePath, TxStoreKind.skPstUnicode,
                                                            null, ref error, savePassword, true, false, skipPassworded);
            }
            catch (Exception)
            {
            }

            // if not found, then try a exchange
            if (srcStore == null)
                srcStore = FTOutlookProvider.GetExchangeStore(ref srcSession, srcStorePath);

            // The source could not be opened by either method. It counts as failed, and only the
            // source session needs cleaning up, since no destination session exists yet.
            if (srcStore == null)
            {
                SyncErrors.Failed++;
                FTLog.Error(string.Format(LogTexts.Errors_StoreHlp9, srcStorePath));

                if (srcSession.LoggedOn) srcSession.Logoff();
                FTComObjects.ReleaseComObject(srcSession);
                return null;
            }

            #region try logon to destination store
            RDOStore destStore = null;
            RDOSession destSession = new RDOSessionClass();
            // When the backup file exists, whether copied just now or made earlier, it is opened.
            // When it is missing and createPST is set, the same logon call is made on the new
            // path, and a resulting store counts as a new backup. Otherwise the file is counted as
            // skipped. destStore then stays null, so the failure branch below also runs for it.
            if (File.Exists(destStorePath))
            {
                // A copied backup is added to the source's session, and both stores then share
                // srcSession. The destSession created above is replaced in this case.
                if (storeCopied)
                {
                    destStore = FTOutlookProvider.AddPSTStoreToSession(ref srcSession, destStorePath, TxStoreKind.skPstUnicode, srcStore.Name, ref error, savePassword, false, false, false);
                    destSession = srcSession;


                }
                else
                {
                    destStore = FTOutlookProvider.LogonPSTStore(ref destSession, destStorePath, TxStoreKind.skPstUnicode,
                                                             srcStore.Name, ref error, savePassword, false, false, false);

                }
                FTLog.Information(string.Format(LogTexts.Errors_StoragesPaired, srcStorePath, destStorePath));
            }
            else if (createPST)
            {
                if (storeCopied)
                {
                    destStore = FTOutlookProvider.AddPSTStoreToSession(ref srcSession, destStorePath, TxStoreKind.skPstUnicode, srcStore.Name, ref error, savePassword, false, false, false);
                    destSession = srcSession;


                }
                else
                {
                    destStore = FTOutlookProvider.LogonPSTStore(ref destSession, destStorePath, TxStoreKind.skPstUnicode,
                                                             srcStore.Name, ref error, savePassword, false, false, false);
                } if (destStore != null)
                {
                    SyncErrors.NewFiles++;
                    // Database metadata recorded under the source GUID is removed once a new
                    // backup store has opened. The fresh pairing is then written below.
                    FTDbProvider.RemoveStoresMetadata(sourceMetaData.GUID);
                    FTLog.Information(string.Format(LogTexts.Errors_StoragesNewBackup, srcStorePath, destStorePath));
                }
            }
            else
            {
                SyncErrors.SkippedFiles++;
                FTLog.Information(string.Format(LogTexts.Errors_StoreHlp6, srcStorePath));
            }
            #endregion

            #region set UID for store file

            if (destStore != null)
            {
                // Fills the entry IDs and paths of both stores into the two metadata objects.
                // These are then written into the source store and into an NTFS stream on the
                // backup file. A failed write is only logged, and the pairing is still returned.
                StoreMetaUtils.SetStoreIDAndPath(ref sourceMetaData, ref destMetaData, srcStore.EntryID, srcStorePath,
                                           destStore.EntryID, destStorePath);
                try
                {
                    StoreMetaUtils.SetMetaDataForStore(srcStore, sourceMetaData);
                }
                catch (Exception ex)
                {
                    FTLog.Debug("Could not write metadata. " + ex.Message);
                }
                try
                {
                    StoreMetaUtils.SetMetaDataForFile(destStorePath, destMetaData, MetaDataLocation.NTFSStream);
                }
                catch (Exception ex)
                {
                    FTLog.Debug("Could not write metadata. " + ex.Message);
                }
                beStore = new FTSyncBEStore(srcSession, srcStore, destStore, destSession, srcStorePath, destStorePath, sourceMetaData.GUID, destMetaData.GUID, storeCopied);
                // Code-access demands for read on the source and read-write on the backup. A
                // denied demand throws out of the method after the paired object has been built.
                new FileIOPermission(FileIOPermissionAccess.Read, srcStorePath).Demand();
                new FileIOPermission(FileIOPermissionAccess.Read | FileIOPermissionAccess.Write, destStorePath).Demand();

            }
            else
            {
                SyncErrors.Failed++;
                FTLog.Error(string.Format(LogTexts.Errors_StoreHlp9, destStorePath));

                // Nothing is paired, so both sessions are logged off and released here.
                if (srcSession.LoggedOn) srcSession.Logoff();
                if (destSession.LoggedOn) destSession.Logoff();
                // destStore is null on this path, so only the source store and the two sessions
                // have COM references to release.
                FTComObjects.ReleaseComObject(srcStore);
                FTComObjects.ReleaseComObject(srcSession);
                FTComObjects.ReleaseComObject(destSession);
                return null;

            }
            #endregion        

            // The final collection runs inside a try so that an exception from it cannot stop the
            // paired object from being returned.
            try
            {
                GC.Collect();
                GC.WaitForPendingFinalizers();
                GC.Collect();
                GC.WaitForPendingFinalizers();
            }
            catch (Exception)
            {
            }
            return beStore;
        }




        /// <summary>
        /// Logs on with every argument missing, so the default profile is used. LoggedOn is read
        /// before the session is released. Any exception is logged and reported as false.
        /// </summary>
        public bool TryLogOnToDefaultSession()
        {
            RDOSession session = null;
            try
            {
                session = new RDOSessionClass();
                session.Logon(Type.Missing, Type.Missing, Type.Missing, Type.Missing,
                                   Type.Missing, Type.Missing);
                bool loggedOn = session.LoggedOn;
                FTComObjects.ReleaseComObject(session);
                return loggedOn;
            }
            catch(Exception ex)
            {
                FTLog.Error("Error logging to default session!!! " + ex.Message);
                FTComObjects.ReleaseComObject(session);
                return false;
            }
        }
        
        /// <summary>
        /// Keeps the source folder, changes an ost extension to pst and appends the first free
        /// number. Example: C:\m\a.ost becomes C:\m\a.pst; if that exists, it becomes a1.pst, then
        /// a2.pst, and so on until a free name is found.
        /// </summary>
        private static string GetDestinationStorePath(string filePath)
        {
            var directoryName = Path.GetDirectoryName(filePath);
            var fileName = Path.GetFileNameWithoutExtension(filePath);
            var extension = Path.GetExtension(filePath);

            var retval = filePath;

            // change extension ost based in pst
            if (extension != null && extension.ToLower().Equals(".ost"))
            {
                extension = ".pst";
                if (directoryName != null)
                    retval = Path.Combine(directoryName, fileName + extension);
            }

            if (!File.Exists(retval)) return retval;

            int i = 1;

            // The template is cut at the last dot, so "C:\m\a.pst" becomes "C:\m\a{0}.pst" and the
            // loop fills in 1, 2, 3 and so on.
            var pstFileTemplate = retval.Substring(0, retval.LastIndexOf(".")) + "{0}" + extension;
            do
            {
                retval = string.Format(pstFileTemplate, i++);
            } while (File.Exists(retval));
            return retval;
        }

        /// <summary>
        /// An OST backup is named after the store's display name plus .pst in the backup root. Any
        /// other file mirrors its relative location under the right root. A taken name then gets
        /// the same numbered suffix as GetDestinationStorePath. An empty extension still takes the
        /// mirror branch, because Path.GetExtension returns null only for a null path.
        /// </summary>
        private static string GetDestinationStorePathEx(string leftRootPath, string rightRootPath, string srcStorePath)
        {
            var extension = Path.GetExtension(srcStorePath);

            var retval = srcStorePath;

            // change extension ost based in pst
            if (extension != null)
            {
                if (extension.ToLower().Equals(".ost"))
                {
                    extension = ".pst";
                    // An OST backup is named after its store name and placed in the backup root,
                    // given with its trailing separator, as the settings give it.
                    retval = Path.Combine(Path.GetDirectoryName(rightRootPath),
                        FTOutlookProvider.GetPSTDisplayName(srcStorePath) + extension);
                }
                else
                    retval = GetRightStorePath(srcStorePath, leftRootPath, rightRootPath, srcStorePath);
            }

            if (!File.Exists(retval)) return retval;

            int i = 1;

            var pstFileTemplate = retval.Substring(0, retval.LastIndexOf(".")) + "{0}" + extension;
            do
            {
                retval = string.Format(pstFileTemplate, i++);
            } while (File.Exists(retval));
            return retval;
        }

        /// <summary>
        /// Appends matches to storeFiles. For "Ost2" it lists only *.ost in the root folder and
        /// does not recurse; otherwise it lists PST and OST files in every subfolder. One try
        /// covers all patterns of a folder, so a listing error there drops that folder's remaining
        /// patterns. Each subfolder's errors are swallowed separately, so one unreadable folder
        /// doesn't stop its siblings.
        /// </summary>
        private void GetFiles(string rootPath, ICollection<string> ignoredFolders)
        {
            string[] patterns;

            if (productShortname == "Ost2")
                patterns = new[]
                               {
                                   "*.ost"
                               };
            else
                patterns = new[]
                               {
                                   "*.pst", "*.ost",
                               };
            try
            {
                // A relative root is cut to its directory part before listing, so "data\\stores"
                // is scanned as "data".
                if (!Path.IsPathRooted(rootPath))
                    rootPath = Path.GetDirectoryName(rootPath);
                try
                {
                    foreach (var currentpattern in patterns)
                        foreach (var filename in Directory.GetFiles(rootPath, currentpattern))
                        {
                            storeFiles.Add(filename);
                        }
                }
                catch (Exception)
                {

                }

                if (productShortname != "Ost2")
                {
                    foreach (var folder in Directory.GetDirectories(rootPath))
                    {
                        try
                        {
                            // Ignored folders are matched exactly against the full paths that
                            // Directory.GetDirectories returns, and a match drops the folder's
                            // whole subtree.
                            if (ignoredFolders.Contains(folder)) continue;
                            GetFiles(folder, ignoredFolders);
                        }
                        catch (Exception)
                        {

                        }
                    }
                }
            }
            catch (Exception)
            {

            }
        }

        /// <summary>
        /// Swaps every occurrence of the left root for the right root, keeps the directory and
        /// appends the file name of pstNameOrPath. Example: with roots C:\Mail\ and D:\Bk\,
        /// C:\Mail\y\a.pst maps to D:\Bk\y\a.pst. string.Replace compares ordinally, so a root that
        /// differs in letter case is not replaced.
        /// </summary>
        private static string GetRightStorePath(string leftStorePath, string leftRootPath, string rightRootPath,
                                                string pstNameOrPath)
        {
            pstNameOrPath = Path.GetFileName(pstNameOrPath);
            leftStorePath = leftStorePath.Replace(leftRootPath, rightRootPath);
            leftStorePath = Path.GetDirectoryName(leftStorePath);
            return Path.Combine(leftStorePath, pstNameOrPath);
        }


        /// <summary>
        /// Reverse of the mapping above, using the same ordinal replacement of every occurrence.
        /// </summary>
        public string GetLeftStorePath(string rightStorePath, string leftRootPath, string rightRootPath)
        {
            return rightStorePath.Replace(rightRootPath, leftRootPath);
        }

        /// <summary>
        /// Returns false both when the file is missing and when deleting it throws.
        /// </summary>
        private static bool RemoveStore(string path)
        {
            bool result;
            if (File.Exists(path))
            {
                try
                {
                    File.Delete(path);
                    result = true;
                }
                catch
                {
                    result = false;
                }
            }
            else
            {
                return false;
            }
            return result;
        }

        private static bool StoreExists(string path)
        {
            return File.Exists(path);
        }

        /// <summary>
        /// Walks the database map from source GUID to backup GUID. For each pair whose recorded
        /// source path is non-empty but no longer exists on disk, the backup is deleted and the
        /// database records for both GUIDs are removed. Pairs with no recorded source path are left
        /// alone. An exception in one pair is logged and the loop goes on.
        /// </summary>
        public void SyncDeletedStores()
        {
            try
            {
                Dictionary<Guid, Guid> listOfStores = FTDbProvider.GetStoreIDList();
                int failedcount = 0;
                int deletedcount = 0;

                foreach (var pair in listOfStores)
                {
                    try
                    {
                        var sourcepath = FTDbProvider.GetStorePath(pair.Key);
                        var destinationpath = FTDbProvider.GetStorePath(pair.Value);
                        if (!string.IsNullOrEmpty(sourcepath))
                        {
                            if (!StoreExists(sourcepath))
                            {
                                if (RemoveStore(destinationpath) == false)
                                {
                                    //failed to remove destination store
                                    failedcount++;
                                }
                                else
                                {
                                    SyncErrors.DeletedFiles++;
                                    deletedcount++;
                                }
                                // The records are removed even when deleting the backup failed, so
                                // a later run has no pairing left to retry.
                                FTDbProvider.RemoveStoresMetadata(pair.Key, pair.Value);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        FTLog.Error(ex.Message);
                    }
                }
                if (deletedcount > 0)
                {
                    FTLog.Information(string.Format(LogTexts.Errors_StoreHlp10, deletedcount));
                }
                if (failedcount > 0)
                {
                    FTLog.Information(string.Format(LogTexts.Errors_StoreHlp11, failedcount));
                }
            }
            catch (Exception ex)
            {
                FTLog.Error(ex.Message);
            }
        }

        private static void StoreMetaUtilsGuidChanged(object sender, MetaDataEventArgs e)
        {
        }

        #endregion

        /// <summary>
        /// Plain holder for a store's entry ID, name, path and an Exchange flag.
        /// </summary>
        public struct PstStore
        {
            public string EntryID;
            public string Name;
            public string Path;
            public bool IsExchange;
        }

        /// <summary>
        /// Only the scan list is cleared. Sessions and stores handed out inside FTSyncBEStore
        /// objects are not touched here.
        /// </summary>
        public void Dispose()
        {
            try
            {
                if (storeFiles != null)
                    storeFiles.Clear();
            }
            finally
            {
                storeFiles = null;
            }
        }
    }
}
