/*
 * Opens a support redirector page whose query string carries the machine's product number, locale,
 * product-line group and an optional follow-on URL. Main reads the follow-on URL and a context tag
 * from the arguments, reads the test-mode flag from the registry, then calls launchURL. launchURL
 * gets the product number from WMI, the locale from the registry or the user's nation setting, and
 * the product line from the registry, then trims and escapes values and starts the assembled URL.
 * In test mode, registry values can replace the redirector address, product number and country.
 * Most helpers catch their own failures and return an empty or default string, so a missing
 * registry key changes the URL instead of stopping the program.
 */
using System;
using System.Diagnostics;
using Microsoft.Win32;
using System.Management;
using ZalmeRa;


namespace ZalmeRa
{
    class Program
    {
        /// <summary>
        /// Product group sent as GBU. launchURL sets it from the product-line code and leaves it
        /// empty when no rule matches; being static, a value set by one call stays for later calls.
        /// </summary>
        public static string gbu = "";
        /// <summary>
        /// Default context sent as ContextInfo; Main replaces it with the only argument, or with
        /// the second when two or more are given.
        /// </summary>
        public static string contextTag = "ExternalHDD";
        /// <summary>
        /// Set once in Main before launchURL runs; launchURL and the registry helpers read it to
        /// decide whether test overrides apply.
        /// </summary>
        public  static bool TestMode;

        static void Main(string[] args)
        {
            CommonVariables commonVars = new CommonVariables();
            commonVars.windir = Environment.ExpandEnvironmentVariables("%WinDir%");
            commonVars.programFiles = Environment.ExpandEnvironmentVariables("%ProgramFiles%");
            commonVars.programFilesx86 = Environment.ExpandEnvironmentVariables("%ProgramFiles(x86)%");

            commonVars.HPScriptLocation = commonVars.windir + @"\Help\OEM\scripts";
            string nextURL = "";
            // With one argument, it is the context tag. With two or more, the first is the
            // follow-on URL and the second the context tag, whether or not the first starts with
            // http; extra arguments are ignored.
            if (args.Length > 0)
            {
                if (args.Length > 1 && args[0].ToLower().StartsWith("http"))
                {
                    nextURL = args[0];
                }
                else if (args.Length > 1)
                {
                    nextURL = args[0];
                }
                else
                {
                    contextTag = args[0];
                }

                if (args.Length > 1)
                {
                    contextTag = args[1];
                }
            }
            TestMode = GetTestModeSetting();

            // Any exception escaping launchURL is swallowed, so the program exits quietly.
            try
            {
                launchURL(nextURL, contextTag);
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// Builds the redirector query string from machine data and opens it; contextInfo is the
        /// tag from Main, and nextURL may hold %localeID% and %PROD_NUM% placeholders.
        /// </summary>
        public static void launchURL(string nextURL, string contextInfo)
        {
            string prosSource = "DORDALIO";					
            string redirectorURL54 = "http://redirector.example/helpandsupport/cpc/cpcRedirectorPage.asp";
            string prodNum = "";
            string prodCountry = "us";
            string prodLang = "en";
            string prodLocale = "";
            string nextURLEncoded = "";
            string encodedProdNum = "";
            string productLine2CharCode = "";
           

            // A test redirector address replaces the default only when the registry holds a
            // non-empty one.
            if (TestMode)
            {
                string tURL = String.Empty;
                tURL = getTestRedirectorURL();
                if (tURL != "")
                {
                    redirectorURL54 = tURL;
                }
            }

            // Map the two-letter product-line code to GBU: KV gives NPC, 6J gives CPC, and in test
            // mode AN also gives NPC when nothing else matched.
            productLine2CharCode = ProductLine2LetterCode;

            if (productLine2CharCode == "KV")
            {
                gbu = "NPC";
            }
            else if (productLine2CharCode == "6J")
            {
                gbu = "CPC";
            }
            if (TestMode && gbu == "" && productLine2CharCode == "AN")
            {
                gbu = "NPC";
            }

            // A failure anywhere in this block skips the rest of it: values already assigned stay,
            // the others keep their defaults (us, en), and NextURL is sent empty.
            try
            {
                prodNum = getProductNumber();
                encodedProdNum = editedProdNum(prodNum);
                prodLocale = getLocale();
                // The locale is expected as xx-yy: for en-us, prodLang becomes en and prodCountry
                // becomes us.
                prodLang = prodLocale.Substring(0, 2);
                prodCountry = prodLocale.Substring(3, 2);

                if (TestMode)
                {
                    String testLanguage = "";
                    testLanguage = getTestLanguage();
                    // Only the country comes from the test language; for fr-ca the country becomes
                    // ca while the language stays as taken from prodLocale.
                    if (testLanguage != "" && testLanguage != "False")
                    {
                        prodCountry = testLanguage.Substring(3, 2);
                    }
                }
                // Placeholders are filled before escaping, so their values are escaped along with
                // the rest of the follow-on URL.
                nextURL = nextURL.Replace("%localeID%",prodLocale);
                nextURL = nextURL.Replace("%PROD_NUM%",encodedProdNum);
                nextURLEncoded = encodeURL(nextURL);
            }
            catch (Exception ex)
            {

            }

            try
            {
                // Brand is always sent empty, and contextInfo goes in as given without escaping;
                // only NextURL is escaped.
                String qsIPD = redirectorURL54 +
                "?Brand=" +
                "&Model=" + encodedProdNum +
                "&Country=" + prodCountry +
                "&Lang=" + prodLang +
                "&ContextInfo=" + contextInfo +
                "&Source=" + prosSource +
                "&GBU=" + gbu +
                "&NextURL=" + nextURLEncoded;

                // Hands the assembled URL to Process.Start to be opened.
                System.Diagnostics.Process.Start(qsIPD);
            }
            catch (Exception ex)
            {

            }
        }

        public static string getProductNumber()
        {
            string prodNum = string.Empty;
            // In test mode, a non-empty simulated number from the registry skips the WMI query.
            if (TestMode)
            {
                prodNum = getSimulateProdNumFromReg();
            }
            if (prodNum == string.Empty)
            {
                try
                {
                    ManagementObjectCollection mgmtObjectCol = wmiCall("wmi", "Select * from MS_SystemInformation WHERE SystemManufacturer='Velvito-Calmelix'");
                    // If several objects match, the last one's SystemSKU wins. A null collection
                    // from wmiCall throws here and is caught, leaving prodNum empty.
                    foreach (ManagementObject queryObj in mgmtObjectCol)
                    {
                        prodNum = queryObj["SystemSKU"].ToString();
                    }
                }
                catch (Exception ex)
                {
                }
            }
            return prodNum;
        }

        /// <summary>
        /// Cuts the string at its first "(" and escapes only spaces and #; null or empty input
        /// gives "". Example: "Model 12 (A)" becomes "Model%2012%20", with the space before the
        /// bracket kept and escaped.
        /// </summary>
        private static string convert(String str)
        {
            if (str != null && !str.Equals(""))
            {
                int countStart = str.IndexOf("(");
                if (countStart >= 0)
                {
                    str = str.Substring(0, countStart);
                }
                str = str.Replace(" ", "%20");
                str = str.Replace("#", "%23");


            }
            else
            {
                str = "";
            }
            return str;
        }



        /// <summary>
        /// Returns a locale such as en-us, taken from the registry test override when set and
        /// otherwise from the user's nation; any failure gives en-US.
        /// </summary>
        internal static string getLocale()
        {
            try
            {
                string strKey;
                string testLanguage;
                RegistryKey rk;
                // set64BitPath inserts Wow6432Node\ when the 32-bit view of the key exists.
                strKey = "Software\\" + set64BitPath() + "Velvito-Calmelix\\HPActiveSupport\\HPHC";
                rk = Registry.LocalMachine.OpenSubKey(strKey);
                // A missing key leaves rk null, so this throws and the method returns en-US
                // without consulting the user's nation setting.
                testLanguage = ((string)(rk.GetValue("test_lang", "")));
                // Only an empty or "False" override falls back to LangCountry, which returns the
                // lower-cased locale name of the user's nation.
                if (testLanguage == "" || testLanguage == "False")
                {
                    LangCountry lc = new LangCountry();
                    testLanguage = lc.GetLangCountryCode();
                }
                return testLanguage;
            }

            catch (Exception ex)
            {
                return "en-US";
            }
        }

        public static ManagementObjectCollection wmiCall(string svr, string query)
        {
            try
            {
                // svr names the namespace under root, so "wmi" targets root\wmi on the local
                // machine; failures while building or running the query return null.
                ManagementScope scope = new ManagementScope(@"\\localhost\root\" + svr);
                ObjectQuery sq = new ObjectQuery(query);
                ManagementObjectSearcher mob = new ManagementObjectSearcher(scope, sq);
                return mob.Get();
            }
            catch (Exception e)
            {
                return null;
            }
        }



        public static string editedProdNum(string inValue)
        {
            // Characters are checked in array order, not by position: the first listed character
            // found past index 0 cuts the string there and ends the loop. "AB12#X" gives "AB12",
            // while "A B?C" is cut at ? first and gives "A B". A match at index 0 is ignored.
            string[] punct = new[] { "?", "=", "&", "+", " ", "#" };
            for (int i = 0; i < 6; i++)
            {
                int j = inValue.IndexOf(punct[i]);
                if (j > 0)
                {
                    inValue = inValue.Substring(0, j);
                    break;
                }
            }
            return inValue;
        }

        public static bool GetTestModeSetting()
        {
            string tMode = string.Empty;
            RegistryKey rk;
            string strKey;

            strKey = "Software\\" + set64BitPath() + "Velvito-Calmelix\\CPSS\\ActiveCheck";
            rk = Registry.LocalMachine.OpenSubKey(strKey);
            // Test mode is on only when debug is exactly the string true; other casing, other
            // values, or a missing key or value all give false.
            if (rk != null && rk.GetValue("debug") != null)
            {
                if (((string)rk.GetValue("debug")) == "true")
                {
                    return true;
                }
                else
                    return false;
            }
            else
                return false;
        }


        private static string getSimulateProdNumFromReg()
        {
            try
            {
                string strKey;
                RegistryKey rk;

                strKey = "Software\\" + set64BitPath() + "Velvito-Calmelix\\HPActiveSupport";
                rk = Registry.LocalMachine.OpenSubKey(strKey);

                // A missing key leaves rk null and throws, so this returns an empty string and
                // getProductNumber falls back to WMI.
                return ((string)(rk.GetValue("SimulateProdNum", "")));

            }
            catch (Exception ex)
            {
                return string.Empty;
            }
        }

        private static string getTestRedirectorURL()
        {
            RegistryKey rk;
            String strKey;

            try
            {
                strKey = "Software\\" + set64BitPath() + "Velvito-Calmelix\\HPActiveSupport";
                rk = Registry.LocalMachine.OpenSubKey(strKey);
                // An empty result keeps the default redirector address in launchURL.
                return ((string)(rk.GetValue("TestRedirectorURL", "")));
            }
            catch
            {
                return "";
            }
        }

        private static string set64BitPath()
        {
            try
            {
                string strPath;
                strPath = "";
                // The key's existence alone selects the Wow6432Node prefix; unlike Set64BitPath,
                // no Version value is needed.
                RegistryKey rkTest = Registry.LocalMachine.OpenSubKey("Software\\Wow6432Node\\Velvito-Calmelix\\HPActiveSupport");
                if (rkTest != null)
                {
                    strPath = "Wow6432Node\\";
                }
                return strPath;
            }
            catch
            {
                return "";
            }
        }

        private static string getTestLanguage()
        {
            try
            {
                // HKLM\SOFTWARE\Wow6432Node\Velvito-Calmelix\HPActiveSupport\HPHC
                string testLanguage = "";
                // Reads the Wow6432Node path directly, without set64BitPath; a missing key or
                // value throws and returns "", which launchURL treats as no override.
                RegistryKey rkTest = Registry.LocalMachine.OpenSubKey("Software\\Wow6432Node\\Velvito-Calmelix\\HPActiveSupport\\HPHC");
                testLanguage = rkTest.GetValue("test_lang").ToString();
                rkTest.Close();
                return testLanguage;
            }
            catch
            {
                return "";
            }
        }
        public static string encodeURL(string inValue)
        {
            // Escapes only these six characters and leaves % as it is; because each replacement
            // adds only % and hex digits, nothing is escaped twice. Example: "a b&c" becomes
            // "a%20b%26c".
            inValue = inValue.Replace("?", "%3f");
            inValue = inValue.Replace("=", "%3d");
            inValue = inValue.Replace("&", "%26");
            inValue = inValue.Replace("+", "%2b");
            inValue = inValue.Replace(" ", "%20");
            inValue = inValue.Replace("#", "%23");
            return inValue;
        }

        public static string ProductLine2LetterCode
        {
            get
            {
                string pl = string.Empty;
                try
                {
                    // A missing key makes OpenSubKey return null, so GetValue throws and the
                    // property yields UN.
                    pl = (String)Registry.LocalMachine.OpenSubKey("Software\\" + Set64BitPath() + "Velvito-Calmelix\\HPActiveSupport").GetValue("ProductLine", "");
                }
                catch
                {
                    return "UN";
                }
                // A case-insensitive name match maps to 6J before the positional rule below is
                // tried.
                if (pl.ToLower().Contains("TouchSmart".ToLower()))
                    return "6J";
                // Otherwise the code is the two characters at index 9 and 10, upper-cased, which
                // needs at least 11 characters: "abcdefghikvz" gives KV, and 10 or fewer
                // characters give UN.
                if (pl.Length > 10)
                    return pl.Substring(9, 2).ToUpper();
                return "UN";
            }
        }

        public static string Set64BitPath()
        {
            try
            {
                string strPath = "";
                // Both the Wow6432Node key and its Version value must exist before the 32-bit path
                // is used; otherwise registry paths use the native location.
                if (Registry.LocalMachine.OpenSubKey("Software\\Wow6432Node\\Velvito-Calmelix\\HPActiveSupport") != null
                    && Registry.LocalMachine.OpenSubKey("Software\\Wow6432Node\\Velvito-Calmelix\\HPActiveSupport").GetValue("Version", null) != null)
                {
                    strPath = "Wow6432Node\\";
                }

                return strPath;
            }
            catch
            {
                return "";
            }
        }

    }
}
