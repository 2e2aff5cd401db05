namespace DrariRix.Models
{
    using System;
    using System.Diagnostics;
    using System.Globalization;
    using System.IO;
    using System.Management;
    using System.Security.AccessControl;
    using System.Security.Principal;
    using System.Text;
    using System.Windows;
    using System.Windows.Data;
    using System.Xml;
    using Microsoft.Win32;
    using System.Security.Cryptography;
    using System.Runtime.InteropServices;

    using IXVEVO.SupportFramework.Common;

    internal class csSettings
    {
        private LogWriter LogWrite = new LogWriter();

        private static string windir = Environment.ExpandEnvironmentVariables("%WinDir%");
        private static string programdatadir = Environment.ExpandEnvironmentVariables("%programdata%");

        /*
         *  Property for the serialnumber.
         */
        private static string serialNumber;
        public static string SerialNumber { get{ return serialNumber; } }

        /// <summary>
        /// Characters four to six of the BIOS serial, taken only when the serial is longer than six
        /// characters. For example, a ten-character serial "ABC123DEFG" gives "123". A null or
        /// short serial gives "NA".
        /// </summary>
        public static string ManufacturingDate { get { return serialNumber != null && serialNumber.Length > 6 ? serialNumber.Substring(3, 3) : "NA"; } }

        /*
         *  Property for the productnumber.
         */
        private static string productNumber;
        public static string ProductNumber { get { return productNumber; } }

        /*
         *  Property for the productname
         */
        private static string productName;
        public static string ProductName { get { return productName; } }

        /*
        *  Property for the WSD
        */
        public string WSD { get { return getWSD(); } }

        /*
        *  Property
        */
        private static int osName = 99;
        public static int OSName { get { return osName; } }

        private static int spVersion = 99;
        public static int SPVersion { get { return spVersion; } }

        private static int osSKU = 99;
        public static int OS_SKU { get { return osSKU; } }

        private static int architecture = 99;
        public static int Architecture { get { return architecture; } }

        private static string optinPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\MellaDor\HP Ceement";

        private static DateTimeFormatInfo normDate = new CultureInfo("en-US").DateTimeFormat;

        internal void setTranslationFiles()
        {
            //sets theresources in the file withthe translation files.
            var xpath = Application.Current.FindResource("HP_Trans") as XmlDataProvider;
            // The XPath selects the node for the chosen language, so that tag must exist as an
            // element under HP_LOCALIZE in the resource.
            xpath.XPath = ("HP_LOCALIZE/" + getAslLanguage());
            Application.Current.Properties["HP_Loc"] = xpath.Document;
        }

        internal string getAslLanguage()
        {
            // The test-language registry value overrides everything. Any value other than "false",
            // in any case, is returned as the language tag.
            if (getTestModeLanguage().ToLower() != "false")
            {
                LogWrite.addEntry("App().csSettings().getAslLanguage(): TestModeLanguage detected.");
                return getTestModeLanguage();
            }
            try
            {
                if (TestExistanceLangRegistryKeyValue())
                {
                    // OpenSubKey opens the existing key read-only. A failure returns en-US, not
                    // the thread language.
                    var valLang = (string)Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\HPActiveSupport\HPHC").GetValue("Lang", "");
                    // An empty or missing Lang value falls back to the UI culture mapping.
                    if (string.IsNullOrEmpty(valLang))
                    {
                        return UILanguageFromThread;
                    }
                    return valLang;
                }
                else
                {
                    return UILanguageFromThread;
                }               
            }
            catch 
            {
                return "en-US"; 
            }
        }

        /// <summary>
        /// Returns false only when the key is missing, because OpenSubKey then returns null and the
        /// call throws. A key without a Lang value still returns true.
        /// </summary>
        internal bool TestExistanceLangRegistryKeyValue()
        {
            try
            {
                _ = (string)Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\HPActiveSupport\HPHC").GetValue("Lang", "");
                return true;
            }
            catch
            {
                return false;
            }
        }

        public static string UILanguageFromThread
        {
            get
            {
                // Name is lowercased, so every comparison below uses lowercase tags. The invariant
                // culture has an empty Name and falls through to "en-US".
                var language = CultureInfo.CurrentUICulture.Name.ToLower();
                if (!string.IsNullOrEmpty(language))
                {
                    switch (language.Substring(0, 2))
                    {
                        case "ar":
                            return "ar-SA";
                        case "bg":
                            return "bg-BG";
                        case "ca":
                            // Catalan, Galician and Basque all use the Spanish translation. The
                            // test-language override maps ca-ES, eu-ES and gl-ES the same way.
                            return "es-ES";
                        case "gl":
                            return "es-ES";
                        case "eu":
                            return "es-ES";
                        case "pt":
                            // Only Brazil gets pt-BR. Every other Portuguese region uses pt-PT.
                            return language == "pt-br" ? "pt-BR" : "pt-PT";
                        case "cs":
                            return "cs-CZ";
                        case "da":
                            return "da-DK";
                        case "et":
                            return "et-EE";
                        case "nl":
                            return "nl-NL";
                        case "en":
                            return "en-US";
                        case "fi":
                            return "fi-FI";
                        case "fr":
                            return "fr-FR";
                        case "de":
                            return "de-DE";
                        case "el":
                            return "el-GR";
                        case "he":
                            return "he-IL";
                        case "hr":
                            return "hr-HR";
                        case "hu":
                            return "hu-HU";
                        case "it":
                            return "it-IT";
                        case "ja":
                            return "ja-JP";
                        case "ko":
                            return "ko-KR";
                        case "lt":
                            return "lt-LT";
                        case "lv":
                            return "lv-LV";
                        // Bokmål, Nynorsk and plain "no" all share nb-NO.
                        case "nb":
                            return "nb-NO";
                        case "no":
                            return "nb-NO";
                        case "nn":
                            return "nb-NO";
                        case "pl":
                            return "pl-PL";
                        case "ro":
                            return "ro-RO";
                        case "ru":
                            return "ru-RU";
                        case "sk":
                            return "sk-SK";
                        case "sl":
                            return "sl-SI";
                        case "sr":
                            return "sr-BA";
                        case "zh":
                            // zh-hk and zh-tw keep their own tags. Every other Chinese name,
                            // including zh-hans and zh-hant forms, becomes zh-CN.
                            if (language != "zh-cn")
                            {
                                if (language == "zh-hk")
                                {
                                    return "zh-HK";
                                }
                                if (language == "zh-tw")
                                {
                                    return "zh-TW";
                                }
                            }
                            return "zh-CN";
                        case "es":
                            return "es-ES";
                        case "sv":
                            return "sv-SE";
                        case "th":
                            return "th-TH";
                        case "tr":
                            return "tr-TR";
                        case "uk":
                            return "uk-UA";
                    }
                }
                // Any language without its own case falls back to "en-US".
                return "en-US";
            }
        }    

        internal bool isBidirectionalLanguage()
        {
            try
            {
                var language = getAslLanguage();
                // Only Arabic and Hebrew are treated as right-to-left.
                return (language.StartsWith("ar") || language.StartsWith("he"));
            }
            catch
            {
                //default in Western direction
                return false;
            }            
        }

        /// <summary>
        /// The default location is under Program Files, or Program Files (x86) on a 64-bit OS. A
        /// CeePath value that names an existing file overrides it. If CeePath is set but the file
        /// is missing, a 64-bit OS switches to the alternate HPCee.exe path. Nothing starts unless
        /// the final path exists. All errors are swallowed.
        /// </summary>
        internal void startCeement()
        {
            try
            {
                var path = System.Environment.GetEnvironmentVariable("programfiles");
                if(is64BitSystem())
                {
                    path = System.Environment.GetEnvironmentVariable("ProgramFiles(x86)");
                }
                var command = path + @"\mellador\sdp\ceement\hpcee.exe";

                if(Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\SDPApp") != null)
                {
                    if(!string.IsNullOrEmpty((string)Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\SDPApp").GetValue("CeePath", "")))
                    {
                        if (File.Exists((string)Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\SDPApp").GetValue("CeePath", "")))
                        {
                            command = (string)Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\SDPApp").GetValue("CeePath", "");
                        }else
                        {
                            if(is64BitSystem())
                            {
                                command = path + @"\mellador\HP Ceement\HPCee.exe";
                            }
                        }
                    }
                }

                if(File.Exists(command))
                {
                    Process.Start(command, "HPSupportFramework");
                }
            }
            catch
            {
                //silent for now...
            }
        }

        public static int compareStringVersion(string strVerCompare, string strVerRef)
        {
            try
            {
                string[] splitCompareArray = strVerCompare.Split('.','(',' ');
                string[] splitReferenceArray = strVerRef.Split('.', '(', ' ');
                int[] verCompare = new int[4] { 0, 0, 0, 0 };
                int[] verReference = new int[4] { 0, 0, 0, 0 };

                //make good integers to compare..
                for (int dex=0; dex < 4; dex++)
                {
                    verCompare[dex] = Convert.ToInt32(splitCompareArray[dex]);
                }
                for (int dex = 0; dex < 4; dex++)
                {
                    verReference[dex] = Convert.ToInt32(splitReferenceArray[dex]);
                }

                //comparing major
                if (verCompare[0] > verReference[0])
                {
                    return 0;
                }
                else if (verCompare[0] < verReference[0])
                {
                    return 1;
                }

                //comparing minor
                if (verCompare[1] > verReference[1])
                {
                    return 0;
                }
                else if (verCompare[1] < verReference[1])
                {
                    return 1;
                }

                //comparing 3 & 4
                if (verCompare[2] > verReference[2])
                {
                    return 0;
                }else if (verCompare[2] < verReference[2])
                {
                    return 1;
                }
                if (verCompare[3] > verReference[3])
                {
                    return 0;
                }else if (verCompare[3] < verReference[3])
                {
                    return 1;
                }

                // All four parts are equal, which counts as not older.
                return 0;

            }catch(Exception e)
            {
                return -1;
            }
            
        }

        public static string getWMIProcessIDByName(string ProcessName)
        {
            var procs = "";
            // Backslashes are doubled before quotes are escaped, so the escape added for a quote
            // is not itself doubled. This keeps the name inside the WQL string literal. A null
            // name becomes an empty literal.
            ObjectQuery query = new ObjectQuery("SELECT * FROM Win32_Process where Name = '" + (ProcessName ?? "").Replace("\\", "\\\\").Replace("'", "\\'") + "'");
            var search = new ManagementObjectSearcher(query);
            var moc = search.Get();
            // When several processes share the name, the last one enumerated wins. No match
            // returns an empty string.
            foreach (ManagementObject mo in moc)
            {
                procs = mo["ProcessID"].ToString();
            }
            return procs;
        }

        public static string getWMIProcessNameByID(string ProcessID)
        {
            var procs = "";
            // The ID is compared as a quoted literal, in the same form as the name query above.
            ObjectQuery query = new ObjectQuery("SELECT * FROM Win32_Process where ProcessID = '" + (ProcessID ?? "").Replace("\\", "\\\\").Replace("'", "\\'") + "'");
            var search = new ManagementObjectSearcher(query);
            var moc = search.Get();
            foreach (ManagementObject mo in moc)
            {
                procs = mo["Name"].ToString();
            }
            return procs;
        }

        /// <summary>
        /// Same matching as getWMIProcessIDByName, but returns the parent ID of the last match.
        /// </summary>
        public static string getWMIProcessParentIDByName(string ProcessName)
        {
            var procs = "";
            ObjectQuery query = new ObjectQuery("SELECT * FROM Win32_Process where Name = '" + (ProcessName ?? "").Replace("\\", "\\\\").Replace("'", "\\'") + "'");
            var search = new ManagementObjectSearcher(query);
            var moc = search.Get();
            foreach (ManagementObject mo in moc)
            {
                procs = mo["ParentProcessID"].ToString();
            }
            return procs;
        }

        /// <summary>
        /// Returns true when every subfolder of %WinDir%\help\oem accepted a test file and let it
        /// be deleted again, or when that folder does not exist. Any I/O or access exception
        /// returns false.
        /// </summary>
        public static bool winLocaleDirUnlockedTest()
        {
            try
            {
                //check for locale directories within %WinDir%\help\oem
                string winLocaleDir = windir + @"\help\oem";
                int count = 0;
                if (Directory.Exists(winLocaleDir))
                {
                    // The same folder list is used for all three passes, so a folder added
                    // meanwhile is not tested.
                    var dirs = Directory.GetDirectories(winLocaleDir);
                    //Remove deprecated lock test file
                    foreach (var dir in dirs)
                    {
                        // An earlier test file is cleared first, so the existence check below only
                        // sees the file written in this run.
                        if (File.Exists(dir + @"\DrariRix4.txt"))
                        {
                            File.Delete(dir + @"\DrariRix4.txt");
                        }
                    }

                    //Create LockTest file in locale directory
                    foreach (var dir in dirs)
                    {
                        StreamWriter myStream = File.CreateText(dir + @"\DrariRix4.txt");
                        myStream.WriteLine("Lock Test");
                        myStream.Flush();
                        myStream.Close();
                    }

                    //Test if locale directories are unlocked
                    foreach (var dir in dirs)
                    {
                        if (File.Exists(dir + @"\DrariRix4.txt"))
                        {
                            File.Delete(dir + @"\DrariRix4.txt");
                        }
                        else
                        {
                            // The file written a moment ago is gone, so something else in that
                            // folder removed or hid it. This counts as locked.
                            count += 1;
                        }
                    }
                }
                // Any single locked folder makes the result false.
                if (count < 1) { return true; } return false;
            }
            catch
            {
                return false;
            }
            
        }

        /// <summary>
        /// determines if the current user is admin
        /// </summary>
        /// <returns></returns>
        public static bool IsUserAdministrator()
        {
            //bool value to hold our return value
            bool isAdmin;
            try
            {
                //get the currently logged in user
                WindowsIdentity user = WindowsIdentity.GetCurrent();
                WindowsPrincipal principal = new WindowsPrincipal(user);
                isAdmin = principal.IsInRole(WindowsBuiltInRole.Administrator);
            }
            catch (UnauthorizedAccessException)
            {
                isAdmin = false;
            }
            catch (Exception)
            {
                isAdmin = false;
            }
            return isAdmin;
        }

        public static void AddFileSecurityToProgramDataFiles()
        {
            try
            {
                string folderName = Environment.ExpandEnvironmentVariables("%programdata%") + @"\MellaDor\IXVEVO Support Framework\Resources\Updater7\";
                string[] files = new string[0];
                if (Directory.Exists(folderName))
                {
                    files = Directory.GetFiles(folderName);
                }

                for (int i = 0; i < files.Length; i++)
                {
                    AddFileSecurity(files[i], FileSystemRights.FullControl, AccessControlType.Allow);
                }
            }
            catch { }
        }

        /// <summary>
        /// Adds an allow or deny rule for the built-in Users group to the file's existing ACL. It
        /// does not replace the existing rules. A missing file or an access failure is ignored.
        /// </summary>
        public static void AddFileSecurity(string FileName, FileSystemRights Rights, AccessControlType ControlType)
        {
            try
            {
                // Check whether file exists in Directory path.
                if (File.Exists(FileName))
                {
                    // Create instance of FileInfo class.
                    FileInfo FI = new FileInfo(FileName);

                    //Create the identifier of the built-in users group
                    SecurityIdentifier accountIdentifier = new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null);

                    // Create instance of FileSecurity class.
                    FileSecurity FS = FI.GetAccessControl();

                    // Add new FileSystemAccessRule
                    FS.AddAccessRule(new FileSystemAccessRule(accountIdentifier, Rights, ControlType));

                    // Set access control on file.
                    FI.SetAccessControl(FS);
                }
            }
            catch { }
        }

        
        /// <summary>
        /// check if the installer is running
        /// </summary>
        /// <returns></returns>
        public static bool isDISMUpdaterRunning()
        {
            // Any process named DISM counts, whatever started it.
            Process[] processes = Process.GetProcessesByName("DISM");
            // determine if any current processes are from the isntaller task
            if (processes != null && processes.Length > 0)
            {
                processes = null;
                return true;
            }
            processes = null;
            return false;
        }

        /// <summary>
        /// check if any other tasks are deploying this or diags
        /// </summary>
        /// <param name="strTask"></param>
        /// <returns></returns>
        public static bool isTaskRunning(string strTask)
        {
            //get a list of all current processes using the parent exe name..
            Process[] processes = Process.GetProcessesByName(strTask);

            //determine if any current processes are from otherUpdaterEvents task
            if (processes != null && processes.Length > 0 && strTask != "DrariRix")
            {
                //if other updater activities are found and running then return true.
                return true;
            }
            else if (processes != null && processes.Length > 1 && strTask == "DrariRix")
            {
                //if another updater activities are found and running including our current process then return true.
                //since our current application is also "DrariRix" we need to validate that some other process is already running.
                return true;
            }
            return false;

        }

        /// <summary>
        /// reads the registry from the path into the subpath.
        /// the task name is included in the strRegGARRIRAKeyPathValue variable.
        /// </summary>
        /// <param name="strRegGARRIRAKeyPathValue"></param>
        /// <returns></returns>
        public static string HPSoftwareRegistryReader(string strRegGARRIRAKeyPathValue)
        {
            string set64BitPath = "";
            if (is64BitSystem())
            {
                set64BitPath = @"\Wow6432Node";
            }

            //read in registry key from HKLM
            try
            {
                // The argument is "subpath\valueName". Everything before the last backslash is
                // opened under SOFTWARE\[Wow6432Node\]MellaDor, and the part after it is the value
                // name. For example, "HPActiveSupport\GARRIRA\Tune-up\RunTime" reads the value
                // RunTime from ...\GARRIRA\Tune-up. An argument with no backslash throws here, and
                // the method returns "NULL".
                string strRegGARRIRAPathValue = @"SOFTWARE" + set64BitPath + @"\MellaDor\" + strRegGARRIRAKeyPathValue.Substring(0, strRegGARRIRAKeyPathValue.LastIndexOf(@"\"));
                string strTask = strRegGARRIRAKeyPathValue.Substring(strRegGARRIRAKeyPathValue.LastIndexOf(@"\") + 1);

                //get value based on full registry path nd task name
                RegistryKey rk = Registry.LocalMachine.OpenSubKey(strRegGARRIRAPathValue, false);
                if (rk != null)
                {
                    // A missing value is null, ToString throws, and the catch returns "NULL".
                    // Callers must test for the string "NULL", not for null.
                    var value = rk.GetValue(strTask).ToString();
                    rk.Close();
                    return value;
                }
                else
                {
                    return "NULL";
                }
            }
            catch
            {
                return "NULL";
            }
        }

        /// <summary>
        /// determines if the os is 64bit
        /// </summary>
        /// <returns></returns>
        internal static bool is64BitSystem()
        {
            // This tests for a file in the SysWOW64 folder, so it describes the installed OS, not
            // the current process. Callers that build paths with it can differ from callers that
            // use is64Bit() in the same process.
            if (File.Exists(@"c:\windows\syswow64\notepad.exe"))
            {
                return true;
            }
            return false;
        }

        internal string getResourceTranslation(string strKey)
        {
            try
            {
                XmlDocument xmlDoc = (XmlDocument)Application.Current.Properties["HP_Loc"];
                // The key is looked up under the current language node. A missing node or an
                // unloaded document returns an empty string, never null.
                return xmlDoc.DocumentElement.SelectSingleNode(getAslLanguage() + "/" + strKey).InnerText;
            }
            catch
            {
                return "";
            }
        }

        internal string getLogPath()
        {
            try
            {
                // The fallback path ends with a backslash because callers append file names
                // directly, as in RemoveFailedIssue. A registry value without a trailing backslash
                // would break that joining.
                return (string)Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath2() + @"MellaDor\HPActiveSupport\LOGS").GetValue("Path");
            }
            catch
            {
                var path = Environment.GetEnvironmentVariable("programfiles");
                if (is64BitSystem())
                {
                    path = Environment.GetEnvironmentVariable("ProgramFiles(x86)");
                }
                return path + @"\MellaDor\IXVEVO Support Framework\Logs\";
            }
        }

        internal string getAssetAgentPath()
        {
            try
            {
                var asset = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\CPSS\HPAsset");
                var val = asset.GetValue("Path");
                return (string)val;
            }
            catch
            {
                var path = Environment.GetEnvironmentVariable("programfiles");
                if (is64BitSystem())
                {
                    path = Environment.GetEnvironmentVariable("ProgramFiles(x86)");
                }
                return path + @"\MellaDor\HP Health Check\HPAsset\";
            }
        }

        internal string getMainAppPath()
        {
            try
            {
                return (string)Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath2() + @"MellaDor\HPActiveSupport").GetValue("Path");
            }catch
            {
                var path = Environment.GetEnvironmentVariable("programfiles");
                if (is64BitSystem())
                {
                    path = Environment.GetEnvironmentVariable("ProgramFiles(x86)");
                }
                return path + @"\MellaDor\IXVEVO Support Framework\";
            }
        }

        internal string getVersion()
        {
            try
            {
                var version = (string)Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath2() + @"MellaDor\HPActiveSupport").GetValue("Version");
                if (version == null)
                    return "0.0.0.0";
                else
                    return version;
            }
            catch
            {
                return "0.0.0.0";
            }
        }

        internal int deleteTask(string strName)
        {
            try
            {
                LogWrite.addEntry("App().csSettings().deleteTask: Entering method.");
                LogWrite.addEntry("App().csSettings().deleteTask: strName = " + strName);
                Process process = new Process();
                ProcessStartInfo startInfo = new ProcessStartInfo();
                startInfo.FileName = "SCHTASKS.exe";
                // Quotes are stripped so the name cannot close the quoted /TN argument early. /F
                // deletes without a confirmation prompt.
                startInfo.Arguments = @"/Delete /TN " + "\"" + @"\MellaDor\IXVEVO Support Assistant\" + (strName ?? "").Replace("\"", "") + "\"" + " /F";
                startInfo.CreateNoWindow = true;
                startInfo.WindowStyle = ProcessWindowStyle.Hidden;
                process.StartInfo = startInfo;
                // SCHTASKS is started and not awaited. A return of 0 means only that the process
                // launched, not that the task was deleted.
                process.Start();
                return 0;
            }
            catch(Exception e)
            {
                LogWrite.addEntry("App().csSettings().deleteTask: Catch statement. e = " + e.Message);
                return 1; 
            }
        }

        internal void RemoveFailedIssue(string strGuid)
        {
            try
            {
                //load the failed issues list and remove offending item
                if (File.Exists(getLogPath() + "GARRIRA_Failed.xml"))
                {
                    //intialize the file
                    XmlDocument FailedDoc = new XmlDocument();
                    // The file is saved only if a matching GUID element was removed. If the file
                    // or element is absent, nothing is written.
                    FailedDoc.Load(getLogPath() + "GARRIRA_Failed.xml");

                    //Locate the element to delete and remove if present
                    if (FailedDoc.DocumentElement.SelectSingleNode("GUID[@Value='" + strGuid + "']") != null)
                    {
                        XmlNode node = FailedDoc.DocumentElement.SelectSingleNode("GUID[@Value='" + strGuid + "']");
                        FailedDoc.DocumentElement.RemoveChild(node);

                        //Save and close the file
                        FailedDoc.Save(getLogPath() + "GARRIRA_Failed.xml");
                    }

                    
                }
            }
            catch { }
        }

        /*
            *   This method is used to get the culture/lang ttag based on the
            *   passed in string.  
            *   
            *   If none is found, we return the default language which is 
            *   en-US.
            */
        private string getCultName(string strName)
        {
            // The input must already be lowercase for the pt-br and zh-* checks to match. A
            // one-character string throws from Substring. Unlike UILanguageFromThread, gl and eu
            // are not mapped and fall to en-US.
            if (strName != "")
            {
                string strLangCode = strName.Substring(0, 2);
                switch (strLangCode)
                {
                    case "ar":
                        return "ar-SA";
                    case "bg":
                        return "bg-BG";
                    case "ca":
                        return "es-ES";
                    case "pt":
                        if (strName == "pt-br")
                            return "pt-BR";
                        else
                            return "pt-PT";
                    case "cs":
                        return "cs-CZ";
                    case "da":
                        return "da-DK";
                    case "et":
                        return "et-EE";
                    case "nl":
                        return "nl-NL";
                    case "en":
                        return "en-US";
                    case "fi":
                        return "fi-FI";
                    case "fr":
                        return "fr-FR";
                    case "de":
                        return "de-DE";
                    case "el":
                        return "el-GR";
                    case "he":
                        return "he-IL";
                    case "hu":
                        return "hu-HU";
                    case "it":
                        return "it-IT";
                    case "ja":
                        return "ja-JP";
                    case "ko":
                        return "ko-KR";
                    case "lt":
                        return "lt-LT";
                    case "lv":
                        return "lv-LV";
                    case "nb":
                        return "nb-NO";
                    case "no":
                        return "nb-NO";
                    case "nn":
                        return "nb-NO";
                    case "pl":
                        return "pl-PL";
                    case "ro":
                        return "ro-RO";
                    case "ru":
                        return "ru-RU";
                    case "sk":
                        return "sk-SK";
                    case "sl":
                        return "sl-SI";
                    case "sr":
                        return "sr-BA";
                    case "zh":
                        if (strName == "zh-cn")
                            return "zh-CN";
                        else if (strName == "zh-hk")
                            return "zh-HK";
                        else if (strName == "zh-tw")
                            return "zh-TW";
                        else
                            return "zh-CN";
                    case "es":
                        return "es-ES";
                    case "sv":
                        return "sv-SE";
                    case "th":
                        return "th-TH";
                    case "tr":
                        return "tr-TR";
                    case "uk":
                        return "uk-UA";
                    case "hr":
                        return "hr-HR";
                    default:
                        return "en-US";
                }
            }
            else
            {
                return "en-US";
            }
        }

        internal string set64BitPath2()
        {
            try
            {
                string set64BitPath = "";
                if (is64BitSystem())
                {
                    set64BitPath = @"Wow6432Node\";
                }
                return set64BitPath;
            }
            catch
            {
                return "";
            }
        }

        internal string getScheduleRunTime()
        {
            try
            {
                LogWrite.addEntry("App().csSettings().getScheduleRunTime(): Entering method.");
                var hphcKey = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\HPActiveSupport\HPHC");
                var val = hphcKey.GetValue("RunTime");
                LogWrite.addEntry("App().csSettings().getScheduleRunTime(): val = " + (string)val);
                return (string)val;
            }
            catch(Exception e)
            {
                LogWrite.addEntry("App().csSettings().getScheduleRunTime(): Catch statement = " + e.Message);
                return "";
            }
        }

        internal string getTuneUpTime()
        {
            try
            {
                LogWrite.addEntry("App().csSettings().getTuneUpTime(): Entering method.");
                // Random.Next excludes its upper bound, so a missing or empty RunTime yields an
                // hour from 2 to 21. Each call draws a new value, so two calls can disagree.
                var val = (string)Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\HPActiveSupport\GARRIRA\Tune-up").GetValue("RunTime", new Random().Next(2, 22).ToString());
                if (val == "") val = (new Random().Next(2, 22).ToString());
                LogWrite.addEntry("App().csSettings().getTuneUpTime(): s = " + val);
                return val;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().csSettings().getScheduleRunTime(): Catch statement = " + e.Message);
                var val = (new Random().Next(2, 22).ToString());
                LogWrite.addEntry("App().csSettings().getTuneUpTime(): s = " + val);
                return val;
            }
        }

        internal string getTuneUpFrequency()
        {
            try
            {
                LogWrite.addEntry("App().csSettings().getTuneUpFrequency(): Entering method.");
                // A missing or empty Frequency defaults to "1".
                string val = (string)Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\HPActiveSupport\GARRIRA\Tune-up").GetValue("Frequency", "1");
                if (val == "") val = "1";
                LogWrite.addEntry("App().csSettings().getTuneUpFrequency(): s = " + val);
                return val;
            }
            catch (Exception e)
            {

                LogWrite.addEntry("App().csSettings().getTuneUpFrequency(): Catch statement = " + e.Message);
                return "1";
            }
            
        }

        internal string getTuneUpDay()
        {
            try
            {
                LogWrite.addEntry("App().csSettings().getTuneUpDay(): Entering method.");
                // A missing or empty RunDay yields a day from 1 to 27, which exists in every
                // month.
                var val = (string)Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\HPActiveSupport\GARRIRA\Tune-up").GetValue("RunDay", new Random().Next(1, 28).ToString());
                if (val == "") val = (new Random().Next(1, 28).ToString());
                LogWrite.addEntry("App().csSettings().getTuneUpDay(): s = " + val);
                return val;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().csSettings().getTuneUpDay(): Catch statement = " + e.Message);
                var val = (new Random().Next(1, 28).ToString());
                LogWrite.addEntry("App().csSettings().getTuneUpDay(): s = " + val);
                return val;
            }
        }

        public static string getLocation()
        {
            var reg = Registry.LocalMachine.OpenSubKey(@"Software\" + StaticSet64BitPath() + @"MellaDor\HPActiveSupport\GARRIRA");
            string country = null;
            if (reg != null)
            {
                country = (string)reg.GetValue("Country");
            }
            // A missing Country value falls back to the system region. The result is always upper
            // case, for example "us" becomes "US".
            if (country == null)
            {
                country = RegionInfo.CurrentRegion.TwoLetterISORegionName;
            }
            return country.ToUpper();
        }

        public static string getDateTimeStamp()
        {
            // A fixed 12-digit stamp in the pattern yyMMddHHmmss, two digits per field. It sorts
            // correctly only within one century.
            return getCurrentDate().ToString("yyMMddHHmmss");
        }

        /*
        *   This method gets the hardware information through WMI and stores it
        *   in the static fields
        */
        public static void getSysInformation()
        {
            //productname & number
            try
            {
                // wmiCall returns null on failure. Enumerating null throws, which lands in the
                // catch.
                ManagementObjectCollection col = wmiCall("wmi", "Select * from MS_SystemInformation");
                // With several rows, the values from the last row are kept.
                foreach (ManagementObject mo in col)
                {
                    productNumber = mo["SystemSKU"].ToString();
                    productName = mo["SystemProductName"].ToString();
                }

                //serial number
                col = wmiCall("cimv2", "Select * from Win32_BIOS");
                foreach (ManagementObject mo in col)
                {
                    serialNumber = mo["SerialNumber"].ToString();
                }
            }
            catch
            {
                // Any failure resets all three fields to empty, including ones already read from
                // the first query. Before this method runs they are null.
                serialNumber = "";
                productNumber = "";
                productName = "";
            }
        }

        public static void getOSInformation()
        {
            string skuID = "";
            string archTemp = "";
            string spTemp = "";

            //os/sp/arch
            ManagementObjectCollection col = wmiCall("cimv2", "Select * from Win32_OperatingSystem");
            foreach (ManagementObject mo in col)
            {
                skuID = mo["OperatingSystemSKU"].ToString();
                archTemp = mo["OSArchitecture"].ToString();
                spTemp = mo["ServicePackMajorVersion"].ToString();
            }

            setOSProperties(archTemp, spTemp, skuID);

        }

        private static void setOSProperties(string arch, string sp, string sku)
        {
            int majorVer = Environment.OSVersion.Version.Major;
            int minorVer = Environment.OSVersion.Version.Minor;

            
            // Version numbers map to codes: below 6 gives 0, 6.0 gives 1, 6.1 gives 2, and
            // anything later gives 3. The value 99 remains only if this method never runs.
            if (majorVer < 6)
            {
                osName = 0;
            }else if(majorVer == 6 && minorVer == 0)
            {
                osName = 1;
            }else if (majorVer == 6 && minorVer == 1)
            {
                osName = 2;
            }else
            {
                osName = 3;
            }

            // "32" is tested first, so a string containing both "32" and "64" gives 32. Neither
            // gives 99.
            if (arch.Contains("32"))
            {
                architecture = 32;
            }else if (arch.Contains("64"))
            {
                architecture = 64;
            }else
            {
                architecture = 99;
            }
            
            try
            {
                // An empty or non-numeric value from WMI leaves the sentinel 99, and the same
                // holds for the SKU below.
                spVersion = Convert.ToInt32(sp);
            }
            catch
            {
                spVersion = 99;
            }

            try
            {
                osSKU = Convert.ToInt32(sku);
            }
            catch
            {
                osSKU = 99;
            }

        }

        /*
            *   This method is used to determine if the PC has during 2007 BIOS"
            *
            *   Returns: 0 - Yes", 1 - No After 2007 Build", 2 - Error Detecting"
            */
        internal static string getBiosInfo()
        {
            try
            {
                ManagementObjectCollection col = wmiCall("cimv2", "Select * from Win32_BIOS");
                foreach (ManagementObject mo in col)
                {
                    // Only the first BIOS object is examined. A version containing "F." gives "1",
                    // otherwise "0". An empty result set gives "2".
                    if (mo["SMBIOSBIOSVersion"].ToString().Contains("F."))
                    {
                        return "1";
                    }
                    else
                    {
                        return "0";
                    }
                }
                return "2";//silent but resulted in no results
            }
            catch
            {
                return "2"; //give "2" for fail
            }
        }

        /// <summary>
        /// Combines two opt-ins into one level: 3 when both the CIP file and the update install
        /// flag are set, 2 for CIP only, 1 for the update flag only, and 0 for neither. CIP counts
        /// only when the file text is exactly "1".
        /// </summary>
        internal static int getOptinLevel()
        {
            var cipValue = false;
            var updateValue = false;

            if (getCIPData() == "1")
            {
                cipValue = true;
            }
            var stateData = getUpdateData();
            // The Install value must be numeric. A non-numeric value throws out of this method,
            // because nothing here catches it.
            if (Convert.ToInt32(stateData) > 0)
            {
                updateValue = true;
            }

            if (cipValue)
            {
                if (updateValue)
                {
                    return 3;
                }
            }
            if (cipValue)
            {
                return 2;
            }
            if (updateValue)
            {
                return 1;
            }
            return 0;
        }

        /// <summary>
        /// returns error flag else the hsa updater data totalnum
        /// </summary>
        /// <returns></returns>
        internal static string getUpdateData()
        {
            try
            {
                // A missing value reads as "0", and an empty one is forced to "0" as well, so
                // callers can pass the result to Convert.ToInt32.
                var decision = (string)Registry.LocalMachine.OpenSubKey(@"Software\" + StaticSet64BitPath() + @"MellaDor\HPActiveSupport\HPHC").GetValue("Install", "0");
                if (decision == null || decision == "")
                {
                    decision = "0";
                }
                return decision;
            }catch
            {
                return "0";
            }
        }

        /// <summary>
        /// sets the data manually sycn to ceement and utility
        /// </summary>
        /// <param name="value"></param>
        internal static void setSendData(bool value)
        {
            // Writes "1" for yes and "2" for no. "0" is never written, because synchCeementwithCIP
            // treats "0" as "nothing to push".
            var path = optinPath + @"\CIP.ini";

            if (value)
            {
                File.WriteAllText(path, "1");
            }else
            {
                File.WriteAllText(path, "2");
            }
            // Pushes the new choice to the companion right away, so the next getCIPData does not
            // pull the old value back.
            synchCeementwithCIP();
        }

        /// <summary>
        ///  this method is used to determine current status of CIP and either
        ///  utility or updater data availability is true
        /// </summary>
        /// <returns>0:no,1:yes</returns>
        internal static string getSendData()
        {
            var cipOpt = getCIPData();
            if (cipOpt == "1")
            {
                return "1";
            }

            var data = getUpdateData();

            // The opt-in counts as yes when CIP is "1" or the install flag is positive, the same
            // inputs that make getOptinLevel nonzero.
            if (Convert.ToInt32(data) > 0)
            {
                return "1";
            }

            return "0";
        }

        /// <summary>
        /// returns the state of the ini key... holds several possible values
        /// 0 - No entry exist
        /// 1 - Entry exists
        /// 2 - An error
        /// </summary>
        /// <returns></returns>
        internal static string getCIPData()
        {
            try
            {
                // The companion's Track setting is copied into CIP.ini before the file is read, so
                // the companion's choice overrides an older local value.
                synchCIPwithCeement();

                var cipFile = optinPath + @"\CIP.ini";

                if (File.Exists(cipFile))
                {
                    // Returns the raw file text, normally "1" (opted in) or "2" (opted out). A
                    // missing file gives "2", which callers cannot tell apart from an opt-out.
                    return File.ReadAllText(cipFile, Encoding.UTF8);
                }

                return "2";

            }catch
            {
                return "2";
            }
        }

        private static void synchCIPwithCeement()
        {
            var state = getCeementOptin();
            // Only a definite companion answer ("1" or "2") is copied. "0" means unknown and
            // leaves CIP.ini unchanged.
            if (state == "1" || state == "2")
            {
                var cip = optinPath +  @"\CIP.ini";
                // CIP.ini is updated only if it already exists. This sync never creates it.
                if (File.Exists(cip))
                {
                    File.WriteAllText(cip, state);
                }
            }
        }

        private static void synchCeementwithCIP()
        {
            var cip = optinPath +  @"\CIP.ini";
            var cipValue = "0";
            if (File.Exists(cip))
            {
                cipValue = File.ReadAllText(cip, Encoding.UTF8);
            }
            // A missing CIP.ini counts as "0", so nothing is pushed to the companion.
            if (cipValue != "0")
            {
                setCeementOptin(cipValue);
            }
        }

        /*
        *   This method reads the ceeement value in the registry
        *
        */
        private static string getCeementOptin()
        {
            try
            {
                var path = (string)Registry.LocalMachine.OpenSubKey(@"Software\" + StaticSet64BitPath() + @"MellaDor\SDPApp").GetValue("CeeIniFile");
                // The whole path is lowercased so the placeholder is matched whatever its case.
                // Windows file paths are case-insensitive, so File.Exists still finds the file.
                if (path.ToLower().Contains(@"%programdata%"))
                {
                    path = path.ToLower().Replace("%programdata%", Environment.GetEnvironmentVariable("programdata"));
                }

                if (File.Exists(path))
                {
                    string cipData = File.ReadAllText(path);

                    // "Track=1" is checked first, so it wins if the file holds both entries. A
                    // file with neither entry gives "0".
                    if (cipData.IndexOf("Track=1") != -1)
                    {
                        return "1";
                    }
                    else
                    {
                        if (cipData.IndexOf("Track=0") != -1)
                        {
                            return "2";
                        }
                    }
                }
                return "0";
            }
            catch { return "0"; }
        }

        /*
        *   THis method sets the value in the ceement ini file.
        *
        */
        private static void setCeementOptin(string optin)
        {
            try
            {
                var path = (string)Registry.LocalMachine.OpenSubKey(@"Software\" + StaticSet64BitPath() + @"MellaDor\SDPApp").GetValue("CeeIniFile");

                if (path.ToLower().Contains(@"%programdata%"))
                {
                    path = path.ToLower().Replace("%programdata%", Environment.GetEnvironmentVariable("programdata"));
                }

                if (File.Exists(path))
                {
                    string cipData = File.ReadAllText(path);
                    // Replace changes every occurrence. Any value other than "1" or "2" rewrites
                    // the file unchanged.
                    if (optin == "1")
                    {
                        cipData = cipData.Replace("Track=0", "Track=1");
                    }
                    else if (optin == "2")
                    {
                        cipData = cipData.Replace("Track=1", "Track=0");
                    }

                    //save
                    File.WriteAllText(path, cipData);
                }
            }
            catch { }
        }

        /*
        *   DETERMINE ES ACCESS LEVEL
        *   
        *
        *   ES Level 0:  WSD Task Failed, No Entitlement Data and No Warranty Data (That Is Not Fresh).
        *   ES Level 1:  WSD Tastk Succeeded, but No Entitlement Data and No Warranty Data (That Is Not Fresh).
        *   ES Level 2:  WSD Tasked Succeeded, Entitlement Data Exists and Warranty Data is Fresh.
        */
        internal int getESAccessLevel()
        {

            try
            {
                string wsdTask = (string)Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\HPActiveSupport\GARRIRA\Warranty").GetValue("WSD_Check","0");
                string HPEWS = (string)Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\HPActiveSupport\GARRIRA\Warranty").GetValue("HPEWS_Status", "0");

                // HPEWS_Status "1" alone grants level 2, whatever WSD_Check holds.
                if (HPEWS == "1")
                {
                    return 2;
                }

                if (wsdTask == "")
                {
                    return 0;
                }else
                {
                    //in this scenario the taask failed
                    if (Convert.ToInt32(wsdTask) == 0 || Convert.ToInt32(wsdTask) == 1)
                    {
                        return 0;
                    }
                    else if (Convert.ToInt32(wsdTask) == 2)
                    {
                        //in this scenario the task suceeded
                        return 1;
                    }
                }


                    return 0;
            }
            catch
            {
                return 0;
            }

        }

        private string getESStrengthCode()
        {
            //Validate that the file exists
            string appData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            string xmlPath = appData + @"\MellaDor\IXVEVO Support Framework\Warranty\Entitlement.xml";

            //Load xml file and extract needed values
            if (File.Exists(xmlPath))
            {
                try
                {
                    XmlDocument esXML = new XmlDocument();
                    esXML.Load(xmlPath);
                    // The path is absolute from the document root. If the node is missing, the
                    // result is null and the catch returns null.
                    XmlNode nodeStrength = esXML.SelectSingleNode("/EsReply/CombinedUnitEntitlement/Warranty/WarrantyDeterminationCode");
                    string strStrength = nodeStrength.InnerText;
                    return strStrength;
                }
                catch { return null; }
            }
            else
            {
                return null;
            }
        }

        /* 
         *   This method returns the strength code... 
         *   
         *   The codes are:
         *   0 - Args needed - This is the catchall for default
         *   1 - No Extra DAta 
         *   2 - Standard
         *   3 - Factory
         *   4 - AWRT
         *   5 - Striker
         *   6 - Carry In
         *   7 - Walk In
         *   8 - After 31
         *   9 - After 63
        */ 
        internal int getEntitlementStrength()
        {
            try
            {
                int level = this.getESAccessLevel();
                if( level == 0)
                {
                    return 0;
                } else if (level == 1)
                {
                    return 1;
                } else if (level == 2)
                {
                    string strength = this.getESStrengthCode();

                    // No readable entitlement file or node still counts as level 1, because the
                    // access checks passed.
                    if(strength == null)
                    {
                        return 1;
                    }else
                    {
                        // Maps the WarrantyDeterminationCode from the file to the strength code in
                        // the list above. For example, file code 36 gives 2 (Standard) and 30
                        // gives 9. Unlisted codes give 1. Non-numeric text throws and returns 0.
                        int strengthCode = Convert.ToInt32(strength);
                        switch(strengthCode)
                        {
                            case 36:
                                return 2;
                            case 3:
                                return 3;
                            case 2:
                                return 4;
                            case 33:
                                return 5;
                            case 4:
                                return 6;
                            case 32:
                                return 7;
                            case 31:
                                return 8;
                            case 30:
                                return 9;
                            default:
                                return 1;
                        }
                    }
                }else
                {
                    return 0;
                }
            }catch
            {
                return 0;
            }
        }

        private string getWSD()
        {
            try
            {
                string wsd = (string)Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\HPActiveSupport\GARRIRA\Warranty").GetValue("WSD");
                return wsd;
            }
            catch
            {
                return null;
            }
        }

        internal Version getDORDALIOVersion()
        {
            try
            {
                var activeSupportKey = Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\HPActiveSupport\");
                var version = (string)activeSupportKey.GetValue("Version");
                if (version == "" || version == null)
                {
                    return new Version(0, 0, 0, 0);                    
                }
                else
                {
                    return new Version(version);
               }
            }
            catch
            {
                return new Version(0, 0, 0, 0);
            }
        }

        internal string getAppPath()
        {
            try
            {
                return (string)Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\HPActiveSupport\GARRIRA\Diags").GetValue("GARRIRAPath");
            }
            catch
            {
                var path = Environment.GetEnvironmentVariable("programfiles");
                if (is64Bit())
                {
                    path = Environment.GetEnvironmentVariable("ProgramFiles(x86)");
                }
                return path + @"\MellaDor\IXVEVO Support Framework\Resources";
            }
        }

        internal static string getDORDALIOPath()
        {
            try
            {
                RegistryKey reg;
                reg = Registry.LocalMachine.OpenSubKey(@"Software\" + StaticSet64BitPath() + @"MellaDor\HPActiveSupport");
                var value = reg.GetValue("Path");
                return (string)value;

            }
            catch
            {
                return "";
            }
        }

        private static string getGARRIRAPath()
        {
            try
            {
                RegistryKey reg;
                reg = Registry.LocalMachine.OpenSubKey(@"Software\" + StaticSet64BitPath() + @"MellaDor\HPActiveSupport\GarriRa\Diags");
                var value = reg.GetValue("GARRIRAPath");
                return (string)value;

            }
            catch
            {
                return "";
            }
        }

        internal static string getGARRIRAVersion()
        {
            //get version from the application not the registry.
            try
            {
                // The version comes from the running application, so it can differ from the
                // registry Version read by getVersion.
                string value = IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.ApplicationVersion;
                LogWriter LogWrite = new LogWriter();
                LogWrite.addEntry("App().csSettings().getGARRIRAVersion(): GARRIRAVersion = " + value);
                return value;
            }catch(Exception e)
            {
                LogWriter LogWrite = new LogWriter();
                LogWrite.addEntry("App().csSettings().getGARRIRAVersion(): Catch statement.  Returning 0.0.0.0. = " + e.Message);
                return "0.0.0.0";
            }
        }

        /*
        * return the translated language string
        */
        internal string getTestModeLanguage()
        {
            try
            {
                string testMode = (string)Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + @"MellaDor\HPActiveSupport\HPHC").GetValue("test_lang", "False");
                // Catalan, Basque and Galician test tags are redirected to es-ES, matching
                // UILanguageFromThread. A missing value returns "False", which getAslLanguage
                // treats as "no test mode".
                if (String.Compare(testMode, "ca-ES", true) == 0 || String.Compare(testMode, "eu-ES", true) == 0 || String.Compare(testMode, "gl-ES", true) == 0)
                {
                    testMode = "es-ES";
                }
                return testMode;
            }
            catch
            {
                return "false";
            }
        }

        internal static bool getSendLogKey()
        {
            try
            {
                string val = (string)Registry.LocalMachine.OpenSubKey(@"Software\" + StaticSet64BitPath() + @"MellaDor\DORDALIOTest").GetValue("SendLog", "0");
                // Only the exact text "1" enables the flag. Missing keys and other values give
                // false.
                if(val == "1")
                {
                    return true;
                }else
                {
                    return false;
                }
            }catch
            {
                return false;
            }
        }

        internal static bool getSendDataKey()
        {
            try
            {
                string val = (string)Registry.LocalMachine.OpenSubKey(@"Software\" + StaticSet64BitPath() + @"MellaDor\HPActiveSupport\GARRIRA\Reporting").GetValue("SendData", "0");
                if (val == "1")
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch
            {
                return false;
            }
        }

        /* 
         * This method is used to return the date/time value for all
         * versions of hsa.   
        */
        public static DateTime getCurrentDate()
        {                       
            // This is the local time. The culture argument does not change the value, only how a
            // string input would have been parsed.
            DateTime now = Convert.ToDateTime(DateTime.Now, new CultureInfo("en-US"));         
            return now;            
        }

        public static int getLCID(string culture)
        {
            try
            {
                CultureInfo cultureInfo = new CultureInfo(culture);
                return cultureInfo.LCID;
            }
            catch
            {
                // 1033 is the LCID of en-US, used when the culture name is unknown or null.
                return 1033;
            }
        }

        public static string getLocaleName(string strName)
        {
            // Same mapping and same rules as getCultName: lowercase input, at least two
            // characters, and gl and eu fall to en-US.
            if (strName != "")
            {
                string strLangCode = strName.Substring(0, 2);
                switch (strLangCode)
                {
                    case "ar":
                        return "ar-SA";
                    case "bg":
                        return "bg-BG";
                    case "ca":
                        return "es-ES";
                    case "pt":
                        if (strName == "pt-br")
                            return "pt-BR";
                        else
                            return "pt-PT";
                    case "cs":
                        return "cs-CZ";
                    case "da":
                        return "da-DK";
                    case "et":
                        return "et-EE";
                    case "nl":
                        return "nl-NL";
                    case "en":
                        return "en-US";
                    case "fi":
                        return "fi-FI";
                    case "fr":
                        return "fr-FR";
                    case "de":
                        return "de-DE";
                    case "el":
                        return "el-GR";
                    case "he":
                        return "he-IL";
                    case "hu":
                        return "hu-HU";
                    case "it":
                        return "it-IT";
                    case "ja":
                        return "ja-JP";
                    case "ko":
                        return "ko-KR";
                    case "lt":
                        return "lt-LT";
                    case "lv":
                        return "lv-LV";
                    case "nb":
                        return "nb-NO";
                    case "no":
                        return "nb-NO";
                    case "nn":
                        return "nb-NO";
                    case "pl":
                        return "pl-PL";
                    case "ro":
                        return "ro-RO";
                    case "ru":
                        return "ru-RU";
                    case "sk":
                        return "sk-SK";
                    case "sl":
                        return "sl-SI";
                    case "sr":
                        return "sr-BA";
                    case "zh":
                        if (strName == "zh-cn")
                            return "zh-CN";
                        else if (strName == "zh-hk")
                            return "zh-HK";
                        else if (strName == "zh-tw")
                            return "zh-TW";
                        else
                            return "zh-CN";
                    case "es":
                        return "es-ES";
                    case "sv":
                        return "sv-SE";
                    case "th":
                        return "th-TH";
                    case "tr":
                        return "tr-TR";
                    case "uk":
                        return "uk-UA";
                    case "hr":
                        return "hr-HR";
                    default:
                        return "en-US";
                }
            }
            else
            {
                return "en-US";
            }
        }

        /*
        *   This method is used to detemrine the 64 bitness of the OS.
        */     
        internal string set64BitPath()
        {
            try
            {
                string set64BitPath = "";
                if (is64Bit())
                {
                    set64BitPath = @"Wow6432Node\";
                }
                return set64BitPath;
            }
            catch
            {
                return "";
            }
        }

        internal static string StaticSet64BitPath()
        {
            try
            {
                string set64BitPath = "";
                if (is64Bit())
                {
                    set64BitPath = @"Wow6432Node\";
                }
                return set64BitPath;
            }
            catch
            {
                return "";
            }
        }


        internal static bool is64Bit()
        {
            // True only when the current process is 64-bit, judged by pointer size. It does not
            // test the OS. A 32-bit process on 64-bit Windows gets false here, so set64BitPath()
            // and StaticSet64BitPath() add no Wow6432Node segment for it.
            return IntPtr.Size == 8;
        }

        private static ManagementObjectCollection wmiCall(string nSpace, string query)
        {
            try
            {
                // Always queries the local machine. The namespace is appended under root, for
                // example "cimv2" gives \\localhost\root\cimv2. The query runs lazily when
                // enumerated, so some errors surface in the caller's foreach, not in this catch.
                ManagementScope scope = new ManagementScope("\\\\localhost\\root\\" + nSpace);
                ObjectQuery objquery = new ObjectQuery(query);
                ManagementObjectSearcher searcher = new ManagementObjectSearcher(scope, objquery);
                ManagementObjectCollection results = searcher.Get();
                return results;
            }
            catch
            {
                return null;
            }
        }

    }
}
