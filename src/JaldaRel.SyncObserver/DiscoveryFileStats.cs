/*
 * Stats for one discovered file as kept in the discoveryFile table; an empty Id means no stored
 * row.
 */
namespace JaldaRel.SyncObserver
{
    [System.Serializable]
    public struct DiscoveryFileStats
    {
        public string FilePath;
        public string FileName;
        public double FileSizeInMB;
        public string AccountName;
        public bool IsConnectedToOutlook;
        public string Id;
    }
}
