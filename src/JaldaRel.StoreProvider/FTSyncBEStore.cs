/*
 * Holds the source ("left") and destination ("right") Redemption sessions and stores used
 * together, along with their paths, GUIDs and two flags, and tears them down. The constructor
 * stores every argument as given, without checks. Release is the cleanup step: it logs off each
 * session that is still logged on, then releases the two stores and the two sessions as COM
 * objects. After Release, the store and session properties are null, so code that reads them later
 * gets null.
 */
namespace JaldaRel.StoreProvider
{
    using JaldaRel.Helpers;
    using Redemption;
    using System;

    public class FTSyncBEStore
    {
        public RDOSession LeftSession
        {
            get;
            private set;
        }

        public RDOStore LeftStore
        {
            get;
            private set;
        }

        public string LeftStorePath
        {
            get;
            private set;
        }

        /// <summary>
        /// This is the only property with a public setter, so callers can change it after
        /// construction; nothing in this class reads it.
        /// </summary>
        public bool NothingChanged
        {
            get;
            set;
        }

        public System.Guid SRCGuid
        {
            get;
            private set;
        }

        public RDOStore RightStore
        {
            get;
            private set;
        }

        public string RightStorePath
        {
            get;
            private set;
        }

        public RDOSession RightSession
        {
            get;
            private set;
        }

        public bool StoreCopied
        {
            get;
            private set;
        }

        public System.Guid DESTGuid
        {
            get;
            private set;
        }

        /// <summary>
        /// leftStoreGuid becomes SRCGuid and rightStoreGuid becomes DESTGuid. There are no null
        /// checks here, but Release later dereferences both sessions.
        /// </summary>
        public FTSyncBEStore(RDOSession LeftSession, RDOStore LeftStore, RDOStore RightStore, RDOSession RightSession, string LeftStorePath, string RightStorePath, Guid leftStoreGuid, Guid rightStoreGuid, bool storeCopied = false)
        {
            this.LeftSession = LeftSession;
            this.LeftStore = LeftStore;
            this.RightStore = RightStore;
            this.RightSession = RightSession;
            this.LeftStorePath = LeftStorePath;
            this.RightStorePath = RightStorePath;
            this.SRCGuid = leftStoreGuid;
            this.DESTGuid = rightStoreGuid;
            this.StoreCopied = storeCopied;
        }

        public void Release()
        {
            try
            {
                // Each log-off has its own try block, so an exception from the left log-off is
                // swallowed and the right session is still logged off.
                if (this.LeftSession.LoggedOn)
                {
                    this.LeftSession.Logoff();
                }
            }
            catch (Exception)
            {
            }
            try
            {
                if (this.RightSession.LoggedOn)
                {
                    this.RightSession.Logoff();
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                // The finally block runs even if the right log-off throws, so the COM release and
                // nulling always happen. The stores are released before the sessions.
                FTComObjects.ReleaseComObject(this.LeftStore);
                FTComObjects.ReleaseComObject(this.RightStore);
                FTComObjects.ReleaseComObject(this.RightSession);
                FTComObjects.ReleaseComObject(this.LeftSession);
                this.LeftStore = null;
                this.RightStore = null;
                this.RightSession = null;
                this.LeftSession = null;
            }
        }
    }
}
