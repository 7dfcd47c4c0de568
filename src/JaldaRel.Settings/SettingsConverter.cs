/*
 * Turns loosely typed settings values into typed ones: strings into FolderClass values, Outlook
 * message or folder class strings into the FolderClass they belong to, and object-typed settings
 * into string lists. The list overloads accept object and convert only when the value really is a
 * List<string>; anything else gives an empty list.
 */
using SafePSTMonitor.Common.SpbClient.Data;
using System;
using System.Collections.Generic;

namespace JaldaRel.Settings
{
    public static class SettingsConverter
    {
        /// <summary>
        /// Parses the string with Enum.TryParse, which is case-sensitive in this overload, so
        /// "Task" parses as FolderClass.Task but "task" does not.
        /// </summary>
        public static FolderClass ConvertToFolderClass(string settingsItem)
        {
            FolderClass folderClass = FolderClass.Mail;
            Enum.TryParse(settingsItem, out folderClass);
            return folderClass;
        }

        /// <summary>
        /// Null or any type other than List&lt;string&gt; gives an empty list; otherwise each
        /// string is parsed in order with duplicates kept, so ["Task","Task"] yields two Task
        /// entries.
        /// </summary>
        public static List<FolderClass> ConvertToFolderClass(object listOfClasses)
        {
            List<FolderClass> result = new List<FolderClass>();
            List<string> classList = listOfClasses as List<string>;
            if (classList != null)
            {
                classList.ForEach(x => result.Add(ConvertToFolderClass(x)));
            }
            return result;
        }
        
        /// <summary>
        /// Matching is exact and case-sensitive, so "IPF.Note" gives Mail, but
        /// "IPM.Note.OutlookHomepage" hits no case and goes on to the enum-name parse below.
        /// </summary>
        public static FolderClass MessageClassToFolderClass(string folderClass)
        {
            switch (folderClass)
            {
                case MessageClasses.AppointmentMessageClass:
                case MessageClasses.FAppointmentMessageClass:
                    return FolderClass.Calendar;
                case MessageClasses.ContactMessageClass:
                case MessageClasses.FContactMessageClass:
                    return FolderClass.Contact;
                case MessageClasses.MailMessageClass:
                case MessageClasses.FMailMessageClass:
                case MessageClasses.ImapMessageClass:
                case MessageClasses.FImapMessageClass:
                    return FolderClass.Mail;
                case MessageClasses.TaskMessageClass:
                case MessageClasses.FTaskMessageClass:
                    return FolderClass.Task;
                case MessageClasses.StickyNoteMessageClass:
                case MessageClasses.FStickyNoteMessageClass:
                    return FolderClass.StickyNote;
                case MessageClasses.JournallMessageClass:
                case MessageClasses.FJounalMessageClass:
                case MessageClasses.JounalMessageClass_1:
                case MessageClasses.FJounalMessageClass_1:
                    return FolderClass.Journal;
                case MessageClasses.ConversationHistoryMessageClass:
                case MessageClasses.FConversationHistoryMessageClass:
                case MessageClasses.Defalt_ConversationHystory:
                    return FolderClass.ConvHistory;
                // Strings that are not message classes are read as FolderClass names, so a stored
                // "Calendar" still maps to Calendar.
                default:
                    FolderClass folderClassValue = FolderClass.Mail;
                    Enum.TryParse(folderClass, out folderClassValue);
                    return folderClassValue;
            }
        }

        /// <summary>
        /// A List&lt;string&gt; comes back as the same instance, not a copy, so adding to the
        /// result changes the settings value too; anything else gives a new empty list.
        /// </summary>
        public static List<string> ConvertToFolderList(object foldersToBackup)
        {
            List<string> result = new List<string>();

            if (foldersToBackup is List<string>)
            {
                result = foldersToBackup as List<string>;
            }

            return result;
        }
    }
}
