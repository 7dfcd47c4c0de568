/*
 * Enumerates three copy methods a caller can pick from.
 */
namespace JaldaRel.StoreProvider
{
    public enum CopyMethod
    {
        /// <summary>
        /// Value zero, so an unassigned CopyMethod defaults to None.
        /// </summary>
        None,
        File,
        Shadow,
    }
}
