namespace JaldaRel.PstBackup.Data.Enums
{
    /// <summary>
    /// Kinds of mail data file, named after their extension.
    /// </summary>
    public enum OutlookFileType
    {
        OLFT_OST
    }
}
