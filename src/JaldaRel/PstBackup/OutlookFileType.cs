namespace JaldaRel.PstBackup.Data.Enums
{
    /// <summary>
    /// The kinds of mail data file, each given by its file extension without the dot.
    /// </summary>
    public static class OutlookFileType
    {
        public const string OLFT_OST = "ost";
    }
}
