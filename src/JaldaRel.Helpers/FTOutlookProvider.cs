/*
 * Helpers over Redemption RDO objects that find and create folders by backslash path, restrict
 * folder tables from user filter settings, classify stores as PST, Exchange, IMAP or EAS, open PST
 * files, fingerprint folder contents and choose which folders are worth copying. Folder paths go
 * through PathWithoutTopName before being walked one segment at a time from a store's IPM root.
 * Opening a PST chains several strategies on a session passed by ref, and LogonPSTStoreEx2 and
 * LogonPSTStoreEx3 log that session off and on again, so the caller's session state changes across
 * these calls. Passwords entered in the logon dialog can be kept in the static PasswordList cache,
 * which the logon methods check on later calls before prompting. Some helpers start a session of
 * their own instead of using one from the caller.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.IO;
using System.Runtime.InteropServices;
using JaldaRel.CustomUI;
using JaldaRel.Log;
using JaldaRel.Texts;
using JaldaRel.OutlookFilters;
using Redemption;

using Microsoft.Win32;
using System.Security.Cryptography;
using JaldaRel.FileSystem;
using JaldaRel.PstBackup.Data.CustomExceptions;

namespace JaldaRel.Helpers
{
	[System.CLSCompliant(false)]
	public static partial class FTOutlookProvider
	{
		/// <summary>
		/// Password cache keyed by the exact file path string with the default case-sensitive
		/// comparer, so "C:\a.pst" and "c:\A.pst" are separate entries. AddPassword fills it after
		/// a dialog logon with the save box checked, and GetPassword reads it before the dialog is
		/// shown. It lasts for the life of the process and is shared by every caller of this static
		/// class.
		/// </summary>
		private static readonly Dictionary<string, string> PasswordList = new Dictionary<string, string>();

		/// <summary>
		/// Number of names CreateFolder tries for each path segment: the bare name on attempt 0,
		/// then the name with suffixes 1 to 29, e.g. "Archive", "Archive1" and so on up to
		/// "Archive29".
		/// </summary>
		private const int FolderNameCounter = 30;

        /// <summary>
        /// Value bundle returned by GetStoreInfo. It holds only strings, a kind and a flag, so it
        /// stays usable after the COM store and any temporary session have been released.
        /// </summary>
        public struct FTStoreInfo
        {
            public string Name { get; set; }
            public string EntryID { get; set; }
            public string StorePath { get; set; }
            public FTStoreKind StoreKind { get; set; }
            /// <summary>
            /// True when GetStoreInfo could not read the store and the resulting exception was
            /// flagged as password protected.
            /// </summary>
            public bool Password { get; set; }
        };

		/// <summary>
		/// Store classification produced by GetStoreInfo from the Redemption store kind: PST files
		/// map to Normal, primary and delegate Exchange mailboxes to Exchange, IMAP and EAS stores
		/// to Imap or Eas, and every other kind to Other.
		/// </summary>
		public enum FTStoreKind
		{
			Normal,
            Exchange,
            Imap,
            Eas,
            Other
		};

        /// <summary>
        /// Walks the path one segment at a time from the store's IPM root, after PathWithoutTopName
        /// has dropped the leading two characters and the top-level name. For
        /// "\\Mailbox\Inbox\Projects" it looks up "Inbox" under the root and then "Projects" under
        /// Inbox. A missing segment, or any exception, returns null.
        /// </summary>
        public static RDOFolder GetFolderFromPath(RDOStore rdoStore, string folderPath)
        {
            try
            {
                folderPath = PathWithoutTopName(folderPath);
                RDOFolder rdoFolder = rdoStore.IPMRootFolder;
                RDOFolder retVal = null;
                
                // Empty entries are dropped, so doubled or trailing backslashes never produce an
                // empty folder name.
                List<string> folders = new List<string>(folderPath.Split(new char[] { '\\' }, StringSplitOptions.RemoveEmptyEntries));

                // Reached when the path held only the top-level name, e.g. "\\Mailbox", which
                // PathWithoutTopName reduces to "".
                if (folders.Count == 0)
                {
                    return rdoFolder;
                }

                foreach (string folder in folders)
                {
                    // Segment names carry %25, %2F and %5C escapes so that a folder name
                    // containing %, / or \ can sit inside a backslash-separated path. They are
                    // turned back into the literal characters before the lookup.
                    string folderName = folder.Replace("%25", "%");
                    folderName = folderName.Replace("%2F", "/");
                    folderName = folderName.Replace("%5C", "\\");
                    retVal = rdoFolder.Folders[folderName];
                    if (retVal == null)
                    {
                        // retVal is null at this point, so breaking out makes the method return
                        // null rather than a partial ancestor.
                        break;
                    }
                    rdoFolder = retVal;
                }
                return retVal;
            }
            catch (Exception e)
            {
                // The error is logged only at debug level; callers see just the null.
                FTLog.Debug("Error retrieving folder from path. " + e, false);
                return null;
            }
        }

		/// <summary>
		/// Makes sure each folder along the path exists in the destination store, creating missing
		/// ones, and returns the deepest folder. Unlike GetFolderFromPath, segment names are used
		/// as given, without %-unescaping. Any exception outside the per-segment creation returns
		/// null.
		/// </summary>
		public static RDOFolder CreateFolder(RDOStore rdoStore, string folderPath, object folderType)
        {
            try 
            {
            	folderPath = PathWithoutTopName(folderPath);
                RDOFolder destinationFolder = rdoStore.IPMRootFolder;
                RDOFolder retVal = null;

				object folderClass = null;

                List<string> folders = new List<string>(folderPath.Split(new char[] { '\\' }, StringSplitOptions.RemoveEmptyEntries));
                for (int i = 0; i < folders.Count; ++i)
                {
                    string folderName = folders[i];

                    if (destinationFolder != null)
                    {
                        retVal = destinationFolder.Folders[folderName];
                    }

					// The folder class carries over between iterations. The first segment sets
					// "IPF.Note" and only the last segment overrides it, so middle segments are
					// created as "IPF.Note". For a one-segment path both conditions hold, and
					// folderType wins because it is assigned second.
					if (i == 0)
						folderClass = "IPF.Note";

					if (i == folders.Count - 1)
						folderClass = folderType;

                    try
                    {
                        // Tries the bare name first and then numbered variants. If the folder
                        // already existed, retVal is set and the first pass breaks without calling
                        // Add. If Add("Archive") throws, for example on a name clash, the next
                        // pass tries "Archive1", and so on up to "Archive29".
                        for (int j = 0; j != FolderNameCounter; ++j)
                        {
                            try
                            {
                                if (j == 0)
                                {
                                    if (retVal == null && destinationFolder != null)
                                    {
                                        retVal = destinationFolder.Folders.Add(folderName, folderClass);
                                    }
                                }
                                else
                                {
                                    if (retVal == null && destinationFolder != null)
                                    {
                                        retVal = destinationFolder.Folders.Add(folderName + j, folderClass);
                                    }
                                }
                                break;
                            }
                            catch { /*skipping every exception*/ }
                        }
                    }
                    catch{/*Silent catch all*/}
                    // If every attempt failed, retVal is null, so destinationFolder becomes null.
                    // Later segments then skip both lookup and creation, and the method returns
                    // null.
                    destinationFolder = retVal;
                    
                }
                
                return retVal;
            }
            catch
            {
                return null;
            }
        }

		/// <summary>
		/// Same walk as the three-argument overload, with two differences. Names are %-unescaped as
		/// in GetFolderFromPath. The class of each non-final level, including the first, is taken
		/// from the matching folder of sourceStore through GetRdoFolderTypeFromItemType. The last
		/// level gets folderType.
		/// </summary>
		public static RDOFolder CreateFolder(RDOStore rdoStore, RDOStore sourceStore, string folderPath, object folderType)
        {
            try 
            {
            	folderPath = PathWithoutTopName(folderPath);
                RDOFolder destinationFolder = rdoStore.IPMRootFolder;
                RDOFolder retVal = null;
            	// The source walk runs in step with the destination walk. Once the source lacks a
            	// segment, sourceFolder becomes null and all deeper middle levels fall back to
            	// "IPF.Note".
            	RDOFolder sourceFolder = sourceStore.IPMRootFolder;
            	RDOFolder sourceSubfolder = null;

                List<string> folders = new List<string>(folderPath.Split(new char[] { '\\' }, StringSplitOptions.RemoveEmptyEntries));
                for (int i = 0; i < folders.Count; ++i)
                {
                    string folderName = folders[i];
                    folderName = folderName.Replace("%25","%");
                    folderName = folderName.Replace("%2F","/");
                    folderName = folderName.Replace("%5C","\\");
                    
                    if (destinationFolder != null)
                    {
                        retVal = destinationFolder.Folders[folderName];
                    }

                    if (sourceFolder != null)
                    {
                        sourceSubfolder = sourceFolder.Folders[folderName];
                    }

                    object currentFolderType = null;
                    if (i == folders.Count - 1)
                    {
                        currentFolderType = folderType;
                    }
                    else
                    {
                        // Example: if the source folder's DefaultMessageClass is
                        // "IPM.Appointment", the new middle folder becomes "IPF.Appointment". With
                        // no matching source folder it is "IPF.Note".
                        currentFolderType = sourceSubfolder != null ? GetRdoFolderTypeFromItemType(sourceSubfolder.DefaultMessageClass) : "IPF.Note";
                    }

                    try
                    {
                        for (int j = 0; j != FolderNameCounter; ++j)
                        {
                            try
                            {
                                if (j == 0)
                                {
                                    if (retVal == null && destinationFolder != null)
                                    {
                                        retVal = destinationFolder.Folders.Add(folderName, currentFolderType);
                                    }
                                }
                                else
                                {
                                    if (retVal == null && destinationFolder != null)
                                    {
                                        retVal = destinationFolder.Folders.Add(folderName + j, currentFolderType);
                                    }
                                }

                                break;
                            }
                            catch (UnauthorizedAccessException)
                            {
                                break;
                            }
                            catch { /*skipping every exception*/ }
                        }
                    }
                    catch{/*Silent catch all*/}

                    destinationFolder = retVal;
                    sourceFolder = sourceSubfolder;
                }
                return retVal;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Rebuilds the restriction on tableFilter from filterSettings so the table shows only
        /// items that pass every enabled exclusion. The settings object must match the folder's
        /// default item type, such as an FTMailsFilter for a mail folder or an FTTasksFilter for
        /// tasks. A mismatch, a null filter or any other item type adds nothing. Each enabled
        /// option becomes one child of a top-level AND. Errors are logged, not thrown.
        /// </summary>
        public static void ApplyFilter(TableFilter tableFilter, IRDOFolder folder, object filterSettings)
        {
            // The COM wrappers are declared outside the try so the release calls at the end reach
            // them whether or not an exception was thrown.
            TableFilter table = null;
            IRestrictionProperty restrictionProperty0 = null;
            IRestrictionAnd restrictionAnd0 = null;
            IRestrictionNot restrictionNot1 = null;
            IRestrictionContent restrictionContent2 = null;
            bool wasFiltered = false;

            try
            {
                if (filterSettings == null)
                {
                    return;
                }
                // The folder's item type picks which settings class is expected. Folders of other
                // item types, such as notes, match no case and get no restriction.
                rdoItemType itemType = (rdoItemType)folder.DefaultItemType;

                table = tableFilter;
                // Clearing first drops any restriction left from an earlier call before the new
                // AND tree is built.
                table.Clear();

                // The top-level node is an AND, so an item stays visible only when it passes every
                // child added below.
                restrictionAnd0 = table.SetKind(RestrictionKind.RES_AND) as IRestrictionAnd;
                if (restrictionAnd0 == null)
                {
                    return;
                }

                switch (itemType)
                {
                    case rdoItemType.olAppointmentItem:

                        FTAppointmentsFilter appointmentsFilter = filterSettings as FTAppointmentsFilter;

                        if (appointmentsFilter != null)
                        {
                            //Exclude private appointments
                            if (appointmentsFilter.ExcludePrivate)
                            {
                                // A not-equal test on the property: items whose value is 2 fail
                                // the AND and are hidden.
                                restrictionProperty0 = restrictionAnd0.Add(RestrictionKind.RES_PROPERTY) as IRestrictionProperty;
                                if (restrictionProperty0 != null)
                                {
                                    restrictionProperty0.relop = PropsRelop.RELOP_NE;
                                    restrictionProperty0.ulPropTag = 0x00360003;
                                    restrictionProperty0.lpProp = 2;
                                }
                                restrictionProperty0 = null;
                                wasFiltered = true;
                            }

                            //Exclude old items
                            if (appointmentsFilter.ExcludeOldItems)
                            {
                                restrictionProperty0 = restrictionAnd0.Add(RestrictionKind.RES_PROPERTY) as IRestrictionProperty;
                                if (restrictionProperty0 != null)
                                {
                                    restrictionProperty0.relop = PropsRelop.RELOP_GE;
                                    // The tag of the named property is resolved for this folder by
                                    // GetProperty. The greater-or-equal test keeps items dated on
                                    // or after now minus the configured months, so with a count of
                                    // 6, anything older than six months back is excluded.
                                    restrictionProperty0.ulPropTag = GetProperty(folder, "{00062002-0000-0000-C000-000000000046}", 0x8236, 0x0040);//Appointment End Date
                                    // AddMonths with the negated count moves the cut-off back. A
                                    // count of 0 puts the cut-off at the current moment.
                                    restrictionProperty0.lpProp = DateTime.Now.AddMonths(-appointmentsFilter.ExcludedOldItemsMonthsCount);
                                }
                                wasFiltered = true;
                            }

                            //Exclude categories
                            if (appointmentsFilter.ExcludeCategories && appointmentsFilter.ExcludedCategories.Count > 0)
                            {
                                // Each category adds its own NOT(content) child, so an item is
                                // hidden if its categories property matches any listed category,
                                // compared without regard to case.
                                foreach (string item in appointmentsFilter.ExcludedCategories)
                                {
                                    restrictionNot1 = restrictionAnd0.Add(RestrictionKind.RES_NOT) as IRestrictionNot;
                                    if (restrictionNot1 == null)
                                    {
                                        return;
                                    }
                                    restrictionContent2 = restrictionNot1.SetKind(RestrictionKind.RES_CONTENT) as IRestrictionContent;
                                    if (restrictionContent2 != null)
                                    {
                                        restrictionContent2.ulFuzzyLevel = ContentFuzzyLevel.FL_IGNORECASE;
                                        restrictionContent2.ulPropTag = GetProperty(folder, "{00020329-0000-0000-C000-000000000046}", "Keywords", 0x101E);//SharedCategories
                                        restrictionContent2.lpProp = item;
                                    }
                                    restrictionNot1 = null;
                                    restrictionContent2 = null;
                                }
                                wasFiltered = true;
                            }
                        }
                        break;

                    case rdoItemType.olContactItem:

                        FTContactsFilter contactsFilter = filterSettings as FTContactsFilter;

                        if (contactsFilter != null)
                        {
                            //Exclude private contacts
                            if (contactsFilter.ExcludePrivate)
                            {
                                restrictionProperty0 = restrictionAnd0.Add(RestrictionKind.RES_PROPERTY) as IRestrictionProperty;
                                if (restrictionProperty0 != null)
                                {
                                    restrictionProperty0.relop = PropsRelop.RELOP_NE;
                                    restrictionProperty0.ulPropTag = 0x00360003;
                                    restrictionProperty0.lpProp = 2;
                                }
                                restrictionProperty0 = null;
                                wasFiltered = true;
                            }

                            //Exclude categories
                            if (contactsFilter.ExcludeCategories && contactsFilter.ExcludedCategories.Count > 0)
                            {
                                foreach (string item in contactsFilter.ExcludedCategories)
                                {
                                    restrictionNot1 = restrictionAnd0.Add(RestrictionKind.RES_NOT) as IRestrictionNot;
                                    if (restrictionNot1 == null)
                                    {
                                        return;
                                    }
                                    restrictionContent2 = restrictionNot1.SetKind(RestrictionKind.RES_CONTENT) as IRestrictionContent;
                                    if (restrictionContent2 != null)
                                    {
                                        restrictionContent2.ulFuzzyLevel = ContentFuzzyLevel.FL_IGNORECASE;
                                        restrictionContent2.ulPropTag = GetProperty(folder, "{00020329-0000-0000-C000-000000000046}", "Keywords", 0x101E);//SharedCategories
                                        restrictionContent2.lpProp = item;
                                    }
                                    restrictionNot1 = null;
                                    restrictionContent2 = null;
                                }
                                wasFiltered = true;
                            }
                        }
                        break;

                    case rdoItemType.olJournalItem:

                        FTJournalFilter journalFilter = filterSettings as FTJournalFilter;

                        if (journalFilter != null)
                        {
                            //Exclude private journal items
                            if (journalFilter.ExcludePrivate)
                            {
                                restrictionProperty0 = restrictionAnd0.Add(RestrictionKind.RES_PROPERTY) as IRestrictionProperty;
                                if (restrictionProperty0 != null)
                                {
                                    restrictionProperty0.relop = PropsRelop.RELOP_NE;
                                    restrictionProperty0.ulPropTag = 0x00360003;
                                    restrictionProperty0.lpProp = 2;
                                }
                                restrictionProperty0 = null;
                                wasFiltered = true;
                            }

                            //Exclude old items
                            if (journalFilter.ExcludeOldItems)
                            {
                                restrictionProperty0 = restrictionAnd0.Add(RestrictionKind.RES_PROPERTY) as IRestrictionProperty;
                                if (restrictionProperty0 != null)
                                {
                                    restrictionProperty0.relop = PropsRelop.RELOP_GE;
                                    restrictionProperty0.ulPropTag = GetProperty(folder, "{0006200A-0000-0000-C000-000000000046}", 0x8706, 0x0040);//Journal Start
                                    restrictionProperty0.lpProp = DateTime.Now.AddMonths(-journalFilter.ExcludedOldItemsMonthsCount);
                                }
                                wasFiltered = true;
                            }

                            //Exclude categories
                            if (journalFilter.ExcludeCategories && journalFilter.ExcludedCategories.Count > 0)
                            {
                                foreach (string item in journalFilter.ExcludedCategories)
                                {
                                    restrictionNot1 = restrictionAnd0.Add(RestrictionKind.RES_NOT) as IRestrictionNot;
                                    if (restrictionNot1 == null)
                                    {
                                        return;
                                    }
                                    restrictionContent2 = restrictionNot1.SetKind(RestrictionKind.RES_CONTENT) as IRestrictionContent;
                                    if (restrictionContent2 != null)
                                    {
                                        restrictionContent2.ulFuzzyLevel = ContentFuzzyLevel.FL_IGNORECASE;
                                        restrictionContent2.ulPropTag = GetProperty(folder, "{00020329-0000-0000-C000-000000000046}", "Keywords", 0x101E);//SharedCategories
                                        restrictionContent2.lpProp = item;
                                    }
                                    restrictionNot1 = null;
                                    restrictionContent2 = null;
                                }
                                wasFiltered = true;
                            }
                        }
                        break;

                    case rdoItemType.olMailItem:

                        FTMailsFilter mailsFilter = filterSettings as FTMailsFilter;

                        if (mailsFilter != null)
                        {
                            //Exclude private mails
                            if (mailsFilter.ExcludePrivate)
                            {
                                restrictionProperty0 = restrictionAnd0.Add(RestrictionKind.RES_PROPERTY) as IRestrictionProperty;
                                if (restrictionProperty0 != null)
                                {
                                    restrictionProperty0.relop = PropsRelop.RELOP_NE;
                                    restrictionProperty0.ulPropTag = 0x00360003;
                                    restrictionProperty0.lpProp = 2;
                                }
                                restrictionProperty0 = null;
                                wasFiltered = true;
                            }

                            //Exclude old items
                            if (mailsFilter.ExcludeOldItems)
                            {
                                restrictionProperty0 = restrictionAnd0.Add(RestrictionKind.RES_PROPERTY) as IRestrictionProperty;
                                if (restrictionProperty0 != null)
                                {
                                    restrictionProperty0.relop = PropsRelop.RELOP_GE;
                                    // Mail age uses a fixed property tag rather than a
                                    // named-property lookup, so no GetProperty call is needed.
                                    restrictionProperty0.ulPropTag = 0x0E060040;//Delivery Date
                                    restrictionProperty0.lpProp = DateTime.Now.AddMonths(-mailsFilter.ExcludedOldItemsMonthsCount);
                                }
                                wasFiltered = true;
                            }

                            //Exclude categories
                            if (mailsFilter.ExcludeCategories && mailsFilter.ExcludedCategories.Count > 0)
                            {
                                foreach (string item in mailsFilter.ExcludedCategories)
                                {
                                    restrictionNot1 = restrictionAnd0.Add(RestrictionKind.RES_NOT) as IRestrictionNot;
                                    if (restrictionNot1 == null)
                                    {
                                        return;
                                    }
                                    restrictionContent2 = restrictionNot1.SetKind(RestrictionKind.RES_CONTENT) as IRestrictionContent;
                                    if (restrictionContent2 != null)
                                    {
                                        restrictionContent2.ulFuzzyLevel = ContentFuzzyLevel.FL_IGNORECASE;
                                        restrictionContent2.ulPropTag = GetProperty(folder, "{00020329-0000-0000-C000-000000000046}", "Keywords", 0x101E);//SharedCategories
                                        restrictionContent2.lpProp = item;
                                    }
                                    restrictionNot1 = null;
                                    restrictionContent2 = null;
                                }
                                wasFiltered = true;
                            }
                        }
                        break;

                    case rdoItemType.olTaskItem:

                        FTTasksFilter tasksFilter = filterSettings as FTTasksFilter;

                        if (tasksFilter != null)
                        {
                            //Exclude completed tasks
                            if (tasksFilter.ExcludeCompleted)
                            {
                                restrictionProperty0 = restrictionAnd0.Add(RestrictionKind.RES_PROPERTY) as IRestrictionProperty;
                                if (restrictionProperty0 != null)
                                {
                                    restrictionProperty0.relop = PropsRelop.RELOP_NE;
                                    // Excludes tasks whose status value equals 2, using the named
                                    // property resolved for this folder.
                                    restrictionProperty0.ulPropTag = GetProperty(folder, "{00062003-0000-0000-C000-000000000046}", 0x8101, 0x0003);//Task Status
                                    restrictionProperty0.lpProp = 2;
                                }
                                restrictionProperty0 = null;
                                wasFiltered = true;
                            }

                            //Exclude old items
                            if (tasksFilter.ExcludeOldItems)
                            {
                                restrictionProperty0 = restrictionAnd0.Add(RestrictionKind.RES_PROPERTY) as IRestrictionProperty;
                                if (restrictionProperty0 != null)
                                {
                                    restrictionProperty0.relop = PropsRelop.RELOP_GE;
                                    // Task age is measured with a fixed tag, unlike appointments
                                    // and journal items, which use named date properties.
                                    restrictionProperty0.ulPropTag = 0x30080040;//Last Modification Time
                                    restrictionProperty0.lpProp = DateTime.Now.AddMonths(-tasksFilter.ExcludedOldItemsMonthsCount);
                                }
                                wasFiltered = true;
                            }

                            //Exclude private tasks
                            if (tasksFilter.ExcludePrivate)
                            {
                                restrictionProperty0 = restrictionAnd0.Add(RestrictionKind.RES_PROPERTY) as IRestrictionProperty;
                                if (restrictionProperty0 != null)
                                {
                                    restrictionProperty0.relop = PropsRelop.RELOP_NE;
                                    restrictionProperty0.ulPropTag = 0x00360003;
                                    restrictionProperty0.lpProp = 2;
                                }
                                restrictionProperty0 = null;
                                wasFiltered = true;
                            }

                            //Exclude categories
                            if (tasksFilter.ExcludeCategories && tasksFilter.ExcludedCategories.Count > 0)
                            {
                                foreach (string item in tasksFilter.ExcludedCategories)
                                {
                                    restrictionNot1 = restrictionAnd0.Add(RestrictionKind.RES_NOT) as IRestrictionNot;
                                    if (restrictionNot1 == null)
                                    {
                                        return;
                                    }
                                    restrictionContent2 = restrictionNot1.SetKind(RestrictionKind.RES_CONTENT) as IRestrictionContent;
                                    if (restrictionContent2 != null)
                                    {
                                        restrictionContent2.ulFuzzyLevel = ContentFuzzyLevel.FL_IGNORECASE;
                                        restrictionContent2.ulPropTag = GetProperty(folder, "{00020329-0000-0000-C000-000000000046}", "Keywords", 0x101E);//SharedCategories
                                        restrictionContent2.lpProp = item;
                                    }
                                    restrictionNot1 = null;
                                    restrictionContent2 = null;
                                }
                                wasFiltered = true;
                            }
                        }
                        break;
                }

                // Restrict is called only when at least one child was added. Otherwise the table
                // stays cleared and unrestricted.
                if (wasFiltered)
                    table.Restrict();
            }
            catch (Exception e)
            {
                FTLog.Error(e.Message);
            }

            // These calls run after both a normal finish and a logged exception.
            FTComObjects.ReleaseComObject(table);
            FTComObjects.ReleaseComObject(restrictionProperty0);
            FTComObjects.ReleaseComObject(restrictionAnd0);
            FTComObjects.ReleaseComObject(restrictionNot1);
            FTComObjects.ReleaseComObject(restrictionContent2);
        }

        /// <summary>
        /// A null store yields null instead of an exception.
        /// </summary>
        public static string GetStoreID(IRDOStore store)
        {
            if (store == null)
            {
                return null;
            }
            return store.EntryID;
		}

		/// <summary>
		/// Opens its own session on the default profile, looks up the entry ID and returns the PST
		/// file path. A store that is not an RDOPstStore, or any failure, yields an empty string.
		/// The session is logged off and released in both cases.
		/// </summary>
		public static string GetStorePathFromID(string entryID)
		{
            string retVal = string.Empty;
            RDOSession session = null;
            try
            {
                session = new RDOSession();
                session.Logon();

                RDOPstStore rdoPstStore = session.GetStoreFromID(entryID) as RDOPstStore;
                if (rdoPstStore != null)
                {
                    retVal = rdoPstStore.PstPath;
                }

                if (session.LoggedOn)
                    session.Logoff();

                FTComObjects.ReleaseComObject(rdoPstStore);
                rdoPstStore = null;

                FTComObjects.ReleaseComObject(session);
                session = null;
            }
            catch (Exception)
            {
                // A failure after Logon still logs the session off and releases it.
                if (session != null && session.LoggedOn)
                    session.Logoff();
                FTComObjects.ReleaseComObject(session);
            }
            return retVal;
		}

        /// <summary>
        /// Combines the property ID that GetIDsFromNames returns for the named property with a type
        /// value in the low bits. For example, an ID of 0x80A10000 ORed with 0x0040 gives the tag
        /// 0x80A10040. The two overloads differ only in whether the property name is numeric or a
        /// string.
        /// </summary>
        private static int GetProperty(IRDOFolder folder, string guid, int propID, int typeID)
        {
            return (folder.GetIDsFromNames(guid, propID) | typeID);
        }

        private static int GetProperty(IRDOFolder folder, string guid, string propID, int typeID)
        {
            return (folder.GetIDsFromNames(guid, propID) | typeID);
        }

		/// <summary>
		/// Strips the store's top-level name from a folder path. With no stringToTrimm, the first
		/// two characters are cut, so "\\Mailbox\Inbox\Sub" becomes "Mailbox\Inbox\Sub". Then
		/// everything up to and including the first backslash goes, giving "Inbox\Sub". When
		/// stringToTrimm is given, each occurrence of it is removed instead of the first two
		/// characters. A path with no backslash left returns "", and an input shorter than two
		/// characters throws.
		/// </summary>
		public static string PathWithoutTopName(string folderPath, string stringToTrimm = "")
		{
            if (!string.IsNullOrEmpty(stringToTrimm))
                folderPath = folderPath.Replace(stringToTrimm, "");
            else
                folderPath = folderPath.Substring(2);
            int idx = folderPath.IndexOf(@"\");
            if (idx >= 0)
            {
                return folderPath.Substring(idx + 1);
            }
            else if (idx != -1)
            {
                return folderPath;
            }
            else
            {
                return "";
            }
		}

        /// <summary>
        /// Maps an item or folder message class to the folder class used when creating folders. The
        /// dot search starts at index 4, past the dot after "IPM" or "IPF". So "IPM.Note.SMIME" is
        /// cut to "IPM.Note" and maps to "IPF.Note", while "IPM.Appointment" has no later dot and
        /// is used whole. Matching ignores case, and unknown classes fall back to "IPF.Note". A
        /// string shorter than four characters makes IndexOf throw.
        /// </summary>
        public static string GetRdoFolderTypeFromItemType(string itemType)
        {
            int index = itemType.IndexOf(".", 4);
            switch ((index > 0 ? itemType.Substring(0, index) : itemType).ToLower())
            {
                case "ipm.appointment":
                case "ipf.appointment":
                    return "IPF.Appointment";
                case "ipm.contact":
                case "ipf.contact":
                    return "IPF.Contact";
                case "ipm.activity":
                case "ipm.journal":
                case "ipf.journal":
                    return "IPF.Journal";
                case "ipm.note":
                case "ipf.note":
                case "ipm.post":
                case "ipf.post":
                    return "IPF.Note";
                case "ipm.stickynote":
                case "ipf.stickynote":
                    return "IPF.StickyNote";
                case "ipm.task":
                case "ipf.task":
                    return "IPF.Task";
                default: return "IPF.Note";
            }
        }

        /// <summary>
        /// Opens its own session on the default profile and reports whether any store is a PST
        /// file. A store whose kind cannot be read counts only if the wrapped exception is flagged
        /// password protected and the store's account exists and is not Exchange. A failed logon
        /// logs the error and returns false.
        /// </summary>
        public static bool GetAnyBackupableStores()
        {
            RDOSession session = new RDOSession();
            RDOStore store = null;
            RDOAccount acct = null;
            bool retVal = false;

            try
            {
                session.Logon();
            }
            catch (Exception e)
            {
                FTLog.Error(e.Message);
                return false;
            }

            // The store collection is indexed from 1. A store that cannot be fetched by index is
            // skipped.
            for (int i = 1; i <= session.Stores.Count; i++)
            {
                try
                {
                    store = session.Stores[i];
                }
                catch (Exception)
                {
                    continue;
                }

                try
                {
                    try
                    {
                        // One PST is enough; the loop stops at the first one found.
                        if (store.StoreKind == TxStoreKind.skPstAnsi || store.StoreKind == TxStoreKind.skPstUnicode)
                        {
                            retVal = true;
                            break;
                        }
                    }
                    catch (Exception e)
                    {
                        // Rewrapping the failure lets the exception's PasswordProtected flag
                        // decide how this store is treated.
                        throw new PSTPasswordProtectedException(e.Message);
                    }
                }
                catch (PSTPasswordProtectedException ptex)
                {
                    if (ptex.PasswordProtected)
                    {
                        try
                        {
                            acct = store.StoreAccount;
                            // Password-protected stores whose account is missing or is Exchange
                            // are not counted, and the scan goes on.
                            if (acct == null || acct.IsExchange)
                                continue;
                            else
                            {
                                retVal = true;
                                break;
                            }
                        }
                        catch (Exception)
                        {
                            continue;
                        }
                    }
                }
            }

            if (session.LoggedOn)
                session.Logoff();

            // Only the last store and account handled in the loop are still referenced here.
            FTComObjects.ReleaseComObject(acct);
            FTComObjects.ReleaseComObject(store);
            FTComObjects.ReleaseComObject(session);

            return retVal;
        }

        /// <summary>
        /// Logs the passed session on if needed and returns true as soon as any account is an
        /// Exchange account. Any failure, including a failed logon, returns false.
        /// </summary>
        public static bool ProfileHasExchange(ref RDOSession rdoSession)
        {
            try
            {
                if (!rdoSession.LoggedOn)
                {
                    rdoSession.Logon();
                }

                // The session is not logged off here, so the caller gets it back logged on.
                foreach (RDOAccount acc in rdoSession.Accounts)
                {
                    if (acc.IsExchange)
                        return true;
                }
            }
            catch (Exception)
            {
            }

            return false;
        }

        /// <summary>
        /// Treats public folders, primary and delegate Exchange mailboxes, EAS and IMAP stores
        /// alike and returns true for them. A null folder, any other kind, or an exception gives
        /// false.
        /// </summary>
        public static bool GetIsExchange(RDOFolder rdoFolderLeft)
        {
            bool retVal = false;
            try
            {
                if (rdoFolderLeft == null)
                    return false;

                TxStoreKind storeType = rdoFolderLeft.Store.StoreKind;

                if (storeType == TxStoreKind.skPublicFolders ||
                    storeType == TxStoreKind.skPrimaryExchangeMailbox ||
                    storeType == TxStoreKind.skDelegateExchangeMailbox ||
                    storeType == TxStoreKind.skEAS ||
                    storeType == TxStoreKind.skIMAP)
                {
                    retVal = true;
                }
            }
            catch (Exception)
            {
            }

            return retVal;
        }

        /// <summary>
        /// Same classification as the folder overload. When reading the store kind throws and the
        /// wrapped exception is flagged password protected, the answer falls back to whether the
        /// store's account exists and is an Exchange account.
        /// </summary>
        public static bool GetIsExchange(ref RDOStore store)
        {
            bool retVal = false;
            try
            {
                try
                {
                    if (store == null)
                        return false;

                    TxStoreKind storeType = store.StoreKind;

                    if (storeType == TxStoreKind.skPublicFolders ||
                        storeType == TxStoreKind.skPrimaryExchangeMailbox ||
                        storeType == TxStoreKind.skDelegateExchangeMailbox ||
                        storeType == TxStoreKind.skEAS ||
                        storeType == TxStoreKind.skIMAP)
                    {
                        retVal = true;
                    }
                }
                catch (Exception e)
                {
                    throw new PSTPasswordProtectedException(e.Message);
                }
            }
            catch (PSTPasswordProtectedException ptex)
            {
                if (ptex.PasswordProtected && store != null)
                {
                    RDOAccount account = store.StoreAccount;
                    retVal = account != null && account.IsExchange;
                }
            }
            return retVal;
        }

        /// <summary>
        /// Decides from a file path. A ".ost" extension, compared case-sensitively, returns true at
        /// once. Otherwise a session on the default profile is scanned for the store whose
        /// unwrapped path matches, and that store is classified; if several match, the last one
        /// decides. Stores that fail to read are skipped, and a failed logon returns false.
        /// </summary>
        public static bool GetIsExchange(string pstStore)
        {
            if (string.Equals(Path.GetExtension(pstStore), ".ost"))
            {
                return true;
            }

            bool retVal = false;

            RDOSession session = new RDOSession();

            try
            {
                session.Logon();
            }
            catch (Exception e)
            {
                FTLog.Error(e.Message);
                return false;
            }

            for (int i = 1; i <= session.Stores.Count; i++)
            {
                try
                {
                    RDOStore store = session.Stores[i];

                    store = GetUnwrappedStore(store);

                    bool pathEquals = false;
                    try
                    {
                        // Both sides are passed through GetFullPath so that relative or
                        // differently written paths to the same file compare equal. Letter case
                        // is ignored, as in PathEquals.
                        pathEquals = (string.Equals(Path.GetFullPath(pstStore), Path.GetFullPath(GetStorePath(store, false)), StringComparison.OrdinalIgnoreCase)); //Deal with long paths
                    }
                    catch (Exception)
                    {
                        continue;
                    }

                    if (pathEquals)
                    {
                        retVal = GetIsExchange(ref store);
                    }
                }
                catch (Exception)
                {
                }
            }

            if (session.LoggedOn)
                session.Logoff();

            FTComObjects.ReleaseComObject(session);

            return retVal;
        }

        /// <summary>
        /// Fingerprints a folder's contents as an MD5 hex string. Rows are read 2000 at a time
        /// until GetRows returns none: 4500 items come back as 2000, 2000 and 500 rows, and the
        /// next empty batch ends the loop. Both column values of each row are appended as text,
        /// then filterHash, so a change in either the items or the filter changes the result. A
        /// table error keeps whatever was collected and still produces a hash.
        /// </summary>
        public static string GetFolderHash(RDOFolder folder, string filterHash)
        {
            MD5 md5 = MD5.Create();
            StringBuilder hashObject = new StringBuilder();

            try 
            {
                MAPITable table = folder.Items.MAPITable;
                // Only two columns are read per row, so the hash tracks those two property values
                // for every item and nothing else. The column list is handed to COM as an object
                // array of property tags.
                ArrayList arrayList = new ArrayList { 0x30080040, 0x0E070003 };
                table.Columns = arrayList.ToArray();
                table.GoToFirst();

				int rowCount;

                do
    			{
					// The result is a nested array in which each row is its own array of column
					// values.
					Array tableRows = (Array)table.GetRows(2000);
					rowCount = (tableRows != null) ? tableRows.GetLength(0) : 0;
    				
					// j counts from 1, but the row is read at j - 1, its zero-based index in the
					// batch array.
					for (int j = 1; j <= rowCount; j++)
					{
						if (tableRows != null)
						{
							Array arrayRow = (Array)tableRows.GetValue(j - 1);
							if (arrayRow != null)
							{
								hashObject.Append(arrayRow.GetValue(0));
								hashObject.Append(arrayRow.GetValue(1));
							}
						}
					}
    			}
                while (rowCount > 0);
            }
            catch (Exception)
            {

            }
			// filterHash is appended after the items, even when the table could not be read at
			// all.
			hashObject.Append(filterHash);

			// The bytes come from Encoding.Default, so the same text can hash differently where
			// that default differs.
			byte[] hash = md5.ComputeHash(Encoding.Default.GetBytes(hashObject.ToString()));
			StringBuilder sb = new StringBuilder();

			for (int x = 0; x < hash.Length - 1; ++x)
			{
				sb.Append(hash[x].ToString("x2"));
			}
			md5.Clear();
			return sb.ToString();
        }

        /// <summary>
        /// If reading Name throws, the store is taken to be a PST and its file name is returned.
        /// For any other store type the cast throws out of this method.
        /// </summary>
        public static string GetStoreName(RDOStore rdoStore)
        {
            try
            {
                return rdoStore.Name;
            }
            catch (Exception)
            {
                return System.IO.Path.GetFileName(((RDOPstStore)rdoStore).PstPath);
            }
        }

        /// <summary>
        /// Returns the unwrapped store from the session's store collection, or the input itself if
        /// unwrapping fails. A null input makes the Session access throw, which is caught, so null
        /// in gives null out. The logon methods can therefore pass a possibly null result straight
        /// through.
        /// </summary>
        public static RDOStore GetUnwrappedStore(RDOStore store)
        {
            RDOStore retVal = null;

            try
            {
                retVal = store.Session.Stores.UnwrapStore(store);
            }
            catch (Exception)
            {
                retVal = store;
            }

            return retVal;
        }

        /// <summary>
        /// Opens a PST file on the passed session, trying up to three strategies before any
        /// password is needed. LogonPSTStoreEx finds it among stores already open, LogonPSTStoreEx2
        /// logs the session on to it directly, and LogonPSTStoreEx3 adds it to a session started on
        /// a temporary PST. Each may set passwordProtected, which stops the chain and moves to the
        /// password phase. Disk-space and destination-unavailable exceptions propagate. Anything
        /// else is logged, and the store found so far, possibly null, is returned.
        /// </summary>
        public static RDOStore LogonPSTStore(ref RDOSession rdoSession, string filePath,
            TxStoreKind storeKind, object DisplayName, ref string password, bool savePassword, bool isSourcePST, bool hasPassword, bool skipPassworded = false)
        {
            RDOStore pstStore = null;
            bool passwordProtected = hasPassword;

            try
            {
                // A caller that already knows the file is password protected skips straight to the
                // password phase.
                if (!passwordProtected)
                {
                    //Metodo 1
                    pstStore = LogonPSTStoreEx(ref rdoSession, filePath, ref passwordProtected, storeKind);
                }

                if (pstStore == null && passwordProtected == false)
                {
                    //Metodo 2
                    pstStore = LogonPSTStoreEx2(ref rdoSession, filePath, storeKind, DisplayName, ref password, ref passwordProtected);
                }

                if (pstStore == null && passwordProtected == false)
                {
                    pstStore = LogonPSTStoreEx3(ref rdoSession, filePath, ref password, ref passwordProtected, storeKind);
                }

                // Password phase: with skipPassworded the method ends here with null. Otherwise a
                // stored password is looked up, first in the in-memory cache and then in
                // FTPasswordProvider, and tried with Ex2 and then Ex3.
                if (pstStore == null && passwordProtected == true)
                {
                    if (skipPassworded)
                    {
                        return null;
                    }
                    // GetPassword returns "" for an unknown path, so the provider is asked next.
                    password = GetPassword(filePath);
                    if (string.IsNullOrEmpty(password))
                    {
                        password = FTPasswordProvider.GetPassword(filePath);
                    }

                    if (!string.IsNullOrEmpty(password))
                    {
                        // The ?? tries Ex3 only when Ex2 returns null. Ex2 may already have reset
                        // passwordProtected by the time Ex3 runs.
                        pstStore = LogonPSTStoreEx2(ref rdoSession, filePath, storeKind, DisplayName, ref password, ref passwordProtected) ??
                                LogonPSTStoreEx3(ref rdoSession, filePath, ref password, ref passwordProtected, storeKind);
                    }

                    if (pstStore == null && passwordProtected == true)
                    {
                        // Dialog loop. OK with an empty password shows the dialog again. A
                        // rejected password clears the box and asks again. Success saves the
                        // password to both caches when the box is checked and returns the
                        // unwrapped store. A failure not flagged as password-related returns null.
                        // Any other dialog result leaves the loop with a null store.
                        FormLogOn frmLogOn = new FormLogOn();
                        frmLogOn.FileName = Path.GetFileName(filePath);
                        frmLogOn.CheckBoxSave.Checked = savePassword;
                        frmLogOn.isSourcePst = isSourcePST;

                        DialogResult result = frmLogOn.ShowDialog();

                        while (result == DialogResult.OK)
                        {
                            if (!string.IsNullOrEmpty(frmLogOn.Password))
                            {
                                password = frmLogOn.Password;

                                pstStore = LogonPSTStoreEx2(ref rdoSession, filePath, storeKind, DisplayName, ref password, ref passwordProtected) ??
                                    LogonPSTStoreEx3(ref rdoSession, filePath, ref password, ref passwordProtected, storeKind);

                                if (pstStore == null && passwordProtected == true)
                                {
                                    frmLogOn.TextBoxPass.Text = "";
                                    result = frmLogOn.ShowDialog();
                                    continue;
                                }
                                else if (pstStore != null)
                                {
                                    //save password and store
                                    if (frmLogOn.CheckBoxSave.Checked)
                                    {
                                        AddPassword(filePath, password);
                                        FTPasswordProvider.AddPassword(filePath, password);
                                    }
                                    frmLogOn.Dispose();
                                    // Returning from inside the loop, after disposing the dialog,
                                    // is the only way the dialog path yields a store.
                                    return GetUnwrappedStore(pstStore);
                                }
                                else
                                {
                                    frmLogOn.Dispose();
                                    return null;
                                }
                            }
                            result = frmLogOn.ShowDialog();
                        }
                        frmLogOn.Dispose();
                    }
                }
            }
            catch (FileSystem.FTDiskSpaceException)
            {
                throw;
            }
            catch (PstBackup.Data.CustomExceptions.DestinationNotAvailableException)
            {
                throw;
            }

            catch (Exception e)
            {
                FTLog.Error(e.Message);
            }

            return GetUnwrappedStore(pstStore);
        }


        /// <summary>
        /// Logs the session off and then calls LogonPstStore on it for filePath. storeKind picks
        /// the ANSI, Unicode or default format, and the password is passed only when one is given.
        /// COM failures naming MAPI_E_FAILONEPROVIDER or MAPI_E_NO_ACCESS become
        /// DestinationNotAvailableException, and MAPI_E_NOT_ENOUGH_DISK becomes
        /// FTDiskSpaceException; these propagate. Other COM and access errors give null with the
        /// flag unchanged. Any other exception is wrapped, and its PasswordProtected flag is copied
        /// to PasswordProtected.
        /// </summary>
        public static RDOStore LogonPSTStoreEx2(ref RDOSession rdoSession, string filePath,
            TxStoreKind storeKind, object DisplayName, ref string password, ref bool PasswordProtected)
        {
            RDOPstStore retVal = null;

            if (rdoSession.LoggedOn)
            {
                rdoSession.Logoff();
            }

            try
            {
                try
                {
                    // With no password, the overload without one is used, so an unprotected file
                    // opens normally.
                    if (string.IsNullOrEmpty(password))
                    {
                        switch (storeKind)
                        {
                            case TxStoreKind.skPstAnsi:
                                retVal = rdoSession.LogonPstStore(filePath, rdoStoreType.olStoreANSI, DisplayName);
                                break;

                            case TxStoreKind.skPstUnicode:
                                retVal = rdoSession.LogonPstStore(filePath, rdoStoreType.olStoreUnicode, DisplayName);
                                break;

                            default:
                                retVal = rdoSession.LogonPstStore(filePath, rdoStoreType.olStoreDefault, DisplayName);
                                break;
                        }
                    }
                    else
                    {
                        switch (storeKind)
                        {
                            case TxStoreKind.skPstAnsi:
                                retVal = rdoSession.LogonPstStore(filePath, rdoStoreType.olStoreANSI, DisplayName, password);
                                break;

                            case TxStoreKind.skPstUnicode:
                                retVal = rdoSession.LogonPstStore(filePath, rdoStoreType.olStoreUnicode, DisplayName, password);
                                break;

                            default:
                                retVal = rdoSession.LogonPstStore(filePath, rdoStoreType.olStoreDefault, DisplayName, password);
                                break;
                        }
                    }
                }
                //XOut trying to open already blocked psts
                catch (System.Runtime.InteropServices.COMException comException)
                {
                    // These checks look for MAPI error names in the exception message text.
                    if (comException.Message.Contains("MAPI_E_FAILONEPROVIDER"))
                    {
                        throw new DestinationNotAvailableException(comException.Message);
                    }
                    else if (comException.Message.Contains("MAPI_E_NOT_ENOUGH_DISK"))
                    {
                        throw new FileSystem.FTDiskSpaceException(LogTexts.Errors_NewItemCopyDiskSpace, comException);
                    }

                }
                // Access denied when logging on a not allowed PST
                catch (UnauthorizedAccessException ex)
                {
                    if (ex.Message.Contains("MAPI_E_NO_ACCESS"))
                    {
                        throw new DestinationNotAvailableException(ex.Message);
                    }
                }
                catch (Exception ex)
                {
                    throw new PSTPasswordProtectedException(ex.Message);
                }
            }
            catch (PSTPasswordProtectedException ptex)
            {
                // Both branches return null; the flag tells the caller whether to move on to the
                // password phase.
                if (ptex.PasswordProtected)
                {
                    PasswordProtected = true;
                    return null;
                }
                else
                {
                    PasswordProtected = false;
                    return null;
                }
            }

            return GetUnwrappedStore((RDOStore)retVal);
        }

        /// <summary>
        /// Logs the session on to the default profile if needed. Returns the first open store whose
        /// path matches filePath under PathEquals, unwrapped, or null. A failure flagged as
        /// password protected sets PasswordProtected; otherwise the flag is left as it was.
        /// </summary>
        public static RDOStore LogonPSTStoreEx(ref RDOSession rdoSession, string filePath, ref bool PasswordProtected, TxStoreKind storeKind)
        {
            RDOStore store = null;
            try
            {
                try
                {
                    if (!rdoSession.LoggedOn)
                    {
                        rdoSession.Logon();
                    }

                    int count = rdoSession.Stores.Count;

                    for (int i = 1; i <= count; i++)
                    {
                        RDOStore currStore = rdoSession.Stores[i];
                        // Stores whose path comes back null or empty are passed over.
                        string currPath = GetStorePath(currStore, false);
                        if (!string.IsNullOrEmpty(currPath) && PathEquals(currPath, filePath))
                        {
                            TxStoreKind storeType = currStore.StoreKind;
                            store = currStore;
                            break;
                        }
                    }
                }
                catch (Exception ex)
                {
                    throw new PSTPasswordProtectedException(ex.Message);
                }
            }
            catch (PSTPasswordProtectedException ptex)
            {
                if (ptex.PasswordProtected)
                {
                    PasswordProtected = true;
                }
            }
            return GetUnwrappedStore(store);
        }

        /// <summary>
        /// Logs the session off and logs it back on with a new ANSI PST in a fresh random folder
        /// under the temp directory. It then adds filePath to that session's store collection, with
        /// the password when one is given. The Unicode format is used only for skPstUnicode; every
        /// other kind goes through the ANSI call. Failures are wrapped, their PasswordProtected
        /// flag is copied to the ref argument, and null is returned.
        /// </summary>
        public static RDOStore LogonPSTStoreEx3(ref RDOSession rdoSession, string filePath, ref string password, ref bool PasswordProtected, TxStoreKind storeKind)
        {
            RDOStore retVal;
            try
            {
                try
                {
                    // A random folder under the temp directory, created here. The PST path below
                    // points inside it.
                    var tmpPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
                    // The folder has to exist before the temporary PST path inside it is used.
                    Directory.CreateDirectory(tmpPath);

                    // Logging out won't 100% release the locked pst, but we have to close the default backup pst
                    // and make sure there are no folder locks
                    if (rdoSession.LoggedOn)
                    {
                        rdoSession.Logoff();
                    }

                    //Use of a temporary pst file, to trick a messaging session
                    var tmpPst = Path.Combine(tmpPath, Path.GetRandomFileName());

                    RDOPstStore pstStore = rdoSession.LogonPstStore(tmpPst, rdoStoreType.olStoreANSI);

                    if (string.IsNullOrEmpty(password))
                    {
                        pstStore = pstStore.Session.Stores.AddPSTStore(filePath);
                    }
                    else
                    {
                        if (storeKind == TxStoreKind.skPstUnicode)
                        {
                            pstStore = pstStore.Session.Stores.AddPstStoreWithPassword(filePath, rdoStoreType.olStoreUnicode, null, password, true);
                        }
                        else
                        {
                            pstStore = pstStore.Session.Stores.AddPstStoreWithPassword(filePath, rdoStoreType.olStoreANSI, null, password, true);
                        }
                    }

                    retVal = pstStore as RDOStore;
                }
                catch (Exception ex)
                {
                    throw new PSTPasswordProtectedException(ex.Message);
                }
            }
            catch (PSTPasswordProtectedException ptex)
            {
                if (ptex.PasswordProtected)
                {
                    PasswordProtected = true;
                    return null;
                }
                else
                {
                    PasswordProtected = false;
                    return null;
                }
            }

            return GetUnwrappedStore(retVal);
        }


        /// <summary>
        /// Adds filePath to a session that must already be logged on. If it is not, null is
        /// returned and passwordProtected is left untouched. Unlike Ex2 and Ex3, this method never
        /// logs the session off or on. Failures are wrapped, and their PasswordProtected flag is
        /// copied to the ref argument.
        /// </summary>
        public static RDOStore LogonPSTStoreEx4(ref RDOSession rdoSession, string filePath, object displayName, ref string password, ref bool passwordProtected, TxStoreKind storeKind)
        {
            RDOStore retVal;

            try
            {
                try
                {
                    if (!rdoSession.LoggedOn)
                        return null;

                    if (string.IsNullOrEmpty(password))
                    {
                        retVal = (RDOStore)rdoSession.Stores.AddPSTStore(filePath);
                    }
                    else
                    {
                        if (storeKind == TxStoreKind.skPstUnicode)
                        {
                            retVal = (RDOStore)rdoSession.Stores.AddPstStoreWithPassword(filePath, rdoStoreType.olStoreUnicode, displayName, password, true);
                        }
                        else
                        {
                            retVal = (RDOStore)rdoSession.Stores.AddPstStoreWithPassword(filePath, rdoStoreType.olStoreANSI, displayName, password, true);
                        }
                    }
                }
                catch (Exception ex)
                {
                    throw new PSTPasswordProtectedException(ex.Message);
                }
            }
            catch (PSTPasswordProtectedException ptex)
            {
                if (ptex.PasswordProtected)
                {
                    passwordProtected = true;
                    return null;
                }
                else
                {
                    passwordProtected = false;
                    return null;
                }
            }

            return GetUnwrappedStore(retVal);
        }

        /// <summary>
        /// Adds a PST to an already logged-on session using only LogonPSTStoreEx4. It follows the
        /// same password sequence as LogonPSTStore: cached password, then FTPasswordProvider, then
        /// the logon dialog. Unlike LogonPSTStore, every exception that reaches this method is
        /// logged and swallowed, and the result so far is returned.
        /// </summary>
        public static RDOStore AddPSTStoreToSession(ref RDOSession rdoSession, string filePath,
            TxStoreKind storeKind, object displayName, ref string password, bool savePassword, bool isSourcePST, bool hasPassword, bool skipPassworded = false)
        {
            RDOStore pstStore = null;
            bool passwordProtected = hasPassword;

            try
            {
                if (!passwordProtected)
                {
                    //Metodo 4
                    pstStore = LogonPSTStoreEx4(ref rdoSession, filePath, displayName, ref password, ref passwordProtected, storeKind);
                }

                if (pstStore == null && passwordProtected == true)
                {
                    if (skipPassworded)
                    {
                        return null;
                    }
                    //Metodo 4
                    password = GetPassword(filePath);
                    if (string.IsNullOrEmpty(password))
                    {
                        password = FTPasswordProvider.GetPassword(filePath);
                    }

                    if (!string.IsNullOrEmpty(password))
                    {
                        pstStore = LogonPSTStoreEx4(ref rdoSession, filePath, displayName, ref password, ref passwordProtected, storeKind);
                    }

                    if (pstStore == null && passwordProtected == true)
                    {
                        FormLogOn frmLogOn = new FormLogOn();
                        frmLogOn.FileName = Path.GetFileName(filePath);
                        frmLogOn.CheckBoxSave.Checked = savePassword;
                        frmLogOn.isSourcePst = isSourcePST;

                        DialogResult result = frmLogOn.ShowDialog();

                        while (result == DialogResult.OK)
                        {
                            if (!string.IsNullOrEmpty(frmLogOn.Password))
                            {
                                password = frmLogOn.Password;

                                pstStore = LogonPSTStoreEx4(ref rdoSession, filePath, displayName, ref password, ref passwordProtected, storeKind);

                                if (pstStore == null && passwordProtected == true)
                                {
                                    frmLogOn.TextBoxPass.Text = "";
                                    result = frmLogOn.ShowDialog();
                                    continue;
                                }
                                else if (pstStore != null)
                                {
                                    //save password and store
                                    if (frmLogOn.CheckBoxSave.Checked)
                                    {
                                        AddPassword(filePath, password);
                                        FTPasswordProvider.AddPassword(filePath, password);
                                    }
                                    frmLogOn.Dispose();
                                    return GetUnwrappedStore(pstStore);
                                }
                                else
                                {
                                    frmLogOn.Dispose();
                                    return null;
                                }
                            }
                            result = frmLogOn.ShowDialog();
                        }
                        frmLogOn.Dispose();
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e.Message);
            }

            return GetUnwrappedStore(pstStore);
        }

        /// <summary>
        /// Opens the file on a fresh session to read its display name, falling back to the file
        /// name when the name is empty. If opening fails and the failure is flagged password
        /// protected, the file name plus " [Password-protected]" is returned. For an ".ost" file,
        /// the session is logged on and GetExchangeStore looks for the matching store; its name is
        /// used, or else the file name plus " [Exchange]". Any other failure returns an empty
        /// string.
        /// </summary>
        public static string GetPSTDisplayName(string pstStorePath)
        {
            string storeDisplayName = String.Empty;

            RDOSession session = new RDOSession();

            RDOStore store = null;

            try
            {
                try
                {
                    // The store is unwrapped and cast to RDOPstStore before its Name is read.
                    storeDisplayName = ((RDOPstStore)GetUnwrappedStore((RDOStore)session.LogonPstStore(pstStorePath))).Name;
                    if (String.IsNullOrEmpty(storeDisplayName))
                    {
                        storeDisplayName = Path.GetFileName(pstStorePath);
                    }
                }
                catch (Exception e)
                {
                    throw new PSTPasswordProtectedException(e.Message);
                }
            }
            catch (PSTPasswordProtectedException ptex)
            {
                if (ptex.PasswordProtected)
                {
                    storeDisplayName = Path.GetFileName(pstStorePath) + " [Password-protected]";
                }
                else if (string.Equals(Path.GetExtension(pstStorePath), ".ost")) //Try logging to account
                {
                    if (!session.LoggedOn)
                        session.Logon();

                    store = GetExchangeStore(ref session, pstStorePath);

                    storeDisplayName = store != null ? store.Name : Path.GetFileName(pstStorePath) + " [Exchange]";
                }
            }
            finally
            {
                // The finally logs off and releases the session and the Exchange store on every
                // exit, including when an exception propagates.
                if (session.LoggedOn)
                    session.Logoff();

                FTComObjects.ReleaseComObject(session);
                FTComObjects.ReleaseComObject(store);
            }

            return storeDisplayName;
        }

        /// <summary>
        /// Returns "" rather than null for an unknown path, which is what the IsNullOrEmpty checks
        /// in the logon methods test.
        /// </summary>
        private static string GetPassword(string filePath)
        {
            if(!PasswordList.ContainsKey(filePath))
                return "";

            return PasswordList[filePath];
        }

        /// <summary>
        /// Inserts or overwrites, so the latest saved password for a path wins. password is
        /// converted with ToString, so a null password throws.
        /// </summary>
        private static void AddPassword(string filePath, object password)
        {
            if (!PasswordList.ContainsKey(filePath))
                PasswordList.Add(filePath, password.ToString());
            else
                PasswordList[filePath] = password.ToString();
        }

        /// <summary>
        /// Compares two paths the way the file system sees them. Both are expanded with
        /// GetFullPath, relative ones against the current directory, trailing backslashes are
        /// trimmed, and the comparison ignores case. "C:\Data\A.pst" and "c:\data\a.PST\" are
        /// equal. A null or invalid path makes GetFullPath throw, which yields false.
        /// </summary>
        public static bool PathEquals(string path1, string path2)
        {
            try
            {
                //Remove trailing blashes
            	var f1 = Path.GetFullPath(path1).TrimEnd('\\');
            	var f2 = Path.GetFullPath(path2).TrimEnd('\\');

				if (string.Compare(f1, f2, StringComparison.InvariantCultureIgnoreCase) == 0)
            	{
            		return true;
            	}
            }
            catch (Exception)
            {
            }
            return false;
        }

        /// <summary>
        /// Any exception from the store lookup yields null instead of propagating.
        /// </summary>
        public static RDOFolder GetFolderFromID(string entryID, ref RDOStore rdoStore)
        {
            RDOFolder folder;
            try
            {
                folder = rdoStore.GetFolderFromID(entryID);
            }
            catch (Exception)
            {
                return null;
            }
            return folder;
        }

        /// <summary>
        /// Finds the first brace-enclosed run of letters and maps it, ignoring case, to a
        /// default-folder constant: "{olFolderInbox}\Sub" gives olFolderInbox. A token not in the
        /// list returns the enum value 0, and a string with no token throws.
        /// </summary>
        private static rdoDefaultFolders ParseDefaultFolder(string folder)
        {
            Regex regex = new Regex("(?<Folder>[{]{1}[a-zA-Z]+[}]{1})", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            Match match = regex.Match(folder);

            if (match.Success)
            {
                rdoDefaultFolders retVal = 0;
                switch (match.Groups["Folder"].Value.ToLower())
                {
                    case "{olfoldercalendar}": retVal = rdoDefaultFolders.olFolderCalendar;
                        break;
                    case "{olfoldercontacts}": retVal = rdoDefaultFolders.olFolderContacts;
                        break;
                    case "{olfolderdrafts}": retVal = rdoDefaultFolders.olFolderDrafts;
                        break;
                    case "{olfolderinbox}": retVal = rdoDefaultFolders.olFolderInbox;
                        break;
                    case "{olfolderjournal}": retVal = rdoDefaultFolders.olFolderJournal;
                        break;
                    case "{olfoldernotes}": retVal = rdoDefaultFolders.olFolderNotes;
                        break;
                    case "{olfolderoutbox}": retVal = rdoDefaultFolders.olFolderOutbox;
                        break;
                    case "{olfoldersentmail}": retVal = rdoDefaultFolders.olFolderSentMail;
                        break;
                    case "{olfoldertasks}": retVal = rdoDefaultFolders.olFolderTasks;
                        break;
                    case "{olfolderdeleteditems}": retVal = rdoDefaultFolders.olFolderDeletedItems;
                        break;
                    case "{olfolderjunk}": retVal = rdoDefaultFolders.olFolderJunk;
                        break;
                }
                return retVal;
            }
            else
                throw new Exception("Failed to parse folder " + folder);
        }

        private static bool IsDefaultFolder(string folder)
        {
            // True when the text holds at least one letter between braces anywhere. "{}" and "{1}"
            // do not match.
            Regex regex = new Regex(@"[{](?<Folder>[a-zA-Z])+[}]");
            return regex.IsMatch(folder);
        }

        /// <summary>
        /// Reads one property through MAPIUtils on the folder's MAPI object. Only a boolean true
        /// counts as hidden. A missing or non-boolean value becomes null through the as cast, and
        /// an exception becomes false; both are reported as not hidden. The MAPIUtils helper is
        /// cleaned up and released on every path.
        /// </summary>
        public static bool IsFolderHidden(ref RDOFolder rdoFolder)
        {
            bool? retVal;
            MAPIUtils mapiUtils = new MAPIUtils();
            try
            {
                retVal = mapiUtils.HrGetOneProp(rdoFolder.MAPIOBJECT, 0x10F4000B /* PR_ATTR_HIDDEN */) as Nullable<Boolean>;
            }
            catch (Exception)
            {
                retVal = false;
            }

            mapiUtils.Cleanup();
            FTComObjects.ReleaseComObject(mapiUtils);
            mapiUtils = null;

            return retVal == true;
        }

		/// <summary>
		/// Collects name, entry ID, path and kind for one store without keeping COM references. If
		/// any read throws, the wrapped exception decides the outcome. Flagged password protected
		/// gives a Normal entry named after the file with " [Password-protected]" and Password
		/// true. An ".ost" path is matched to an Exchange store on a temporary session, and without
		/// one the method returns null. Any other failure returns the fields read before it.
		/// </summary>
		public static FTStoreInfo? GetStoreInfo(ref RDOStore store)
		{
			string path = string.Empty;
			FTStoreKind kind = FTStoreKind.Normal;
			bool hasPassword = false;
			string name = string.Empty;
			string entryID = string.Empty;

			RDOSession sessionTmp = null;
			RDOStore storeExchange = null;

			try
			{
				try
				{
					name = store.Name;
					entryID = store.EntryID;

					path = GetStorePath(store, false);
					if (string.IsNullOrEmpty(name))
					{
						// An empty store name falls back to the file name of the store path.
						name = Path.GetFileName(GetStorePath(store, false));
					}

					// Reading StoreKind can itself throw, which leads to the password-protection
					// handling below.
					if (store.StoreKind == TxStoreKind.skPstAnsi || store.StoreKind == TxStoreKind.skPstUnicode)
					{
						kind = FTStoreKind.Normal;
					}
					else if (store.StoreKind == TxStoreKind.skPrimaryExchangeMailbox || store.StoreKind == TxStoreKind.skDelegateExchangeMailbox)
					{
						kind = FTStoreKind.Exchange;
					}
					else if (store.StoreKind == TxStoreKind.skIMAP || store.StoreKind == TxStoreKind.skEAS)
					{
						// IMAP and EAS stores get their own kind only when the object is an
						// RDOEASStore. Otherwise kind stays Normal and the path is kept.
						if (store is RDOEASStore)
						{
							kind = store.StoreKind == TxStoreKind.skIMAP ? FTStoreKind.Imap : FTStoreKind.Eas;
						}
					}
					else
					{
						// Stores of other kinds report an empty path.
						path = string.Empty;
						kind = FTStoreKind.Other;
					}
				}
				catch (Exception e)
				{
					throw new PSTPasswordProtectedException(e.Message);
				}
			}
			catch (PSTPasswordProtectedException ptex)
			{
				if (ptex.PasswordProtected)
				{
					path = GetStorePath(store, false);
					entryID = store.EntryID;
					name = Path.GetFileName(path) + " [Password-protected]";
					kind = FTStoreKind.Normal;
					hasPassword = true;
				}
				else if (string.Equals(Path.GetExtension(GetStorePath(store, false)), ".ost")) //Try logging to account
				{
					sessionTmp = new RDOSession();

					if (!sessionTmp.LoggedOn)
						sessionTmp.Logon();

					path = GetStorePath(store, false);

					storeExchange = GetExchangeStore(ref sessionTmp, path);

					if (storeExchange != null)
					{
						kind = FTStoreKind.Exchange;
						entryID = storeExchange.EntryID;
						name = storeExchange.Name;
					}
                    else //If we have an exchange cached pst, and no account is present, skip it
                    {
                        // A null result tells the caller to leave this store out; the finally
                        // below still releases the temporary session.
                        return null;
                    }
				}
			}
			finally
			{
				if (sessionTmp != null && sessionTmp.LoggedOn)
					sessionTmp.Logoff();

				if (storeExchange != null)
					FTComObjects.ReleaseComObject(storeExchange);

				if (sessionTmp != null)
					FTComObjects.ReleaseComObject(sessionTmp);
			}

			// Fields left unset by an early failure keep their starting values: empty strings,
			// Normal and false.
			return new FTStoreInfo { Name = name, EntryID = entryID, Password = hasPassword, StoreKind = kind, StorePath = path };
		}
		
		/// <summary>
		/// Recursive walk that records, for each folder passing foldersFilter, whether it is worth
		/// copying. The root, with an empty path or "\\", is never recorded, only descended into. A
		/// folder is valid when itemsFilters maps its DefaultMessageClass to true and it has items
		/// or unread items; a class missing from itemsFilters counts as false. Folders outside a
		/// non-empty foldersFilter are not recorded, but their children are still checked.
		/// </summary>
		private static void ValidateRDOFolderCopy(ref RDOFolder folder, List<string> foldersFilter, Dictionary<string, bool> itemsFilters, ref Dictionary<string, bool> validFolders, bool skipFolder = false)
		{
			string folderPath = folder.FolderPath;

			if (string.IsNullOrEmpty(folderPath) || folderPath.Equals(@"\\"))
			{
				for (int i = 0; i < folder.Folders.Count; i++)
				{
					// Folders is indexed from 1, hence i + 1. Exceptions from a child are
					// swallowed so that one unreadable subtree does not stop its siblings.
					RDOFolder innerFolder = folder.Folders[i + 1];
					try
					{
						ValidateRDOFolderCopy(ref innerFolder, foldersFilter, itemsFilters, ref validFolders);
					}
					catch (Exception)
					{
					}
				}
			}
			else
			{
				// Contains matches FolderPath exactly and case-sensitively, so filter entries must
				// be spelled as the store reports them. An empty filter lets every folder through.
				if (foldersFilter.Count == 0 || foldersFilter.Contains(folderPath))
				{
					//Validate under normal conditions
					if (!skipFolder)
					{
						bool correctFolderType = false;
						bool isValid = false;
						if (itemsFilters.ContainsKey(folder.DefaultMessageClass))
						{
							correctFolderType = itemsFilters[folder.DefaultMessageClass];
						}

						if (correctFolderType)
						{
							// A folder with no items and no unread items is recorded as invalid
							// even when its class matches.
							if (
								folder.Items.Count > 0 ||
								folder.UnReadItemCount > 0)
							{
								isValid = true;
							}
						}

						// Add throws on a path already recorded. Inside the recursion, that
						// exception is caught by the parent's loop and ends that child's subtree.
						validFolders.Add(folderPath, isValid);
					}
					// Children are visited with skipFolder at its default of false, so only the
					// starting folder is ever left unrecorded.
					for (int i = 0; i < folder.Folders.Count; i++)
					{
						RDOFolder innerFolder = folder.Folders[i + 1];
						try
						{
							ValidateRDOFolderCopy(ref innerFolder, foldersFilter, itemsFilters, ref validFolders);
						}
						catch (System.Reflection.TargetInvocationException)
						{
						}
						catch (Exception)
						{
						}
					}
				}
				else
				{
					//Don't validate, but validate its inner folders
					for (int i = 0; i < folder.Folders.Count; i++)
					{
						RDOFolder innerFolder = folder.Folders[i + 1];
						try
						{
							ValidateRDOFolderCopy(ref innerFolder, foldersFilter, itemsFilters, ref validFolders);
						}
						catch (Exception)
						{
						}
					}
				}
			}
		}

        /// <summary>
        /// Collects validity for the folder and its subtree and returns the paths that survive
        /// ParseOnlyValid. With justSubFolders, the starting folder itself is not recorded, only
        /// its descendants.
        /// </summary>
        public static List<string> ValidateRDOFolderCopy(ref RDOFolder folder, List<string> foldersFilter, Dictionary<string, bool> itemsFilters, bool justSubFolders = false)
        {
            // Maps each recorded folder path to whether it is worth copying.
            Dictionary<string, bool> validFolders = new Dictionary<string, bool>();

            if (!justSubFolders)
                ValidateRDOFolderCopy(ref folder, foldersFilter, itemsFilters, ref validFolders);
            else
                ValidateRDOFolderCopy(ref folder, foldersFilter, itemsFilters, ref validFolders, true);

            return ParseOnlyValid(ref validFolders);
        }

        /// <summary>
        /// Keeps a folder only if it and all of its recorded descendants are valid. Each invalid
        /// folder is removed together with every ancestor path, found by cutting at the last
        /// backslash. For an invalid "\\Store\Inbox\Old", the entries "\\Store\Inbox\Old",
        /// "\\Store\Inbox", "\\Store" and "\" are removed where present, even if they were valid
        /// themselves.
        /// </summary>
        private static List<string> ParseOnlyValid(ref Dictionary<string, bool> validFolders)
        {
            List<string> retVal = new List<string>(validFolders.Keys);

            foreach (KeyValuePair<string, bool> folder in validFolders)
            {
                if (folder.Value == false)
                {
                    if(retVal.Contains(folder.Key))
                        retVal.Remove(folder.Key);

                    string currentFolder;
                    // A key without any backslash has no ancestor to remove.
                    if (folder.Key.Contains(@"\"))
                    {
                        currentFolder = folder.Key.Remove(folder.Key.LastIndexOf(@"\"));
                    }
                    else
                    {
                        currentFolder = "";
                    }

                    // Walks up one level per pass until the path runs out.
                    while (!string.IsNullOrEmpty(currentFolder))
                    {
                        if (retVal.Contains(currentFolder))
                            retVal.Remove(currentFolder);

                        if (!currentFolder.Contains(@"\"))
                        {
                            currentFolder = "";
                        }
                        else
                        {
                            currentFolder = currentFolder.Remove(currentFolder.LastIndexOf(@"\"));
                        }
                    }
                }
            }
            return retVal;
        }
	}
}
