/*
 * Chooses the UI language from a registry value named Lang, read first from the machine hive and
 * then from the user hive, with EN as the fallback. SetLanguage applies it by setting the Culture
 * of each resource text class. GetCurrentLanguageCulture turns it into a CultureInfo, and
 * CurrentLanguage maps it to SupportedLanguages. Each method repeats the same registry lookup on
 * its own.
 */
using System;
using System.Globalization;
using System.Threading;

using JaldaRel.Log;
using JaldaRel.Texts;

namespace JaldaRel.Helpers
{
    public static class LanguageHelper
    {
        public static void SetLanguage()
        {
            try
            {
                object lang = string.Empty;

                // In RegistryHelper, hive 0 maps to LocalMachine and 1 to CurrentUser, so a
                // machine-wide setting overrides the user's. A key that exists without the value
                // returns false, so the user hive is still tried.
                if (!RegistryHelper.ReadRegistryValue(0, @"Software\\braveBex\\Ost2", "Lang", ref lang))
                    if (!RegistryHelper.ReadRegistryValue(1, @"Software\\braveBex\\Ost2", "Lang", ref lang))
                        lang = "EN";

                string languageId = lang.ToString();

                // Matching is exact and case-sensitive: only these four codes change cultures, and
                // EN, lowercase codes or anything else leave every resource class on its default
                // culture. A resource class follows the choice only if it is set here, so a new
                // text class needs its own line. Passing false to CultureInfo ignores the user's
                // regional overrides.
                if (languageId == "DE" || languageId == "FR" || languageId == "ES" || languageId == "IT")
                {
                    AboutTexts.Culture = new CultureInfo(lang.ToString().ToLower(), false);
                    CommandLineTexts.Culture = new CultureInfo(lang.ToString().ToLower(), false);
                    FormConvertTexts.Culture = new CultureInfo(lang.ToString().ToLower(), false);
                    FormFolderSelectionTexts.Culture = new CultureInfo(lang.ToString().ToLower(), false);
                    FormLogonTexts.Culture = new CultureInfo(lang.ToString().ToLower(), false);
                    FormMainTexts.Culture = new CultureInfo(lang.ToString().ToLower(), false);
                    FormMessageTexts.Culture = new CultureInfo(lang.ToString().ToLower(), false);
                    FormNotConnectedFilesTexts.Culture = new CultureInfo(lang.ToString().ToLower(), false);
                    FormOptionsTexts.Culture = new CultureInfo(lang.ToString().ToLower(), false);
                    FormScanDialogTexts.Culture = new CultureInfo(lang.ToString().ToLower(), false);
                    FormSyncOutlookListTexts.Culture = new CultureInfo(lang.ToString().ToLower(), false);
                    Warnings.Culture = new CultureInfo(lang.ToString().ToLower(), false);
                    JaldaRel.Texts.Ads.AdText.Culture = new CultureInfo(lang.ToString().ToLower(), false);
                    FormFreeVersionLimitation.Culture = new CultureInfo(lang.ToString().ToLower(), false);
                    JaldaRel.Texts.Ads.AdLink.Culture = new CultureInfo(lang.ToString().ToLower(), false);
                }
            }
            catch (Exception ex)
            {
                FTLog.Error(ex.Message);
            }
        }

        public static CultureInfo GetCurrentLanguageCulture()
        {
            try
            {
                object lang = string.Empty;

                if (!RegistryHelper.ReadRegistryValue(0, @"Software\\braveBex\\Ost2", "Lang", ref lang))
                    if (!RegistryHelper.ReadRegistryValue(1, @"Software\\braveBex\\Ost2", "Lang", ref lang))
                        lang = "EN";

                // Unlike SetLanguage, any stored code is accepted here: EN gives en and de gives
                // de. A name .NET does not recognise throws, and the current UI culture is
                // returned instead.
                return new CultureInfo(lang.ToString().ToLower(), false);
            }
            catch
            {
                return Thread.CurrentThread.CurrentUICulture;
            }
        }

        public static SupportedLanguages CurrentLanguage()
        {
            try
            {
                object lang = string.Empty;

                if (!RegistryHelper.ReadRegistryValue(0, @"Software\\braveBex\\Ost2", "Lang", ref lang))
                    if (!RegistryHelper.ReadRegistryValue(1, @"Software\\braveBex\\Ost2", "Lang", ref lang))
                        lang = "EN";

                // Uses the same case-sensitive codes as SetLanguage; an unknown code and any
                // exception both give English.
                switch (lang.ToString())
                {
                    case "DE":
                        return SupportedLanguages.German;

                    case "FR":
                        return SupportedLanguages.Franch;

                    case "ES":
                        return SupportedLanguages.Spanish;

                    case "IT":
                        return SupportedLanguages.Italian;

                    default:
                        return SupportedLanguages.English;
                }
            }
            catch (Exception ex)
            {
                JaldaRel.Log.FTLog.Error(ex.Message);
                return SupportedLanguages.English;
            }
        }
    }
}
