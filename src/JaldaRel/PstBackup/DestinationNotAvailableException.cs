using System;

namespace JaldaRel.PstBackup.Data.CustomExceptions
{
    /// <summary>
    /// Raised when a store file cannot be opened because another session holds it or access is
    /// denied.
    /// </summary>
    public class DestinationNotAvailableException : Exception
    {
        public DestinationNotAvailableException(string message)
            : base(message)
        {
        }
    }
}
