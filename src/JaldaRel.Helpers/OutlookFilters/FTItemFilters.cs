using System.Collections.Generic;

namespace JaldaRel.OutlookFilters
{
    /// <summary>
    /// What FTOutlookProvider.ApplyFilter leaves out of a folder of one item type: private items,
    /// items in the excluded categories and, for the dated types, items older than a number of
    /// months. Each item type has its own filter class, so a filter fits one folder type only.
    /// </summary>
    public abstract class FTItemsFilter
    {
        public bool ExcludePrivate { get; set; }
        public bool ExcludeCategories { get; set; }
        public List<string> ExcludedCategories { get; set; } = new List<string>();
    }

    public abstract class FTDatedItemsFilter : FTItemsFilter
    {
        public bool ExcludeOldItems { get; set; }
        public int ExcludedOldItemsMonthsCount { get; set; }
    }

    public class FTContactsFilter : FTItemsFilter
    {
    }

    public class FTMailsFilter : FTDatedItemsFilter
    {
    }

    public class FTAppointmentsFilter : FTDatedItemsFilter
    {
    }

    public class FTJournalFilter : FTDatedItemsFilter
    {
    }

    /// <summary>
    /// Tasks can also leave out completed tasks.
    /// </summary>
    public class FTTasksFilter : FTDatedItemsFilter
    {
        public bool ExcludeCompleted { get; set; }
    }
}
