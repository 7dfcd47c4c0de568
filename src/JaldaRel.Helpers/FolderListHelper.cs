/*
 * Builds and saves a per-profile, per-store filter that records which mail folders to leave out.
 * Initialize must run first. It opens the store, loads the saved filter or builds a default one,
 * walks the folder tree depth-first into collectedEntryIds, and preselects every folder not
 * ignored in a Redemption folder dialog. DisplayFolderList or ShowPickFolder then fill
 * selectedEntryIds. SaveIgnoredFolderList turns that selection back into ignored paths, and
 * SaveKnownFolders records it in the database. Dispose releases the COM objects kept between these
 * calls.
 */
namespace JaldaRel.Helpers
{
    using JaldaRel.Database;
    using JaldaRel.FileSystem;
    using JaldaRel.Log;
    using FolderFiltering;
    using FolderFiltering.PickFolder;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Drawing;
    using System.Drawing.Imaging;
    using System.Linq;
    using System.Runtime.InteropServices;
    using System.Windows.Forms;
    using System.Windows.Interop;

    public class FolderListHelper : IDisposable
    {
        private readonly FolderFilterManager filterManager;
        private readonly List<string> skipFolders;
        private readonly string profileName;
        private readonly bool savePassword;
        private readonly bool skipPassworded;
        private readonly string storePath;
        /// <summary>
        /// Set when Initialize gets no store, so DisplayFolderList returns Cancel without touching
        /// the dialog.
        /// </summary>
        private bool noStoreLoaded;
        /// <summary>
        /// Entry IDs of every folder under the root, parents before their children, filled once by
        /// Initialize and reused when saving.
        /// </summary>
        private List<string> collectedEntryIds;
        /// <summary>
        /// Starts empty, so the save methods can read Count even when no dialog ran. Dialog results
        /// are appended to it or replace it.
        /// </summary>
        private List<string> selectedEntryIds = new List<string>();
        private Redemption.RDOSelectFoldersDialog foldersDialog;
        /// <summary>
        /// Folders the filter leaves out, addressed by path without the root. An entry with Root
        /// set stands for the root folder itself.
        /// </summary>
        private List<Folder> ignoredFolders;
        /// <summary>
        /// True when the ignore list came from skipFolders and not from a saved filter.
        /// SaveIgnoredFolderList then writes only if the result differs from that default.
        /// </summary>
        private bool isDefaultFilter;
        private Redemption.RDOFolder rootFolder;
        private Redemption.RDOSession session;
        private Redemption.RDOStore store;
        private StoreInfo storeInfo;
        public delegate void BeforeDisplayHandler(object sender, CancelEventArgs e);

        public FolderListHelper(List<string> skipFolders, string storePath, string profileName, bool savePassword,
            bool skipPassworded)
        {
            filterManager = new FolderFilterManager(PathHelper.GetSettingsFolder());
            this.skipFolders = skipFolders;
            this.storePath = storePath;
            this.profileName = profileName;
            this.savePassword = savePassword;
            this.skipPassworded = skipPassworded;
        }

        public bool RemovePst { get; private set; }
        public bool BackupNewFolders { get; set; }

        /// <summary>
        /// Fully releases the COM objects kept since Initialize. Each may be null if Initialize
        /// stopped early or failed.
        /// </summary>
        public void Dispose()
        {
            ReleaseComObject(foldersDialog);
            ReleaseComObject(rootFolder);
            ReleaseComObject(store);
            ReleaseComObject(session);
        }

        public event BeforeDisplayHandler BeforeDisplay;

        /// <summary>
        /// Shows the WPF picker instead of the Redemption dialog. It needs Initialize to have
        /// loaded the store, because it reads store.EntryID. Its result replaces selectedEntryIds
        /// instead of being appended. On any exception it logs and returns false.
        /// </summary>
        public bool? ShowPickFolder(string storePath, List<string> ignoredFolders, Form ownerForm, Icon icon, bool backupNewFolders)
        {
            bool? dialogResult = false;
            try
            {
                var imgSrc = FolderFiltering.PickFolder.IconProvider.ImageSourceForBitmap(icon.ToBitmap());
                var window = new FilterWindow(store.EntryID, storePath, ignoredFolders, GetTextProvider(), backupNewFolders) { Icon = imgSrc };
                // Setting the WinForms form's handle as owner keeps the modal WPF window above
                // that form.
                var wih = new WindowInteropHelper(window) { Owner = ownerForm.Handle };
                dialogResult = window.ShowDialog();
                selectedEntryIds = window.FilterResults();
                this.BackupNewFolders = window.BackupNewFolders;
            }
            catch (Exception ex)
            {
                FTLog.Error(ex);
            }
            return dialogResult;
        }

        /// <summary>
        /// Must run before the display and save methods, which rely on store, rootFolder,
        /// collectedEntryIds and foldersDialog. Any exception is logged and leaves the remaining
        /// fields unset. Only the top-level folders collection is released here. rootFolder is kept
        /// because SaveIgnoredFolderList compares against its entry ID.
        /// </summary>
        public void Initialize(string storeEntryId)
        {
            Redemption.RDOFolders folders = null;
            try
            {
                store = FTOutlookProvider.GetStore(ref session, storePath, savePassword, skipPassworded, false);
                if (store == null)
                {
                    noStoreLoaded = true;
                    return;
                }
                storeInfo = new StoreInfo(store);
                // A saved filter for this profile and store path takes precedence over the default
                // built from skipFolders.
                if (filterManager.Filters.Contains(profileName) && filterManager.Filters[profileName][storePath] != null)
                {
                    this.ignoredFolders = filterManager.Filters[profileName][storePath].Folders;
                }
                else
                {
                    ignoredFolders = FTOutlookProvider.GetIgnoredFolders(skipFolders, store);
                    isDefaultFilter = true;
                }
                rootFolder = store.IPMRootFolder;
                folders = rootFolder.Folders;
                // Walks the whole tree once, so later steps can compare against every folder ID
                // without reopening the store.
                collectedEntryIds = CollectEntryIds(folders.MAPITable);
                // Must come after CollectEntryIds, because it also reads collectedEntryIds to find
                // folders the database doesn't know.
                var ignoredEntryIds = CollectIgnoredEntryIds();
                foldersDialog = session.GetSelectFoldersDialog();
                foldersDialog.ParentWindow = 1;
                foldersDialog.AllowMultipleSelection = true;
                foldersDialog.AllowSizing = true;
                foldersDialog.CancelCaption = Texts.FormOutlookFolderList.ButtonCancelText;
                foldersDialog.OkCaption = Texts.FormOutlookFolderList.ButtonOKText;
                foldersDialog.Caption = Texts.FormOutlookFolderList.MeText;
                foldersDialog.LabelCaption = Texts.FormOutlookFolderList.MeText;
                foldersDialog.ShowNewButton = false;
                // Renames the root folder object to the store's name before it becomes the
                // dialog's selected folder.
                rootFolder.Name = store.Name;
                foldersDialog.SelectedFolder = rootFolder;
                foldersDialog.CloseOnDoubleClick = false;
                foldersDialog.MinWidth = 400;
                foldersDialog.MinHeight = 350;
                foldersDialog.Height = 350;
                foldersDialog.Width = 400;
                // The root is preselected unless the ignore list holds a Root entry.
                if (ignoredFolders.All(x => !x.Root))
                {
                    foldersDialog.SelectedEntryIds.Add(rootFolder.EntryID);
                }
                // Every collected folder starts checked except the ignored ones. For example, with
                // collected A, B, C and ignored B, the dialog opens with the root, A and C
                // checked.
                foreach (var entryId in collectedEntryIds)
                {
                    if (!ignoredEntryIds.Contains(entryId))
                    {
                        foldersDialog.SelectedEntryIds.Add(entryId);
                    }
                }
                foldersDialog.ShowPublicFolders = false;
                foldersDialog.ShowParentFolders = false;
            }
            catch (Exception ex)
            {
                FTLog.Error("Failed to initialize FolderListHelper.", ex);
            }
            finally
            {
                ReleaseComObject(folders);
            }
        }

        /// <summary>
        /// Returns Cancel when no store loaded, when a BeforeDisplay handler cancels, when the user
        /// cancels, or on an exception. On OK the checked IDs are appended to selectedEntryIds
        /// without clearing it first.
        /// </summary>
        public DialogResult DisplayFolderList()
        {
            try
            {
                if (noStoreLoaded)
                {
                    return DialogResult.Cancel;
                }

                // Each subscriber gets the same CancelEventArgs, so any handler that sets Cancel
                // stops the dialog.
                if (BeforeDisplay != null)
                {
                    var args = new CancelEventArgs();
                    BeforeDisplay(this, args);
                    if (args.Cancel)
                    {
                        return DialogResult.Cancel;
                    }
                }

                var result = foldersDialog.Display();
                if (result)
                {
                    foreach (string folderId in foldersDialog.SelectedEntryIds)
                    {
                        if (selectedEntryIds == null)
                        {
                            selectedEntryIds = new List<string>();
                        }
                        selectedEntryIds.Add(folderId);
                    }
                    return DialogResult.OK;
                }
                return DialogResult.Cancel;
            }
            catch (Exception ex)
            {
                FTLog.Error(ex);
                return DialogResult.Cancel;
            }
        }

        /// <summary>
        /// Calls Marshal.ReleaseComObject until the runtime wrapper's reference count reaches zero,
        /// so one call fully detaches the object however many times it was obtained.
        /// </summary>
        private static void ReleaseComObject(object obj)
        {
            if (obj != null)
            {
                do { } while (Marshal.ReleaseComObject(obj) > 0);
            }
        }

        /// <summary>
        /// Stores the ignored folders, meaning the collected folders that are not selected. With an
        /// empty selection, it deletes this store's filter, as long as the profile has filters, and
        /// sets RemovePst. Otherwise, for collected A and B with the root and A selected: the root
        /// marker is removed, A's path is removed, and B's path is added as ignored.
        /// </summary>
        public void SaveIgnoredFolderList()
        {
            if (selectedEntryIds.Count == 0)
            {
                if (filterManager.Filters.Contains(profileName))
                {
                    filterManager.DeleteFilter(profileName, storePath);
                    RemovePst = true;
                }
            }
            else
            {
                // The root is tracked by a Root entry with an empty path. A selected root drops
                // that entry, and an unselected root adds it.
                if (selectedEntryIds.IndexOf(rootFolder.EntryID) >= 0)
                {
                    if (filterManager.Filters.Contains(profileName) && filterManager.Filters[profileName].Contains(storePath))
                    {
                        if (filterManager.Filters[profileName][storePath].ContainsRoot())
                        {
                            filterManager.Filters[profileName][storePath].RemoveRoot();
                        }
                    }
                    else
                    {
                        // Every branch that finds no filter for this store creates the profile
                        // entry if needed and then the store entry. This way the per-folder steps
                        // that follow always have a filter to update.
                        if (!filterManager.Filters.Contains(profileName))
                        {
                            var profile = new ProfileFilters { Name = profileName };
                            filterManager.Filters.ProfileFilters.Add(profile);
                        }
                        var storeFilter = new StoreFilters { StorageID = storePath };
                        filterManager.Filters[profileName].StoreFilters.Add(storeFilter);
                    }
                }
                else
                {
                    if (filterManager.Filters.Contains(profileName) && filterManager.Filters[profileName].Contains(storePath))
                    {
                        if (!filterManager.Filters[profileName][storePath].ContainsRoot())
                        {
                            filterManager.Filters[profileName][storePath].Add("", true);
                        }
                    }
                    else
                    {
                        if (!filterManager.Filters.Contains(profileName))
                        {
                            var profile = new ProfileFilters { Name = profileName };
                            filterManager.Filters.ProfileFilters.Add(profile);
                        }
                        var storeFilter = new StoreFilters { StorageID = storePath };
                        storeFilter.Folders.Add(new Folder("", true));
                        filterManager.Filters[profileName].StoreFilters.Add(storeFilter);
                    }
                }
                // Each folder is handled on its own. A folder that cannot be opened or resolved is
                // logged and skipped, and the rest are still saved.
                foreach (var entryId in collectedEntryIds)
                {
                    Redemption.RDOFolder folder = null;
                    try
                    {
                        folder = store.GetFolderFromID(entryId);
                        // Paths are stored relative to the root, so they match the values
                        // CollectIgnoredEntryIds later appends to the root's path.
                        var folderPath = FTOutlookProvider.GetFolderPathNoRoot(folder);
                        if (selectedEntryIds.IndexOf(entryId) >= 0)
                        {
                            if (filterManager.Filters.Contains(profileName) && filterManager.Filters[profileName].Contains(storePath))
                            {
                                if (filterManager.Filters[profileName][storePath].Contains(folderPath))
                                {
                                    filterManager.Filters[profileName][storePath].Remove(folderPath);
                                }
                            }
                            else
                            {
                                if (!filterManager.Filters.Contains(profileName))
                                {
                                    var profile = new ProfileFilters { Name = profileName };
                                    filterManager.Filters.ProfileFilters.Add(profile);
                                }
                                var storeFilter = new StoreFilters { StorageID = storePath };
                                filterManager.Filters[profileName].StoreFilters.Add(storeFilter);
                            }
                        }
                        else
                        {
                            if (filterManager.Filters.Contains(profileName) && filterManager.Filters[profileName].Contains(storePath))
                            {
                                if (!filterManager.Filters[profileName][storePath].Contains(folderPath))
                                {
                                    filterManager.Filters[profileName][storePath].Add(folderPath, false);
                                }
                            }
                            else
                            {
                                if (!filterManager.Filters.Contains(profileName))
                                {
                                    var profile = new ProfileFilters { Name = profileName };
                                    filterManager.Filters.ProfileFilters.Add(profile);
                                }
                                var storeFilter = new StoreFilters { StorageID = storePath };
                                storeFilter.Folders.Add(new Folder(folderPath, false));
                                filterManager.Filters[profileName].StoreFilters.Add(storeFilter);
                            }
                        }
                    }
                    catch (Exception exception)
                    {
                        FTLog.Error(string.Format("Failed to save folder to folder filters. Folder EntryId: {0}", entryId),
                            exception);
                    }
                    finally
                    {
                        ReleaseComObject(folder);
                    }
                }
            }

            // For a default filter, Save runs only if the folder count differs or some saved path
            // is missing from the default list. If the saved store filter is identical to the
            // default, nothing is written. A filter loaded from settings is always saved.
            if (isDefaultFilter)
            {
                if (filterManager.Filters.Contains(profileName) && filterManager.Filters[profileName].Contains(storePath))
                {
                    if (ignoredFolders.Count == filterManager.Filters[profileName][storePath].Folders.Count)
                    {
                        if (filterManager.Filters[profileName][storePath].Folders.Any(folderFilter => !ignoredFolders.Exists(f => f.value == folderFilter.value)))
                        {
                            filterManager.Save();
                        }
                    }
                    else
                    {
                        filterManager.Save();
                    }
                }
            }
            else
            {
                filterManager.Save();
            }
        }

        /// <summary>
        /// Writes selected IDs under the store's entry ID. With no selection nothing is written,
        /// and any failure is only logged.
        /// </summary>
        public void SaveKnownFolders(bool isGeneralIgnore)
        {
            try
            {
                if (selectedEntryIds.Count > 0)
                {
                    FTDbProvider.SetKnownFolders(selectedEntryIds, store.EntryID, isGeneralIgnore);
                }
            }
            catch (Exception ex)
            {
                FTLog.Error(ex);
            }
        }

        /// <summary>
        /// Resolves each non-root ignored path to an entry ID by joining it to the root folder's
        /// full path. Paths that no longer resolve are logged and skipped. If the database already
        /// knows this store, every collected folder it doesn't record as known is also returned, so
        /// such folders open unchecked.
        /// </summary>
        public List<string> CollectIgnoredEntryIds()
        {
            var entryIds = new List<string>();
            foreach (var folderPath in ignoredFolders)
            {
                if (folderPath.Root)
                    continue;

                Redemption.RDOFolder folder = null;
                try
                {
                    folder = session.GetFolderFromPath(FTOutlookProvider.GetFolderPath(rootFolder) + "\\" + folderPath.value);
                    entryIds.Add(folder.EntryID);
                }
                catch (Exception ex)
                {
                    FTLog.Error(ex);
                }
                finally
                {
                    ReleaseComObject(folder);
                }
            }

            if (FTDbProvider.IsStoreKnown(store.EntryID, false))
            {
                foreach (var entryId in collectedEntryIds)
                {
                    if (!FTDbProvider.IsFolderKnown(entryId, store.EntryID, false))
                    {
                        entryIds.Add(entryId);
                    }
                }
            }

            return entryIds;
        }

        /// <summary>
        /// Index 4 is PR_ATTR_HIDDEN in the column list set by CollectEntryIds. A row whose value
        /// is not a bool counts as visible.
        /// </summary>
        private bool IsValidFolder(Array row, string folderId)
        {
            var val = row.GetValue(4);
            if (val is bool)
            {
                if ((bool)val) // is hidden
                {
                    return false;
                }
            }
            return true;
        }

        private TextProvider GetTextProvider()
        {
            return new TextProvider
            {
                CancelButtonText = Texts.FormOutlookFolderList.ButtonCancelText,
                ConfirmButtonText = Texts.FormOutlookFolderList.ButtonOKText,
                HelpButtonText = Texts.FormOutlookFolderList.ButtonHelpText,
                OkButtonText = Texts.FormOutlookFolderList.ButtonOKText,
                MainLebel = Texts.FormOutlookFolderList.MeText,
                SelectAll = Texts.FormOutlookFolderList.SelectAll,
                DeselectAll = Texts.FormOutlookFolderList.DeselectAll,
                WebHelp = Texts.FormOutlookFolderList.WebHelp,
                BackupNewFolders = Texts.FormOutlookFolderList.BackupNewFolders
            };
        }

        /// <summary>
        /// Rejects folders flagged hidden and the default folders that StoreInfo found, comparing
        /// entry IDs exactly.
        /// </summary>
        private bool IsValidFolder(Redemption.IRDOFolder folder)
        {
            dynamic hidden = folder[Redemption.MAPITags.PR_ATTR_HIDDEN];
            if (hidden != null && (bool)hidden)
                return false;

            if (storeInfo.IsDefaultFolder(folder))
                return false;

            return true;
        }

        /// <summary>
        /// Depth-first walk that adds each folder's ID before its children's IDs. Hidden folders
        /// are still listed, but their subfolders are not visited. The table passed in is released
        /// here, including the tables of nested calls.
        /// </summary>
        private List<string> CollectEntryIds(Redemption.MAPITable table)
        {
            var entryIds = new List<string>();
            Redemption.MAPITable t = null;
            Redemption.IMAPIUtils utils = null;
            try
            {
                t = table;
                // PR_ENTRYID, PR_LONGTERM_ENTRYID_FROM_TABLE, PR_FOLDER_CHILD_COUNT, PR_SUBFOLDERS, PR_ATTR_HIDDEN
                t.Columns = new uint[]{0x0FFF0102, 0x66700102, 0x66380003, 0x360A000B, 0x10F4000B};
                // GetRow returns null after the last row, which ends the loop.
                t.GoToFirst();
                Array row = (Array)t.GetRow();
                utils = RDOLeader.STATaskSheduler.GetNewMapiUtils;
                while (row != null)
                {
                    // -2147221233 is MAPI_E_NOT_FOUND: no long-term entry id, use the plain entry id
                    var entryId = utils.HrArrayToString(row.GetValue(1).ToString() == "-2147221233"
                            ? row.GetValue(0)
                            : row.GetValue(1));
                    Redemption.RDOFolder folder = null;
                    Redemption.RDOFolders subFolders = null;
                    try
                    {
                        // The ID is added before the subfolder check, so a folder whose children
                        // fail to load is still listed.
                        entryIds.Add(entryId);
                        // Recurses only when the folder is visible and either its child count is
                        // positive or its subfolders flag is true.
                        if (IsValidFolder(row, entryId) && (int.Parse(row.GetValue(2).ToString()) > 0 || bool.Parse(row.GetValue(3).ToString())))
                        {
                            folder = store.GetFolderFromID(entryId);
                            subFolders = folder.Folders;
                            entryIds.AddRange(CollectEntryIds(subFolders.MAPITable));
                        }
                    }
                    catch (Exception ex)
                    {
                        FTLog.Error(ex);
                    }
                    finally
                    {
                        ReleaseComObject(subFolders);
                        ReleaseComObject(folder);
                    }
                    row = (Array)t.GetRow();
                }
            }
            catch (Exception ex)
            {
                FTLog.Error(ex);
            }
            finally
            {
                ReleaseComObject(utils);
                ReleaseComObject(t);
            }
            return entryIds;
        }
    }

    
}
