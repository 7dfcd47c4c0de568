/*
 * Finds mail stores by the path of their data file. GetStorePath reads the path by store kind: a
 * PST's file, then an RDOEASStore's offline file, then, unless Exchange is excluded, an Exchange
 * mailbox's offline file. GetExchangeStore and StoreExistsInProfiles compare that path with the
 * one sought through PathEquals. GetExchangeStore searches the caller's session, logging on first
 * when needed. StoreExistsInProfiles opens its own session, logs on to each profile in turn, and
 * always logs off and releases it.
 */
using System;
using Redemption;

namespace JaldaRel.Helpers
{
    /// <summary>
    /// Finding stores by the path of their data file.
    /// </summary>
    public static partial class FTOutlookProvider
    {
        public static string GetStorePath(RDOStore store, bool excludeExchange)
        {
            var result = string.Empty;
            try
            {
                // A cast to the wrong kind gives null, so the chain falls through to the next
                // kind.
                result = (store as RDOPstStore)?.PstPath;
                if (string.IsNullOrEmpty(result))
                {
                    result = (store as RDOEASStore)?.OstPath;
                    if (string.IsNullOrEmpty(result))
                    {
                        // A store that is neither a PST nor an RDOEASStore gives "" here, before
                        // any Exchange path is read.
                        if (excludeExchange)
                            return string.Empty;
                        result = (store as RDOExchangeMailboxStore)?.OstPath;
                    }
                }
            }
            catch (Exception) { }
            // An exception keeps whatever was read before it, and null becomes "".
            return result ?? string.Empty;
        }

        /// <summary>
        /// The Exchange mailbox of the session's profile whose offline file is at ostPath, logging
        /// on first when needed; null when there is none.
        /// </summary>
        public static RDOStore GetExchangeStore(ref RDOSession rdoSession, string ostPath)
        {
            try
            {
                if (!rdoSession.LoggedOn)
                    rdoSession.Logon();

                // Store collections are 1-based, so i runs from 1 to Count.
                for (int i = 1; i <= rdoSession.Stores.Count; i++)
                {
                    RDOStore store = rdoSession.Stores[i];
                    if (store is RDOExchangeMailboxStore && PathEquals(GetStorePath(store, false), ostPath))
                        return store;
                }
            }
            catch (Exception e)
            {
                Log.FTLog.Debug("No Exchange store found. " + e.Message);
            }
            return null;
        }

        /// <summary>
        /// True when any mail profile holds the data file at storePath.
        /// </summary>
        public static bool StoreExistsInProfiles(string storePath)
        {
            RDOSession session = new RDOSession();
            try
            {
                foreach (object profile in session.Profiles)
                {
                    if (session.LoggedOn)
                        session.Logoff();
                    session.Logon(profile);
                    for (int i = 1; i <= session.Stores.Count; i++)
                    {
                        if (PathEquals(GetStorePath(session.Stores[i], false), storePath))
                            return true;
                    }
                }
            }
            catch (Exception e)
            {
                Log.FTLog.Error(e.Message);
            }
            finally
            {
                // This also runs after the early return true, so the session is released on every
                // path.
                if (session.LoggedOn)
                    session.Logoff();
                FTComObjects.ReleaseComObject(session);
            }
            return false;
        }
    }
}
