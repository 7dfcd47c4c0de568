/*
 * Fully releases a COM wrapper by calling Marshal.ReleaseComObject until its reference count
 * reaches zero; null and non-COM objects are left alone, and any exception is swallowed.
 */
using System.Runtime.InteropServices;

namespace JaldaRel.Helpers
{
    public static class FTComObjects
    {
        public static void ReleaseComObject(object reference)
        {
            try
            {
                if (reference == null)
                    return;

                if (Marshal.IsComObject(reference))
                {
                    int count;
                    // Each call drops one reference, so looping until the returned count is zero
                    // frees every reference the runtime wrapper holds.
                    do
                    {
                        count = Marshal.ReleaseComObject(reference);
                    } while (count > 0);
                    reference = null;
                }
            }
            catch
            {
            }
            finally
            {
                reference = null;
            }
        }
    }
}
