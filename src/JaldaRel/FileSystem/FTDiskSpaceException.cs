using System;

namespace JaldaRel.FileSystem
{
    /// <summary>
    /// Raised when a store cannot be written for lack of disk space.
    /// </summary>
    public class FTDiskSpaceException : Exception
    {
        public FTDiskSpaceException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
