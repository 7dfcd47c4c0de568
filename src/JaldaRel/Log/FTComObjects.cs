/*
 * Fully releases a COM object's runtime wrapper and swallows any failure, so cleanup code can call
 * it without a try block of its own.
 */
using System.Runtime.InteropServices;

namespace JaldaRel.Log
{
	/// <summary>
	/// Class for COM objects management
	/// </summary>
	internal static class FTComObjects
	{
		#region Methods

        /// <summary>
        /// releases a com object
        /// </summary>
		public static void ReleaseComObject(object reference)
        {
            try
            {
                if (reference != null && Marshal.IsComObject(reference))
                {
                    int res;
                    // ReleaseComObject returns the wrapper's remaining reference count. Looping
                    // until that count reaches zero drops every reference, not just one.
                    do
                    {
                        res = Marshal.ReleaseComObject(reference);
                    } while (res > 0);
                    reference = null;
                }
            }
            catch
            { }

            finally
            {
                reference = null;
            }
        }

        #endregion
	}
}
