/*
 * Pairs a folder entry ID with two flags, ignored and synchronized, which either constructor sets
 * and the public setters can change later.
 */
namespace JaldaRel.StoreProvider
{
    public class FTIgnoredFolder
    {
        public string EntryID { get; set; }

        public bool IsIgnored { get; set; }

        public bool IsSynchronized { get; set; }

        /// <summary>
        /// IsSynchronized keeps its default of false here.
        /// </summary>
        public FTIgnoredFolder(string entryID, bool isIgnored)
        {
            EntryID = entryID;
            IsIgnored = isIgnored;
        }

        public FTIgnoredFolder(string entryID, bool isIgnored, bool synchronized)
        {
            EntryID = entryID; 
            IsIgnored = isIgnored; 
            IsSynchronized = synchronized;
        }
    }
}
