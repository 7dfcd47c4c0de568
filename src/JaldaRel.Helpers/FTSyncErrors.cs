/*
 * Result counters for one synchronisation run, plus a lazily created list of the stores that
 * failed; the counters are plain settable ints that start at zero and are not changed by this
 * class.
 */
using System.Collections.Generic;

namespace JaldaRel.Helpers
{
    public class FTSyncErrors
    {
        public int Succeed { get; set; }
        public int Failed { get; set; }
        public int NewFiles { get; set; }
        public int SkippedFiles { get; set; }
        public int FoundFiles { get; set; }
        public int DeletedFiles { get; set; }
        public int Errors { get; set; }
        /// <summary>
        /// Created on first read, so FailedStores is never null and callers add to it directly;
        /// there is no setter.
        /// </summary>
        public List<FTFailedStore> FailedStores
        {
            get
            {
                if (failedStores == null)
                    failedStores = new List<FTFailedStore>();
                return failedStores;
            }
        }
        List<FTFailedStore> failedStores;
    }
}
