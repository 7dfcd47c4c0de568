// Part of the Redemption stand-in (see Session.cs): the enumerations the project uses.
namespace Redemption
{
    public enum TxStoreKind { skUnknown, skPstAnsi, skPstUnicode, skPrimaryExchangeMailbox, skDelegateExchangeMailbox, skPublicFolders, skIMAP, skEAS }

    public enum rdoStoreType { olStoreDefault, olStoreUnicode, olStoreANSI }

    public enum rdoDefaultFolders
    {
        olFolderDeletedItems = 3, olFolderOutbox = 4, olFolderSentMail = 5, olFolderInbox = 6, olFolderCalendar = 9,
        olFolderContacts = 10, olFolderJournal = 11, olFolderNotes = 12, olFolderTasks = 13, olFolderDrafts = 16, olFolderJunk = 23
    }

    public enum rdoItemType { olMailItem, olAppointmentItem, olContactItem, olTaskItem, olJournalItem, olNoteItem }

    /// <summary>
    /// Numbered 0 to 3 here, unlike MAPI, where RES_OR is 1 and RES_PROPERTY 4.
    /// </summary>
    public enum RestrictionKind { RES_AND, RES_NOT, RES_CONTENT, RES_PROPERTY }

    public enum PropsRelop { RELOP_GE, RELOP_NE }

    public enum ContentFuzzyLevel { FL_FULLSTRING = 0, FL_IGNORECASE = 0x10000 }
}
