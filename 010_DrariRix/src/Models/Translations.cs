namespace DrariRix.Models
{
    /// <summary>
    /// Values are static, so a setter on any instance changes the text for all instances.
    /// </summary>
    public class Translations
    {
        private static string defaultitle;
        private static string defaultloadingtext;

        public Translations()
        {
            // Defaults are applied only while unset, so a constructor never overwrites a value
            // assigned earlier.
            if (defaultitle == null)
            {
                defaultitle = "DORDALIO Updater";
            }

            if (defaultloadingtext == null)
            {
                defaultloadingtext = "Loading.....";
            }
        }

        public string ResourceTitle
        {
            get { return defaultitle; }
            set { defaultitle = value; }
        }

        public string LoadingText
        {
            get { return defaultloadingtext; }
            set { defaultloadingtext = value; }
        }
    }
}
