/*
 * Excludes an Outlook store from Windows Search indexing by adding a user crawl-scope exclusion
 * rule to the SYSTEMINDEX catalog. DisableIndexing builds the store's mapi URL from three parts:
 * the current user's SID, the store display name and a hash of the store entry ID from
 * ComputeHash. The Outlook major version from GetOlMajorVersion goes into the URL scheme. That
 * version is read once through a Redemption session and cached in a static field under a lock, so
 * later calls reuse it.
 */
using System;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;
using System.Net;
using System.Security.Principal;
using Microsoft.Search.Interop;
using System.Globalization;
using Redemption;

namespace JaldaRel.Helpers
{
    public class FTWDSDisabler
    {
        static string olMajorVersion = null;
        static object olMajorVesionLock = new object();

        /// <summary>
        /// The cached value is set on every path, failure included. An unavailable Outlook is
        /// therefore checked only once per process and yields an empty string from then on.
        /// </summary>
        public static string GetOlMajorVersion()
        {
            lock (olMajorVesionLock)
            {
                if (olMajorVersion != null) // it means we already get the OutlookVersion sucess
                {
                    return olMajorVersion;
                }

                IRDOSession session = null;

                try
                {
                    session = new RDOSession();
                    // Only the part before the first dot is used, so '16.0.1234.1000' gives 16.
                    // Versions below 15 and any parse or COM failure give an empty string, which
                    // makes the scheme plain 'mapi'.
                    int ver = int.Parse(session.OutlookVersion.Split('.')[0]);

                    if (ver >= 15)
                    {
                        olMajorVersion = ver.ToString();
                        return olMajorVersion;
                    }
                    else
                    {
                        olMajorVersion = string.Empty;
                        return olMajorVersion;
                    }
                }
                catch
                {
                    olMajorVersion = string.Empty;
                    return olMajorVersion;
                }
                finally
                {
                    if (session != null)
                    {
                        Marshal.ReleaseComObject(session);
                    }
                }
            }
        }

        public static void DisableIndexing(string storeEntryID, string storeName)
        {
            // Failures, COM or otherwise, are logged at debug level and never rethrown, so callers
            // get no signal that the rule was not added. Nothing happens when the current identity
            // has no SID.
            try
            {
                WindowsIdentity user = WindowsIdentity.GetCurrent();
                if (user != null && user.User != null)
                {
                    string userId = "{" + user.User.Value.ToLower() + "}";
                    string storeId = ComputeHash(storeEntryID);
                    string olMajorVersion = GetOlMajorVersion();

                    string scope = string.Format("mapi{0}://{1}/{2}(${3})/", olMajorVersion, userId, storeName, storeId);
                    Log.FTLog.Debug(string.Format("[{0}]", scope), false);

                    CSearchManager manager = new CSearchManagerClass();
                    ISearchCatalogManager catalogManager = manager.GetCatalog("SYSTEMINDEX");
                    CSearchCrawlScopeManager crawlManager = catalogManager.GetCrawlScopeManager();
                    // The arguments are include = 0 (an exclusion rule), override children = 1 and
                    // no follow flags. SaveAll commits the rule to the catalog; without it the
                    // change is not persisted.
                    crawlManager.AddUserScopeRule(scope, 0, 1, 0);
                    crawlManager.SaveAll();
                }
            }
            catch (COMException ex)
            {
                Log.FTLog.Debug(string.Format("Failed to disable indexing for store {0}. {1}", storeName, ex.ToString()), false);
            }
            catch (Exception ex)
            {
                Log.FTLog.Debug(string.Format("Failed to disable indexing for store {0}. {1}", storeName, ex.ToString()), false);
            }
        }

        /// <summary>
        /// Multiply-by-33 hash (hash &lt;&lt; 5 plus hash) over the bytes of a hex entry ID, in
        /// unsigned 32-bit arithmetic that wraps on overflow in the default unchecked context.
        /// Whole 4-byte groups are read as 8 hex digits and byte-swapped by HostToNetworkOrder on a
        /// little-endian machine; leftover bytes are then added one at a time, and an odd final hex
        /// digit is ignored. Example: '0102030405' gives group 0x01020304, swapped to 0x04030201,
        /// then 0x04030201 * 33 + 5 = 0x84634226, returned as '84634226'.
        /// </summary>
        static string ComputeHash(string storeEID)
        {
            int index = 0;
            UInt32 hash = 0;

            int byteCount = storeEID.Length / 2;
            int fourByteCount = byteCount / 4;

            for (int i = 0; i < fourByteCount; i++)
            {
                Int32 fourBytes = Int32.Parse(storeEID.Substring(index, 8), System.Globalization.NumberStyles.HexNumber);
                hash = (hash << 5) + hash + (uint)IPAddress.HostToNetworkOrder(fourBytes);
                index += 8;
            }

            int remaining = byteCount % 4;

            for (int i = 0; i < remaining; i++)
            {
                hash = (hash << 5) + hash + Byte.Parse(storeEID.Substring(index, 2), System.Globalization.NumberStyles.HexNumber);
                index += 2;
            }

            //Convert to minimal ASCII representation
            return hash.ToString("x");
        }

        static string EncodeEID(string eid)
        {
            StringBuilder sb = new StringBuilder(eid.Length);
            for (int i = 0; i < eid.Length; i += 2)
            {
                sb.Append((char)(byte.Parse(eid.Substring(i, 2), NumberStyles.HexNumber) + 0xAC00));
            }

            return sb.ToString();
        }
    }
}
