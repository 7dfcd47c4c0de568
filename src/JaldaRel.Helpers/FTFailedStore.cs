/*
 * Records one store that failed to process: its GUID, PST file path, error text and error count,
 * all given to the constructor and settable afterwards.
 */
using System;

namespace JaldaRel.Helpers
{
    public class FTFailedStore
    {
        public string PstFullPath { get; set; }
        public Guid StoreGUID { get; set; }
        public string ErrorDescription { get; set; }
        public int ErrorCount { get; set; }

        public FTFailedStore(Guid StoreGUID, string pstFullPath, string errorDescription, int errorCount)
        {
            this.StoreGUID = StoreGUID;
            PstFullPath = pstFullPath;
            ErrorDescription = errorDescription;
            ErrorCount = errorCount;
        }
    }
}
