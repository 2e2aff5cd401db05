/*
 * Gathers facts about the local Windows machine from WMI queries and registry values and returns
 * each one as a string. Every public getter catches its own failures and returns an empty string
 * or a fixed fallback instead of throwing. The board product, the computer-system name, the OS
 * language and the locale come from WMI. The country, default browser, redirect address and engine
 * version come from the registry. GetProductName and GetProductNumber share one static cached raw
 * name, so whichever runs first does the query and the other only parses the cache. The static
 * helpers can be called without an instance, and set64BitPath decides whether registry reads go
 * under the Wow6432Node branch.
 */
using System;
using System.Management;

namespace RenlaTra
{
    /// <summary>
    /// This class is responsible for accessing the machine information
    /// </summary>
    abstract class ILaunch
    {
        /// <summary>
        /// Raw Name value from Win32_ComputerSystemProduct, shared by every instance in the
        /// process. It stays empty until a query returns a non-empty name, so an empty result makes
        /// the next GetProductName or GetProductNumber call run the query again.
        /// </summary>
        private static string ComputerName = string.Empty;

        /// <summary>
        /// This method determines the System ID from the machine
        /// </summary>
        /// <returns>String of the system ID</returns>
        public string GetSystemID()
        {
            try
            {
                // Only the Product column of the first Win32_BaseBoard row is used, because the
                // break leaves the loop after one row. With no rows the result stays empty.
                ManagementObjectSearcher searcher = new ManagementObjectSearcher(@"Select Product  from Win32_BaseBoard");
                string systemID = string.Empty;
                try
                {
                    foreach (ManagementObject obj in searcher.Get())
                    {
                        systemID = obj["Product"].ToString();
                        break;
                    }
                    return systemID;
                }
                catch
                {
                    // The read can only fail before systemID is assigned, for example when Product
                    // is null and ToString throws, so this path returns an empty string.
                    return systemID;
                }
                finally
                {
                    // Runs on every path, including the returns from the try and catch blocks
                    // above, so the searcher is always disposed once it has been created.
                    searcher.Dispose();
                }
            }
            catch
            {
                // Catches anything thrown outside the inner block and returns empty, so callers
                // never see an exception from this getter.
                return String.Empty;
            }
        }

        /// <summary>
        /// This method determines the Product Name from the machine
        /// </summary>
        /// <returns>String of the product name</returns>
        public string GetProductName()
        {
            try
            {
                // The WMI query runs only while the static cache is empty. Otherwise the cached
                // raw name is parsed again, so the name and number getters always work from one
                // source string.
                if (string.IsNullOrEmpty(ComputerName))
                {
                    ManagementObjectSearcher searcher = new ManagementObjectSearcher(@"Select Name from Win32_ComputerSystemProduct");
                    string productName = string.Empty;
                    try
                    {
                        foreach (ManagementObject obj in searcher.Get())
                        {
                            // Only the first row's Name is used. A null Name makes ToString throw
                            // into the inner catch.
                            productName = obj["Name"].ToString();
                            break;
                        }
                        // The raw, unparsed string is cached so that GetProductNumber can later
                        // extract its own part from the same text.
                        ComputerName = productName;
                        return ParseProductName(productName);
                    }
                    catch
                    {
                        // A failure here can only happen before productName is assigned, so the
                        // caller gets an empty string and the cache stays empty.
                        return productName;
                    }
                    finally
                    {
                        searcher.Dispose();
                    }
                }
                else
                    return ParseProductName(ComputerName);
            }
            catch
            {
                return String.Empty;
            }
        }

        /// <summary>
        /// This method parses the product name
        /// </summary>
        /// <param name="productName">The full string of the product name</param>
        /// <returns>String of a parsed product name</returns>
        private string ParseProductName(string productName)
        {
            try
            {
                // Keeps only the text before the first opening parenthesis and then trims it.
                // Example: "Model X (AB123CD)" gives "Model X". A name without "(" is only
                // trimmed.
                if (productName.Contains("("))
                {
                    productName = productName.Substring(0, productName.IndexOf('('));
                    return productName.Trim();
                }
                return productName.Trim();
            }
            catch (Exception)
            {
                // Reached on null input, because Contains throws on a null instance. Returns
                // empty.
                return String.Empty;
            }

        }

        /// <summary>
        /// This method determines the Product Number from the machine
        /// </summary>
        /// <returns>String of the product number</returns>
        public string GetProductNumber()
        {
            try
            {
                // Same caching as GetProductName: the first of the two getters to run performs the
                // query and fills ComputerName, and later calls only parse it.
                if (string.IsNullOrEmpty(ComputerName))
                {
                    ManagementObjectSearcher searcher = new ManagementObjectSearcher(@"Select Name from Win32_ComputerSystemProduct");
                    string productNumber = string.Empty;
                    try
                    {
                        foreach (ManagementObject obj in searcher.Get())
                        {
                            productNumber = obj["Name"].ToString();
                            break;
                        }
                        ComputerName = productNumber;
                        // The cache holds the whole raw name, and ParseProductNumber picks out the
                        // bracketed part.
                        return ParseProductNumber(productNumber);
                    }
                    catch
                    {
                        return productNumber;
                    }
                    finally
                    {
                        searcher.Dispose();
                    }
                }
                else
                    return ParseProductNumber(ComputerName);
            }
            catch
            {
                return String.Empty;
            }
        }

        /// <summary>
        /// This method parses the product number
        /// </summary>
        /// <param name="productNumber">The full string of the product number</param>
        /// <returns>String of a parsed product number</returns>
        private string ParseProductNumber(string productNumber)
        {
            try
            {
                if (productNumber.Contains("("))
                {
                    // Takes the text strictly between the first "(" and the first ")". Example: in
                    // "Model X (AB123CD)", "(" is at index 8 and ")" at 16, so Substring(9, 16 - 8
                    // - 1 = 7) gives "AB123CD". If ")" is missing or comes before "(", the length
                    // is negative, Substring throws and the catch returns empty.
                    productNumber = productNumber.Substring(productNumber.IndexOf('(') + 1, productNumber.IndexOf(')') - productNumber.IndexOf('(') - 1);
                    return productNumber.Trim();
                }
                // Without "(", the whole trimmed string is returned as the number, so a plain name
                // comes back unchanged apart from trimming.
                return productNumber.Trim();
            }
            catch (Exception)
            {
                return String.Empty;
            }
        }

        /// <summary>
        /// This method determines the System Language from the machine
        /// </summary>
        /// <returns>String of the language</returns>
        public string GetSystemLanguage()
        {
            try
            {
                // Reads OSLanguage from the first Win32_OperatingSystem row. The value is turned
                // into text with ToString and then passed through ParseOSLanguage.
                ManagementObjectSearcher searcher = new ManagementObjectSearcher(@"Select OSLanguage  from Win32_OperatingSystem");
                string osLanguage = string.Empty;
                try
                {
                    foreach (ManagementObject obj in searcher.Get())
                    {
                        osLanguage = obj["OSLanguage"].ToString();
                        break;
                    }
                    return ParseOSLanguage(osLanguage);
                }
                catch
                {
                    // Reached when the read fails before assignment, including a null OSLanguage
                    // value, so the result is empty.
                    return osLanguage;
                }
                finally
                {
                    searcher.Dispose();
                }
            }
            catch
            {
                return String.Empty;
            }

        }

        /// <summary>
        /// This method parses the OS language
        /// </summary>
        /// <param name="osLanguage">The full string of the language</param>
        /// <returns>String of a parsed language</returns>
        private string ParseOSLanguage(string osLanguage)
        {
            try
            {
                // Same rule as ParseProductName: the text is cut at the first "(" and trimmed, and
                // input without "(" is only trimmed. Null input throws and the catch returns
                // empty.
                if (osLanguage.Contains("("))
                {
                    osLanguage = osLanguage.Substring(0, osLanguage.IndexOf('('));
                    return osLanguage.Trim();
                }
                return osLanguage.Trim();
            }
            catch (Exception)
            {
                return String.Empty;
            }
        }

        /// <summary>
        /// This method determines the System Locale from the machine
        /// </summary>
        /// <returns>String of the system locale</returns>
        public string GetSystemLocale()
        {
            try
            {
                // Locale is returned exactly as WMI supplies it, without any parsing, unlike the
                // language value above.
                ManagementObjectSearcher searcher = new ManagementObjectSearcher(@"Select Locale  from Win32_OperatingSystem");
                string locale = string.Empty;
                try
                {
                    foreach (ManagementObject obj in searcher.Get())
                    {
                        locale = obj["Locale"].ToString();
                        break;
                    }
                    return locale;
                }
                catch
                {
                    return locale;
                }
                finally
                {
                    searcher.Dispose();
                }
            }
            catch
            {
                // Any failure outside the inner block gives an empty locale.
                return "";
            }
        }

        /// <summary>
        /// This method determines the Country from the machine
        /// </summary>
        /// <returns>String of the Country</returns>
        public string GetCountry()
        {
            //http://msdn.microsoft.com/en-us/library/dd374073(v=VS.85).aspx#ehp
            // We will not use WMI for this, instead we will use the Registry key
            // http://msdn.microsoft.com/en-us/library/dd374073(v=vs.85).aspx#desktop_keyboard_and_language_setup

            try
            {
                // Reads the Nation string from the current user's Geo key. If the key is missing,
                // OpenSubKey returns null and GetValue throws into the catch. A value that is not
                // a string makes the cast throw with the same result.
                string nationKey = (string)Microsoft.Win32.Registry.CurrentUser.OpenSubKey(@"Control Panel\International\Geo").GetValue("Nation");

                // Maps each listed numeric string to a two-letter code by exact text match. For
                // example, a stored "244" returns "US" and "242" returns "GB". Because values are
                // compared as text, one with leading zeros or spaces matches nothing.
                switch (nationKey)
                {
                    case "3":
                        return "AF";
                    case "4":
                        return "DZ";
                    case "15":
                        return "AI";
                    case "2":
                        return "AG";
                    case "11":
                        return "AR";
                    case "7":
                        return "AM";
                    case "1":
                        return "AW";
                    case "12":
                        return "AU";
                    case "14":
                        return "AT";
                    case "5":
                        return "AZ";
                    case "22":
                        return "BS";
                    case "17":
                        return "BH";
                    case "23":
                        return "BD";
                    case "18":
                        return "BB";
                    case "29":
                        return "BY";
                    case "21":
                        return "BE";
                    case "24":
                        return "BZ";
                    case "20":
                        return "BM";
                    case "26":
                        return "BO";
                    case "25":
                        return "BA";
                    case "32":
                        return "BR";
                    case "35":
                        return "BG";
                    case "40":
                        return "KH";
                    case "39":
                        return "CA";
                    case "47":
                        return "KY";
                    case "46":
                        return "CL";
                    case "45":
                        return "CN";
                    case "135":
                        return "CX";
                    case "48":
                        return "CC";
                    case "51":
                        return "CO";
                    case "58":
                        return "CK";
                    case "54":
                        return "CR";
                    case "108":
                        return "HR";  // reserved code/French-Croatian
                    case "59":
                        return "CY";  //reserved code/French-Cyprus
                    case "75":
                        return "CZ";
                    case "61":
                        return "DK";
                    case "63":
                        return "DM";
                    case "65":
                        return "DO";
                    case "66":
                        return "EC";
                    case "67":
                        return "EG";
                    case "72":
                        return "SV";
                    case "70":
                        return "EE";
                    case "78":
                        return "FJ";
                    case "77":
                        return "FI";
                    case "84":
                        return "FR";
                    case "76":
                        return "GF";  // French Guiana
                    case "88":
                        return "GE";
                    case "94":
                        return "DE";
                    case "89":
                        return "GH";
                    case "98":
                        return "GR";
                    case "91":
                        return "GD";
                    case "96":
                        return "GP"; // Guadaloupe
                    case "99":
                        return "GT";
                    case "101":
                        return "GY";
                    case "103":
                        return "HT";
                    case "106":
                        return "HN";
                    case "104":
                        return "HK";
                    case "109":
                        return "HU";
                    case "110":
                        return "IS";
                    case "113":
                        return "IN";
                    case "111":
                        return "ID";
                    case "121":
                        return "IQ";
                    case "68":
                        return "IE";
                    case "117":
                        return "IL";
                    case "118":
                        return "IT";
                    case "124":
                        return "JM";
                    case "122":
                        return "JP";
                    case "126":
                        return "JO";
                    case "137":
                        return "KZ";
                    case "129":
                        return "KE";
                    case "134":
                        return "KR";
                    case "136":
                        return "KW";
                    case "130":
                        return "KG";
                    case "140":
                        return "LV";
                    case "139":
                        return "LB";
                    case "141":
                        return "LT";
                    case "147":
                        return "LU";
                    case "151":
                        return "MO";
                    case "149":
                        return "MG";
                    case "167":
                        return "MY";
                    case "160":
                        return "MU";
                    case "166":
                        return "MX";
                    case "152":
                        return "MD";
                    case "158":
                        return "MC";
                    case "154":
                        return "MN";
                    case "155":
                        return "MS";
                    case "159":
                        return "MA";
                    case "176":
                        return "NL";
                    case "169":
                        return "AN"; // reserved code/Dutch-Anitilles
                    case "170":
                        return "NC";
                    case "183":
                        return "NZ";
                    case "182":
                        return "NI";
                    case "175":
                        return "NG";
                    case "52":
                        return "MP";  // Northern Marianas
                    case "177":
                        return "NO";
                    case "164":
                        return "OM";
                    case "190":
                        return "PK";
                    case "161498099":
                        return "PS"; // Palestinian Authority
                    case "192":
                        return "PA";
                    case "194":
                        return "PG";
                    case "185":
                        return "PY";
                    case "187":
                        return "PE";
                    case "201":
                        return "PH";
                    case "191":
                        return "PL";
                    case "193":
                        return "PT";
                    case "202":
                        return "PR"; // PuertoRico
                    case "197":
                        return "QA";
                    case "198":
                        return "RE";  // Reunion
                    case "200":
                        return "RO";
                    case "203":
                        return "RU";
                    case "218":
                        return "LC"; //StLucia
                    case "248":
                        return "VC"; //SaintVincentandtheGrenadines
                    case "259":
                        return "WS"; // Samoa
                    case "205":
                        return "SA";
                    case "215":
                        return "SG";
                    case "143":
                        return "SK";
                    case "212":
                        return "SI";
                    case "30":
                        return "SB"; // Solomon Islands
                    case "209":
                        return "ZA"; // South Africa
                    case "217":
                        return "ES";
                    case "42":
                        return "LK"; //Sri Lanka
                    case "181":
                        return "SR";
                    case "221":
                        return "SE";
                    case "223":
                        return "CH";
                    case "237":
                        return "TW";
                    case "228":
                        return "TJ";
                    case "227":
                        return "TH";
                    case "225":
                        return "TT";
                    case "234":
                        return "TN";  // Tunisia
                    case "235":
                        return "TR";
                    case "238":
                        return "TM";
                    case "229":
                        return "TC"; // Turks and Caicos
                    case "241":
                        return "UA";
                    case "224":
                        return "AE";
                    case "242":
                        return "GB"; // United Kingdom
                    case "244":
                        return "US";
                    case "246":
                        return "UY";
                    case "247":
                        return "UZ";
                    case "174":
                        return "VU"; // Vanuatu
                    case "249":
                        return "VE";
                    case "251":
                        return "VN";
                    case "250":
                        return "VG"; // VirginIslands,British
                    case "252":
                        return "VI"; // Virgin Islands
                    case "261":
                        return "YE"; // Yemen

                    // Any value not listed returns empty, and so does a null Nation value, since
                    // switching on a null string falls to default.
                    default:
                        return "";
                }
            }
            catch
            {
                return String.Empty;
            }
        }

        /// <summary>
        /// This method gets the Support Framework
        /// </summary>
        /// <returns>A string containing the support framework</returns>
        public string GetSupportFramework()
        {
            // Fixed value that RedirectCustomer sends as the DetPlatform query parameter.
            return "DORDALIO";
        }

        /// <summary>
        /// This method gets the Product Line
        /// </summary>
        /// <returns>A string containing the product line</returns>
        public string GetProductLine()
        {
            try
            {
                // Starting value kept when the WMI query fails or returns no rows, in which case
                // the method returns "kv".
                string systemFamily = "103C_5335KV"; // default value will be KV

                try
                {
                    string query = "Select SystemFamily from MS_SystemInformation";
                    // Queries the root\wmi namespace rather than the default namespace used by the
                    // other getters.
                    ManagementObjectSearcher searcher = new ManagementObjectSearcher(@"root\wmi", query);
                    ManagementObjectCollection collection = searcher.Get();
                    foreach (ManagementObject mob in collection)
                    {
                        // Only the first row is read. A null SystemFamily makes ToUpper below
                        // throw inside this inner try, and the null value then falls to the switch
                        // default, which returns empty.
                        systemFamily = (string)mob["SystemFamily"];
                        break;
                    }
                    // Upper-casing makes the match below ignore the case of the WMI value.
                    systemFamily = systemFamily.ToUpper();
                    searcher.Dispose();
                    collection.Dispose();
                }
                catch (Exception) { }

                // Exact match on the upper-cased family: "103C_5336AN" gives "an", "103C_5335KV"
                // gives "kv", and anything else gives empty. RedirectCustomer tests the result for
                // "kv".
                switch (systemFamily)
                {
                    case "103C_5336AN":
                        return "an";
                    case "103C_5335KV":
                        return "kv";
                    default:
                        return "";
                }
            }
            catch
            {
                return String.Empty;
            }
        }

        /// <summary>
        /// This method gets the Default Browser
        /// </summary>
        /// <returns>A string containing the default browser</returns>
        public string GetDefaultBrowser()
        {
            string browserPath = string.Empty;
            Microsoft.Win32.RegistryKey httpKey = null;
            try
            {
                // Opens the HTTP open-command key under the classes root in read-only mode. A
                // missing key returns null, and the next line then throws.
                httpKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(@"HTTP\shell\open\command", false);
                // Reads the key's default value, lower-cases it and removes every double quote
                // from the command line.
                browserPath = httpKey.GetValue(null).ToString().ToLower().Replace("\"", "");
                // When the command carries arguments, the path is cut just after the last ".exe".
                // Example: "C:\B\x.exe" -url "%1" becomes c:\b\x.exe -url %1 and then c:\b\x.exe.
                if (!browserPath.EndsWith("exe"))
                {
                    browserPath = browserPath.Substring(0, browserPath.LastIndexOf(".exe") + 4);
                }
            }
            catch
            {
                // A missing key or value gives an empty path. LaunchURL then cannot start a
                // process, because Process.Start throws when no file name is set.
                return String.Empty;
            }
            finally
            {
                // Runs on every path. The null-conditional covers the case where OpenSubKey
                // returned null.
                httpKey?.Close();
            }
            return browserPath;
        }

        /// <summary>
        /// This method gets the Redirector URl
        /// </summary>
        /// <returns>A string containing the redirector URL</returns>
        public string GetRedirector()
        {
            try
            {
                // A missing GARRIRATest key makes myKey null, GetValue throws, and the catch returns
                // the built-in redirector address. This means an override is only honoured when
                // the key exists.
                Microsoft.Win32.RegistryKey myKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\HPActiveSupport\GARRIRATest");
                // A key that exists but has no RedirectServer value also yields the built-in
                // address. A value that is not a string makes the cast throw into the same
                // fallback.
                object redirectServer = myKey.GetValue("RedirectServer");
                if (redirectServer == null)
                    return "http://redirector.example/helpandsupport/npc/npcRedirectorPage.asp";
                else
                    return (string)redirectServer;
            }
            catch
            {
                return "http://redirector.example/helpandsupport/npc/npcRedirectorPage.asp";
            }

        }

        /// <summary>
        /// This method sets the 64 bit path for Registry special condition
        /// </summary>
        /// <returns>The Wow6432Node path segment, or an empty string</returns>
        private static string set64BitPath()
        {
            try
            {
                string myKeyString = "";
                // Returns the Wow6432Node segment only when that branch holds the product key and
                // that key has a Version value. A key without Version does not count, and both
                // registry reads use the native Software path otherwise.
                if (Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\MellaDor\HPActiveSupport") != null)
                {
                    if (Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\MellaDor\HPActiveSupport").GetValue("Version", null) != null)
                    {
                        myKeyString = "Wow6432Node\\";
                    }
                }
                // The result is inserted between "Software\" and the rest of the path by
                // GetRedirector and getInstalledDORDALIOVersion, so it must be empty or end with a
                // backslash.
                return myKeyString;
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// This method gets the launchpoint form the params - default is 70
        /// </summary>
        /// <param name="args">The arguments passed in</param>
        /// <returns>The launchpoint string</returns>
        public string GetLaunchPoint(string[] args)
        {
            try
            {
                // Looks for the first "/p" flag, ignoring case, and returns the argument after it
                // unchanged. Example: {"/accessoriespage", "/P", "12"} returns "12".
                for (int i = 0; i < args.Length; i++)
                {
                    if (args[i].ToLower() == "/p")
                    {
                        return args[i + 1];
                    }
                }
                // Without a "/p" flag, the launch point is "70".
                return "70";
            }
            catch (Exception)
            {
                // A trailing "/p" with nothing after it makes args[i + 1] throw, so it also yields
                // "70". So do a null array and a null element.
                return "70";
            }
        }

        /// <summary>
        /// Rough method to determine if we are aiming for DORDALIO5.0 (ie. DORDALIO 6.0+)
        /// This is needed because the reporting API and method is different between DORDALIO 5.0 and DORDALIO 6.0
        /// </summary>
        /// <returns>True when the DORDALIO engine version is above 5.0.0.0</returns>
        public static bool IsDORDALIO5Version()
        {
            Version dordalioVersion = getInstalledDORDALIOVersion();
            Version dordalio5 = new Version("5.0.0.0");

            if (dordalioVersion > dordalio5)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// This method determines the DORDALIO engine version from the registry
        /// </summary>
        /// <returns>A Version class for DORDALIO version</returns>
        private static Version getInstalledDORDALIOVersion()
        {
            try
            {
                // Opens the product key under the branch chosen by set64BitPath. A missing key
                // leaves myKey null, and GetValue then throws into the catch.
                Microsoft.Win32.RegistryKey myKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\HPActiveSupport");
                object installedVersion = myKey.GetValue("Version", "0.0.0.0");
                // The cast and the Version parser throw on a non-string or malformed value, and
                // the catch turns that into 0.0.0.0.
                return new Version((string)installedVersion);
            }
            catch
            {
                return new Version("0.0.0.0");
            }
        }

    }
}
