namespace JaldaRel.Helpers.Texts {
    /// <summary>
    ///   Класс ресурсов со строгой типизацией для поиска локализованных строк и пр.
    /// </summary>
    // Этот класс создан автоматически классом StronglyTypedResourceBuilder
    // с помощью такого средства, как ResGen или Visual Studio.
    // Чтобы добавить или удалить член, измените файл .ResX и снова запустите ResGen
    // с параметром BuildingInVisualStudio=true или перестройте свой проект VS.
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    public class FormMain {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal FormMain() {
        }
        
        /// <summary>
        ///   Возвращает кэшированный экземпляр ResourceManager, использованный этим классом.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        public static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("JaldaRel.Helpers.Texts.FormMain", typeof(FormMain).Assembly);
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
        
        public static string AboutMenuItemText {
            get {
                return ResourceManager.GetString("AboutMenuItemText", resourceCulture);
            }
        }
        
        public static string AboutMenuItemTextEnterprise {
            get {
                return ResourceManager.GetString("AboutMenuItemTextEnterprise", resourceCulture);
            }
        }
        
        public static string ActivateMenuItemText {
            get {
                return ResourceManager.GetString("ActivateMenuItemText", resourceCulture);
            }
        }
        
        public static string BallonTipTitle {
            get {
                return ResourceManager.GetString("BallonTipTitle", resourceCulture);
            }
        }
        
        public static string BalloonTipText {
            get {
                return ResourceManager.GetString("BalloonTipText", resourceCulture);
            }
        }
        
        public static string BalloonTipTextSuspended {
            get {
                return ResourceManager.GetString("BalloonTipTextSuspended", resourceCulture);
            }
        }
        
        public static string BalloonTipTitleSuspended {
            get {
                return ResourceManager.GetString("BalloonTipTitleSuspended", resourceCulture);
            }
        }
        
        public static string BreakBackupMenuItemText {
            get {
                return ResourceManager.GetString("BreakBackupMenuItemText", resourceCulture);
            }
        }
        
        public static string ExitMenuItemText {
            get {
                return ResourceManager.GetString("ExitMenuItemText", resourceCulture);
            }
        }
        
        public static string GoEnterpriseMenuItemText {
            get {
                return ResourceManager.GetString("GoEnterpriseMenuItemText", resourceCulture);
            }
        }
        
        public static string HelpMenuItemText {
            get {
                return ResourceManager.GetString("HelpMenuItemText", resourceCulture);
            }
        }
        
        public static string HowToRestoreMenuItemText {
            get {
                return ResourceManager.GetString("HowToRestoreMenuItemText", resourceCulture);
            }
        }
        
        public static string OpenSettingsMenuItemText {
            get {
                return ResourceManager.GetString("OpenSettingsMenuItemText", resourceCulture);
            }
        }
        
        public static string RemoveIconMenuItemText {
            get {
                return ResourceManager.GetString("RemoveIconMenuItemText", resourceCulture);
            }
        }
        
        public static string ReportMenuItemText {
            get {
                return ResourceManager.GetString("ReportMenuItemText", resourceCulture);
            }
        }
        
        public static string StartBackupMenuItemText {
            get {
                return ResourceManager.GetString("StartBackupMenuItemText", resourceCulture);
            }
        }
        
        public static string SuspendMenuItemText {
            get {
                return ResourceManager.GetString("SuspendMenuItemText", resourceCulture);
            }
        }
        
        public static string UpdateMenuItemText {
            get {
                return ResourceManager.GetString("UpdateMenuItemText", resourceCulture);
            }
        }
    }
}
