/*
 * Hands the password dialog its captions, button texts and labels as properties, each looking up
 * its key through one shared ResourceManager at every read, so the text follows the calling
 * thread's UI culture at that moment.
 */
namespace JaldaRel.Texts
{
    /// <summary>
    /// The texts of the password dialog (FormLogOn), from FormLogonTexts.resx.
    /// </summary>
    public static class FormLogonTexts
    {
        /// <summary>
        /// The base name must match the embedded resource's manifest name; if it does not, each
        /// GetString call throws MissingManifestResourceException, while a key that is absent from
        /// a resource set that was found gives null.
        /// </summary>
        private static readonly System.Resources.ResourceManager ResourceManager =
            new System.Resources.ResourceManager("JaldaRel.Helpers.Texts.FormLogonTexts", typeof(FormLogonTexts).Assembly);

        public static string Title => ResourceManager.GetString("Title");
        public static string FormTitleEnterprise => ResourceManager.GetString("FormTitleEnterprise");
        public static string ButtonOKText => ResourceManager.GetString("ButtonOKText");
        public static string ButtonCancelText => ResourceManager.GetString("ButtonCancelText");
        public static string CheckBoxSaveText => ResourceManager.GetString("CheckBoxSaveText");
        public static string LabelPasswordText => ResourceManager.GetString("LabelPasswordText");
        public static string LabelDescriptionText => ResourceManager.GetString("LabelDescriptionText");
        public static string LabelDescriptionSource => ResourceManager.GetString("LabelDescriptionSource");
        public static string LabelDescriptionDestination => ResourceManager.GetString("LabelDescriptionDestination");
    }
}
