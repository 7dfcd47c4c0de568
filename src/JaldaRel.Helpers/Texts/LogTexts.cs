/*
 * Gives log code one class to read error texts from, each property passing straight through to the
 * Errors class brought in by the using; nothing is cached here, so each read goes to Errors again.
 */
using JaldaRel.Helpers.Texts;

namespace JaldaRel.Texts
{
    /// <summary>
    /// The log messages, each Errors_X being the text Errors.X.
    /// </summary>
    public static class LogTexts
    {
        /// <summary>
        /// Each name is spelled out by hand, so renaming a key in Errors means changing its line
        /// here too.
        /// </summary>
        public static string Errors_NewItemCopyDiskSpace => Errors.NewItemCopyDiskSpace;
        public static string Errors_RegistryOpenError => Errors.RegistryOpenError;
        public static string Errors_RegistryOpenSecurityError => Errors.RegistryOpenSecurityError;
        public static string Errors_StoragesNewBackup => Errors.StoragesNewBackup;
        public static string Errors_StoragesPaired => Errors.StoragesPaired;
        public static string Errors_StoreHlp1 => Errors.StoreHlp1;
        public static string Errors_StoreHlp2 => Errors.StoreHlp2;
        public static string Errors_StoreHlp6 => Errors.StoreHlp6;
        public static string Errors_StoreHlp9 => Errors.StoreHlp9;
        public static string Errors_StoreHlp10 => Errors.StoreHlp10;
        public static string Errors_StoreHlp11 => Errors.StoreHlp11;
    }
}
