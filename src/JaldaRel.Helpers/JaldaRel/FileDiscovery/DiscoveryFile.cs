namespace JaldaRel.FileDiscovery
{
    /// <summary>
    /// Stores information about a file.
    /// </summary>
    public struct DiscoveryFile
    {
        /// <summary>
        /// Full path of file.
        /// </summary>
        public string FullPath;
        /// <summary>
        /// Size of the file in megabytes.
        /// </summary>
        public double SizeInMB;
    }
}
