namespace JaldaRel.Helpers.Texts {
    /// <summary>
    ///   Класс ресурсов со строгой типизацией для поиска локализованных строк и пр.
    /// </summary>
    // Этот класс создан автоматически классом StronglyTypedResourceBuilder
    // с помощью такого средства, как ResGen или Visual Studio.
    // Чтобы добавить или удалить член, измените файл .ResX и снова запустите ResGen
    // с параметром BuildingInVisualStudio=true или перестройте свой проект VS.
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    public class Errors {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Errors() {
        }

        /// <summary>
        ///   Возвращает кэшированный экземпляр ResourceManager, использованный этим классом.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("JaldaRel.Helpers.Texts.Errors", typeof(Errors).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   Перезаписывает свойство CurrentUICulture текущего потока для всех
        ///   обращений к ресурсу с помощью этого класса ресурсов со строгой типизацией.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        public static string Act1 {
            get {
                return ResourceManager.GetString("Act1", resourceCulture);
            }
        }
        
        public static string Act2 {
            get {
                return ResourceManager.GetString("Act2", resourceCulture);
            }
        }
        
        public static string Act3 {
            get {
                return ResourceManager.GetString("Act3", resourceCulture);
            }
        }
        
        public static string Act4 {
            get {
                return ResourceManager.GetString("Act4", resourceCulture);
            }
        }
        
        public static string ActErrCode1 {
            get {
                return ResourceManager.GetString("ActErrCode1", resourceCulture);
            }
        }
        
        public static string ActErrCode2 {
            get {
                return ResourceManager.GetString("ActErrCode2", resourceCulture);
            }
        }
        
        public static string ActErrCode3 {
            get {
                return ResourceManager.GetString("ActErrCode3", resourceCulture);
            }
        }
        
        public static string ActErrCode4 {
            get {
                return ResourceManager.GetString("ActErrCode4", resourceCulture);
            }
        }
        
        public static string ActErrCode5 {
            get {
                return ResourceManager.GetString("ActErrCode5", resourceCulture);
            }
        }
        
        public static string ApplicationClosed {
            get {
                return ResourceManager.GetString("ApplicationClosed", resourceCulture);
            }
        }
        
        public static string ApplicationStarted {
            get {
                return ResourceManager.GetString("ApplicationStarted", resourceCulture);
            }
        }
        
        public static string AutoRunErr1 {
            get {
                return ResourceManager.GetString("AutoRunErr1", resourceCulture);
            }
        }
        
        public static string AutoRunErr2 {
            get {
                return ResourceManager.GetString("AutoRunErr2", resourceCulture);
            }
        }
        
        public static string BackupSkipped {
            get {
                return ResourceManager.GetString("BackupSkipped", resourceCulture);
            }
        }
        
        public static string BackupSkippedSuspended {
            get {
                return ResourceManager.GetString("BackupSkippedSuspended", resourceCulture);
            }
        }
        
        public static string BannerDownloadError {
            get {
                return ResourceManager.GetString("BannerDownloadError", resourceCulture);
            }
        }
        
        public static string ChangesSearchDiskSpace {
            get {
                return ResourceManager.GetString("ChangesSearchDiskSpace", resourceCulture);
            }
        }
        
        public static string Cnt1 {
            get {
                return ResourceManager.GetString("Cnt1", resourceCulture);
            }
        }
        
        public static string Cnt2 {
            get {
                return ResourceManager.GetString("Cnt2", resourceCulture);
            }
        }
        
        public static string ConnectedToService {
            get {
                return ResourceManager.GetString("ConnectedToService", resourceCulture);
            }
        }
        
        public static string ContactUs {
            get {
                return ResourceManager.GetString("ContactUs", resourceCulture);
            }
        }
        
        public static string CouldNotConnectToService {
            get {
                return ResourceManager.GetString("CouldNotConnectToService", resourceCulture);
            }
        }
        
        public static string CouldNotConnectToService1 {
            get {
                return ResourceManager.GetString("CouldNotConnectToService1", resourceCulture);
            }
        }
        
        public static string CouldNotParseClientID {
            get {
                return ResourceManager.GetString("CouldNotParseClientID", resourceCulture);
            }
        }
        
        public static string CouldNotSaveClientID {
            get {
                return ResourceManager.GetString("CouldNotSaveClientID", resourceCulture);
            }
        }
        
        public static string CouldNotSchedule {
            get {
                return ResourceManager.GetString("CouldNotSchedule", resourceCulture);
            }
        }
        
        public static string DbErr1 {
            get {
                return ResourceManager.GetString("DbErr1", resourceCulture);
            }
        }
        
        public static string DbErr2 {
            get {
                return ResourceManager.GetString("DbErr2", resourceCulture);
            }
        }
        
        public static string DestFldNotAvail {
            get {
                return ResourceManager.GetString("DestFldNotAvail", resourceCulture);
            }
        }
        
        public static string DestFldNotAvail2 {
            get {
                return ResourceManager.GetString("DestFldNotAvail2", resourceCulture);
            }
        }
        
        public static string ErrorRetrievingSourceFolder {
            get {
                return ResourceManager.GetString("ErrorRetrievingSourceFolder", resourceCulture);
            }
        }
        
        public static string FailedToDisableIndexing {
            get {
                return ResourceManager.GetString("FailedToDisableIndexing", resourceCulture);
            }
        }
        
        public static string FileDeleteCountLimitation {
            get {
                return ResourceManager.GetString("FileDeleteCountLimitation", resourceCulture);
            }
        }
        
        public static string FileDeleteSpaceLimitation {
            get {
                return ResourceManager.GetString("FileDeleteSpaceLimitation", resourceCulture);
            }
        }
        
        public static string FreeEditionOL2000 {
            get {
                return ResourceManager.GetString("FreeEditionOL2000", resourceCulture);
            }
        }
        
        public static string IndexingCriticalFailure {
            get {
                return ResourceManager.GetString("IndexingCriticalFailure", resourceCulture);
            }
        }
        
        public static string LostConnectionToService {
            get {
                return ResourceManager.GetString("LostConnectionToService", resourceCulture);
            }
        }
        
        public static string ModifiedItemCopyDiskSpace {
            get {
                return ResourceManager.GetString("ModifiedItemCopyDiskSpace", resourceCulture);
            }
        }
        
        public static string NewItemCopyDiskSpace {
            get {
                return ResourceManager.GetString("NewItemCopyDiskSpace", resourceCulture);
            }
        }
        
        public static string NoConnectionToService {
            get {
                return ResourceManager.GetString("NoConnectionToService", resourceCulture);
            }
        }
        
        public static string NoOutlookOrNotDefault {
            get {
                return ResourceManager.GetString("NoOutlookOrNotDefault", resourceCulture);
            }
        }
        
        public static string NoOutlookOrNotDefaultMsgBox {
            get {
                return ResourceManager.GetString("NoOutlookOrNotDefaultMsgBox", resourceCulture);
            }
        }
        
        public static string NoOutlookOrNotDefaultMsgBoxTitle {
            get {
                return ResourceManager.GetString("NoOutlookOrNotDefaultMsgBoxTitle", resourceCulture);
            }
        }
        
        public static string NoOutlookProfile {
            get {
                return ResourceManager.GetString("NoOutlookProfile", resourceCulture);
            }
        }
        
        public static string NoRedemption {
            get {
                return ResourceManager.GetString("NoRedemption", resourceCulture);
            }
        }
        
        public static string NoRedemptionMsgBox {
            get {
                return ResourceManager.GetString("NoRedemptionMsgBox", resourceCulture);
            }
        }
        
        public static string NoRedemptionMsgBoxTitle {
            get {
                return ResourceManager.GetString("NoRedemptionMsgBoxTitle", resourceCulture);
            }
        }
        
        public static string NoStores {
            get {
                return ResourceManager.GetString("NoStores", resourceCulture);
            }
        }
        
        public static string Opt1 {
            get {
                return ResourceManager.GetString("Opt1", resourceCulture);
            }
        }
        
        public static string Opt2 {
            get {
                return ResourceManager.GetString("Opt2", resourceCulture);
            }
        }
        
        public static string Opt3 {
            get {
                return ResourceManager.GetString("Opt3", resourceCulture);
            }
        }
        
        public static string Opt4 {
            get {
                return ResourceManager.GetString("Opt4", resourceCulture);
            }
        }
        
        public static string OutlookFolderCopyDiskSpace {
            get {
                return ResourceManager.GetString("OutlookFolderCopyDiskSpace", resourceCulture);
            }
        }
        
        public static string ParseMilitaryErr {
            get {
                return ResourceManager.GetString("ParseMilitaryErr", resourceCulture);
            }
        }
        
        public static string PortNotPossitiveNumber {
            get {
                return ResourceManager.GetString("PortNotPossitiveNumber", resourceCulture);
            }
        }
        
        public static string PrblReportFailed {
            get {
                return ResourceManager.GetString("PrblReportFailed", resourceCulture);
            }
        }
        
        public static string PrblReportSubject {
            get {
                return ResourceManager.GetString("PrblReportSubject", resourceCulture);
            }
        }
        
        public static string RDOFolderCopy1 {
            get {
                return ResourceManager.GetString("RDOFolderCopy1", resourceCulture);
            }
        }
        
        public static string RegistryOpenError {
            get {
                return ResourceManager.GetString("RegistryOpenError", resourceCulture);
            }
        }
        
        public static string RegistryOpenSecurityError {
            get {
                return ResourceManager.GetString("RegistryOpenSecurityError", resourceCulture);
            }
        }
        
        public static string RetrievedID {
            get {
                return ResourceManager.GetString("RetrievedID", resourceCulture);
            }
        }
        
        public static string ServiceConnectionLicenseError {
            get {
                return ResourceManager.GetString("ServiceConnectionLicenseError", resourceCulture);
            }
        }
        
        public static string ServiceConnectionLicensesExceeded {
            get {
                return ResourceManager.GetString("ServiceConnectionLicensesExceeded", resourceCulture);
            }
        }
        
        public static string ServiceConnectionTrialOver {
            get {
                return ResourceManager.GetString("ServiceConnectionTrialOver", resourceCulture);
            }
        }
        
        public static string ServiceNoActivationModule {
            get {
                return ResourceManager.GetString("ServiceNoActivationModule", resourceCulture);
            }
        }
        
        public static string SettingsErr1 {
            get {
                return ResourceManager.GetString("SettingsErr1", resourceCulture);
            }
        }
        
        public static string SettingsErr2 {
            get {
                return ResourceManager.GetString("SettingsErr2", resourceCulture);
            }
        }
        
        public static string SettingsErr3 {
            get {
                return ResourceManager.GetString("SettingsErr3", resourceCulture);
            }
        }
        
        public static string SettingsReadError {
            get {
                return ResourceManager.GetString("SettingsReadError", resourceCulture);
            }
        }
        
        public static string ShadowCopyError {
            get {
                return ResourceManager.GetString("ShadowCopyError", resourceCulture);
            }
        }
        
        public static string SlowConnectionDialogTimeout {
            get {
                return ResourceManager.GetString("SlowConnectionDialogTimeout", resourceCulture);
            }
        }
        
        public static string SlowConnectionReport {
            get {
                return ResourceManager.GetString("SlowConnectionReport", resourceCulture);
            }
        }
        
        public static string SlowConnectionReportShort {
            get {
                return ResourceManager.GetString("SlowConnectionReportShort", resourceCulture);
            }
        }
        
        public static string SrcDstPathConflict {
            get {
                return ResourceManager.GetString("SrcDstPathConflict", resourceCulture);
            }
        }
        
        public static string SrcPathErr {
            get {
                return ResourceManager.GetString("SrcPathErr", resourceCulture);
            }
        }
        
        public static string Stats1 {
            get {
                return ResourceManager.GetString("Stats1", resourceCulture);
            }
        }
        
        public static string Stats2 {
            get {
                return ResourceManager.GetString("Stats2", resourceCulture);
            }
        }
        
        public static string Stats3 {
            get {
                return ResourceManager.GetString("Stats3", resourceCulture);
            }
        }
        
        public static string StoragesNewBackup {
            get {
                return ResourceManager.GetString("StoragesNewBackup", resourceCulture);
            }
        }
        
        public static string StoragesPaired {
            get {
                return ResourceManager.GetString("StoragesPaired", resourceCulture);
            }
        }
        
        public static string StoreFailed {
            get {
                return ResourceManager.GetString("StoreFailed", resourceCulture);
            }
        }
        
        public static string StoreFileNotFound {
            get {
                return ResourceManager.GetString("StoreFileNotFound", resourceCulture);
            }
        }
        
        public static string StoreHlp1 {
            get {
                return ResourceManager.GetString("StoreHlp1", resourceCulture);
            }
        }
        
        public static string StoreHlp10 {
            get {
                return ResourceManager.GetString("StoreHlp10", resourceCulture);
            }
        }
        
        public static string StoreHlp11 {
            get {
                return ResourceManager.GetString("StoreHlp11", resourceCulture);
            }
        }
        
        public static string StoreHlp2 {
            get {
                return ResourceManager.GetString("StoreHlp2", resourceCulture);
            }
        }
        
        public static string StoreHlp3 {
            get {
                return ResourceManager.GetString("StoreHlp3", resourceCulture);
            }
        }
        
        public static string StoreHlp4 {
            get {
                return ResourceManager.GetString("StoreHlp4", resourceCulture);
            }
        }
        
        public static string StoreHlp5 {
            get {
                return ResourceManager.GetString("StoreHlp5", resourceCulture);
            }
        }
        
        public static string StoreHlp6 {
            get {
                return ResourceManager.GetString("StoreHlp6", resourceCulture);
            }
        }
        
        public static string StoreHlp7 {
            get {
                return ResourceManager.GetString("StoreHlp7", resourceCulture);
            }
        }
        
        public static string StoreHlp8 {
            get {
                return ResourceManager.GetString("StoreHlp8", resourceCulture);
            }
        }
        
        public static string StoreHlp9 {
            get {
                return ResourceManager.GetString("StoreHlp9", resourceCulture);
            }
        }
        
        public static string StoreNotAvail {
            get {
                return ResourceManager.GetString("StoreNotAvail", resourceCulture);
            }
        }
        
        public static string StorePathInvalid {
            get {
                return ResourceManager.GetString("StorePathInvalid", resourceCulture);
            }
        }
        
        public static string StorePathIsIncorrect {
            get {
                return ResourceManager.GetString("StorePathIsIncorrect", resourceCulture);
            }
        }
        
        public static string StorePathNoRead {
            get {
                return ResourceManager.GetString("StorePathNoRead", resourceCulture);
            }
        }
        
        public static string StorePathNoWrite {
            get {
                return ResourceManager.GetString("StorePathNoWrite", resourceCulture);
            }
        }
        
        public static string SyncDeletedFolderFailed {
            get {
                return ResourceManager.GetString("SyncDeletedFolderFailed", resourceCulture);
            }
        }
        
        public static string SyncEnded1 {
            get {
                return ResourceManager.GetString("SyncEnded1", resourceCulture);
            }
        }
        
        public static string SyncEnded2 {
            get {
                return ResourceManager.GetString("SyncEnded2", resourceCulture);
            }
        }
        
        public static string SyncEnded3 {
            get {
                return ResourceManager.GetString("SyncEnded3", resourceCulture);
            }
        }
        
        public static string SyncEnded4 {
            get {
                return ResourceManager.GetString("SyncEnded4", resourceCulture);
            }
        }
        
        public static string SyncStarted {
            get {
                return ResourceManager.GetString("SyncStarted", resourceCulture);
            }
        }
        
        public static string TimeParseError {
            get {
                return ResourceManager.GetString("TimeParseError", resourceCulture);
            }
        }
        
        public static string UnableToStartSync {
            get {
                return ResourceManager.GetString("UnableToStartSync", resourceCulture);
            }
        }
        
        public static string ValidationStatsFailure {
            get {
                return ResourceManager.GetString("ValidationStatsFailure", resourceCulture);
            }
        }
        
        public static string ValidationStatsSuccess {
            get {
                return ResourceManager.GetString("ValidationStatsSuccess", resourceCulture);
            }
        }
    }
}
