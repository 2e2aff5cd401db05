using System;
using System.Collections.Generic;
using System.IO;

namespace IXVEVO.SupportFramework.Localization
{
    /// <summary>
    /// The framework's UI texts by translation key, from the embedded Translations.txt ("key=text" lines). A key
    /// without a text is returned as it is.
    /// </summary>
    public class Translations
    {
        private static Translations _instance;
        private readonly Dictionary<string, string> _texts = new Dictionary<string, string>();

        public static Translations Instance
        {
            get { return _instance ?? (_instance = new Translations()); }
        }

        public Translations()
        {
            using (Stream s = typeof(Translations).Assembly.GetManifestResourceStream("IXVEVO.SupportFramework.Localization.Translations.txt"))
            using (StreamReader r = new StreamReader(s))
            {
                string line;
                while ((line = r.ReadLine()) != null)
                {
                    int eq = line.IndexOf('=');
                    if (eq > 0)
                        _texts[line.Substring(0, eq)] = line.Substring(eq + 1);
                }
            }
        }

        public string GetTranslationFromKey(string key)
        {
            string text;
            return key != null && _texts.TryGetValue(key, out text) ? text : key;
        }
    }
}
