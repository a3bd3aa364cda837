/*
 * Applies a stored language setting to the process culture, limited to a fixed list of culture
 * names. The stored value is the "local"/"language" setting, read through SettingsDB. It is
 * compared with the current thread's culture name, and a change is made only when the two differ.
 * Names that are not in the list are rejected. Otherwise both the default culture and the default
 * UI culture for threads are set.
 */
using System.Globalization;
using System.Resources;
using System.Threading;
using Communicator.Database;

namespace Communicator.Helper
{
    public class LanguageHelper
    {
        public static void CheckCurrentLanguage()
        {
            SettingsDB settingsDB = new SettingsDB();
            var model = settingsDB.GetModelBySectionAndName("local", "language");
            CultureInfo currentCultureInfo = Thread.CurrentThread.CurrentCulture;
            if (model != null)
            {
                var dbLanguage = model.GetValue();
                // The comparison uses culture names, so a stored "de" differs from a current
                // "de-DE" and triggers a change.
                if (dbLanguage != currentCultureInfo.ToString())
                {
                    ChangeLanguage(model.GetValue());
                }
            }
        }

        public static bool ChangeLanguage(string LanguageString)
        {
            // An unsupported name returns false and leaves the culture settings as they were.
            if (!isSupportedLanguage(LanguageString)) { return false; }
            CultureInfo culture = new CultureInfo(LanguageString);
            // These defaults apply to threads that have not set their own culture.
            CultureInfo.DefaultThreadCurrentCulture = culture;
            CultureInfo.DefaultThreadCurrentUICulture = culture;

            return true;
        }

        /// <summary>
        /// A new array is built on every call, including once per isSupportedLanguage check.
        /// </summary>
        public static CultureInfo[] GetSupportedLanguages()
        {
            var supportedLanguages = new CultureInfo[]
            {
                new CultureInfo("en"),
                new CultureInfo("en-US"),
                new CultureInfo("en-GB"),
                new CultureInfo("de"),
                new CultureInfo("de-DE"),
                new CultureInfo("fr"),
                new CultureInfo("fr-FR"),
                new CultureInfo("pt"),
                new CultureInfo("pt-BR"),
                new CultureInfo("es"),
                new CultureInfo("es-ES"),
                new CultureInfo("tr"),
                new CultureInfo("tr-TR"),
                new CultureInfo("ar"),
                new CultureInfo("ar-SA"),
            };
            return supportedLanguages;
        }

        public static bool isSupportedLanguage(string languageString)
        {
            var supported = GetSupportedLanguages();
            foreach (var item in supported)
            {
                // This is an exact, case-sensitive match against culture names, so "de-DE" passes
                // and "de-de" is rejected.
                if (item.ToString().Equals(languageString))
                {
                    return true;
                }
            }
            return false;
        }
    }
}
