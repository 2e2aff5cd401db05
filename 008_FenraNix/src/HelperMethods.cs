using System;
using System.IO;
using System.Net;
using Microsoft.Win32;
using System.Windows.Forms;
using System.Xml;
using IXVEVO.SupportFramework.Common.Security;
using System.Management;

namespace FenraNix
{
    class HelperMethods
    {
        public static System.Collections.ArrayList installedLanguages = new System.Collections.ArrayList();


        internal static string  DebugRegKeyPath
        {
        	get { return @"Software\" + Set64BitPath() + @"MellaDor\DORDALIOTest\FenraNix";}
        }
        internal static RegistryKey _HPActiveSupportRegKey = null;
        internal static RegistryKey HPActiveSupportRegKey
        {
            get
            {
                if (_HPActiveSupportRegKey == null)
                {
                    try
                    {
                        _HPActiveSupportRegKey = Registry.LocalMachine.OpenSubKey(@"Software\" + Set64BitPath() + @"MellaDor\HPActiveSupport", true);
                    }
                    catch (Exception)
                    {
                    }
                }
                return _HPActiveSupportRegKey;
            }
        }

        internal static RegistryKey _GARRIRARegKey = null;
        internal static RegistryKey GARRIRARegKey
        {
            get
            {
                if (_GARRIRARegKey == null)
                {
                    try
                    {
                        _GARRIRARegKey = HelperMethods.HPActiveSupportRegKey.OpenSubKey("GARRIRA", true);
                    }
                    catch (Exception)
                    {
                    }
                }
                return _GARRIRARegKey;
            }
        }


        internal static string _MainAppPath = String.Empty;
        internal static string MainAppPath
        {
            get
            {
                if (_MainAppPath == String.Empty)
                {
                    try
                    {
                        _MainAppPath = (string)HPActiveSupportRegKey.GetValue("Path", @"C:\Program Files" + (IntPtr.Size == 8 ? String.Empty : " (x86)") + @"\MellaDor\IXVEVO Support Framework\");
                    }
                    catch { }
                }
                if (!_MainAppPath.EndsWith("\\"))
                {
                    _MainAppPath += "\\";
                }
                return _MainAppPath;
            }
        }


        internal static string ProductLineCode
        {
            get
            {
                string retVal = "KV";
                try
                {
                    retVal = (string)HPActiveSupportRegKey.GetValue("ProductLine", String.Empty);
                    if (retVal.ToLower() == "touchsmart")
                    {
                        retVal = "TS";
                    }
                    else if (retVal.Length >= 11)
                    {
                        retVal = retVal.Substring(9, 2);
                    }
                }
                catch { }
                return retVal;
            }
        }


        internal static string _ServerLocation = String.Empty;
        internal static string ServerLocation
        {
            get
            {
                if (_ServerLocation == String.Empty)
                {
                    // first, look in the registry
                    RegistryKey cRegKey = Registry.LocalMachine.OpenSubKey(DebugRegKeyPath);
                    if (cRegKey != null)
                    {
                        _ServerLocation = (String)cRegKey.GetValue("ServerLocation", String.Empty);
                    }

                    // last resort use the default
                    if(_ServerLocation == String.Empty)
                    {
                        _ServerLocation = "http://" + getACServer() + "/HPApps/OnlineDiag/ActiveCheck/" + (string)HPActiveSupportRegKey.GetValue("ProductLine", String.Empty) + "/" + (string)GARRIRARegKey.GetValue("ConfigVersion", String.Empty) + "/GARRIRA";
                    }
                }
                return _ServerLocation;
            }
        }


        internal static bool RunProcess(string path, bool hideWindow = true, string args = "", int timeout = 0)
        {
            if (File.Exists(path))
            {
                System.Diagnostics.ProcessStartInfo startInfo = new System.Diagnostics.ProcessStartInfo();
                startInfo.FileName = path;
                startInfo.Arguments = args;
                if (hideWindow)
                {
                    startInfo.CreateNoWindow = true;
                    startInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
                }
                System.Diagnostics.Process	p = System.Diagnostics.Process.Start(startInfo);
                if (timeout == 0)
                {
                    p.WaitForExit();
                    return true;
                }
                else
                {
                    return p.WaitForExit(timeout);
                }
            }
            return false;
        }


        internal static bool ServerFileExists(string filename)
        {
            try
            {
                if (filename.ToLower().StartsWith("http"))
                {
                    //Creating the HttpWebRequest
                    HttpWebRequest request = WebRequest.Create(filename) as HttpWebRequest;
                    request.Method = "HEAD";
                    request.Credentials = CredentialCache.DefaultCredentials;
                    request.Proxy = WebRequest.DefaultWebProxy;
                    request.KeepAlive = false;
                    request.Timeout = 3000;
                    //Getting the Web Response.
                    using (HttpWebResponse response = request.GetResponse() as HttpWebResponse)
                    {
                        //Returns TRUE if the Status code == 200
                        bool retVal = false;
                        if (response.StatusCode == HttpStatusCode.OK)
                        {
                            retVal = true;
                        }
                        response.Close();
                        return retVal;
                    }
                }
                else
                {
                    return File.Exists(filename);
                }
            }
            catch { }
            return false;
        }


        internal static bool DownloadFileFromServer(string serverFile, string destinationFilePath)
        {
            Boolean isDownloadSuccess = false;
            if (DebugLog.isDebug)
            {
                DebugLog.debugMessage("DownloadFileFromServer: for " + serverFile + " to " + destinationFilePath);

            }
            try
            {
                if (serverFile.ToLower().StartsWith("http"))
                {
                    using (WebClient wc = new WebClient())
                    {
                        wc.Proxy = WebRequest.DefaultWebProxy;
                        wc.Proxy.Credentials = CredentialCache.DefaultCredentials;
                        wc.DownloadFile(serverFile, destinationFilePath);
                    }
                }
                else
                {
                    if (File.Exists(serverFile))
                    {
                        File.Copy(serverFile, destinationFilePath, true);
                    }
                }
                isDownloadSuccess = File.Exists(destinationFilePath);
            }
            catch (Exception ex)
            {
                if (DebugLog.isDebug)
                {
                    DebugLog.debugMessage("DownloadFileFromServer: exception: " + ex.Message);
                }
            }
            if (DebugLog.isDebug)
            {
                DebugLog.debugMessage("DownloadFileFromServer: Exiting with isDownloadSuccess=" + isDownloadSuccess);

            }
            return isDownloadSuccess;
        }


        internal static System.Collections.ArrayList getSupportedLanguages()
        {
            if (installedLanguages.Count > 0)
            {
                return installedLanguages;
            }
            String[] subKeys;
            try
            {
                RegistryKey langRegKey = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Control\MUI\UILanguages");
                subKeys = langRegKey.GetSubKeyNames();
            }
            catch
            {
                subKeys = new string[] { "en-US" };
            }
            for (int i = 0; i < subKeys.Length; i++)
            {
                String systemRoot = Environment.GetEnvironmentVariable("systemroot");
                String locale = subKeys[i].ToString();
                string lang_cab = ServerLocation + "/Translations/" + locale + "/localize_" + locale + ".cab";
                if (ServerFileExists(lang_cab))
                {
                    installedLanguages.Add(locale);
                    Directory.CreateDirectory(MainAppPath + "Resources\\Translations\\" + locale);
                    if (new Version(Environment.OSVersion.Version.Major, Environment.OSVersion.Version.Minor) <= new Version("6.1"))
                    {
                        Directory.CreateDirectory(systemRoot + "\\Help\\Oem\\" + locale);
                    }
                }
            }
            return installedLanguages;
        }


        internal static String Set64BitPath()
        {
            if (IntPtr.Size == 8)
            {
                return @"Wow6432Node\";
            }
            else
            {
                return String.Empty;
            }
        }

        internal static Version getResourceVersion()
        {
            try
            {
                return new Version((string)GARRIRARegKey.GetValue("ResourceVersion", "0.0.0.0"));
            }
            catch { }
            return new Version("0.0.0.0");
        }

        internal static void setHASUpdated()
        {
            try
            {
                HelperMethods.GARRIRARegKey.SetValue("InitHelpUpdater", "1");
            }
            catch
            {
            }
        }


        internal static void setResourceVersion(string strVersion)
        {
            try
            {
                HelperMethods.GARRIRARegKey.SetValue("ResourceVersion", strVersion);
            }
            catch
            {
            }
        }


        internal static Version getWarrantyVersion()
        {
            try
            {
                object wVersion = HelperMethods.GARRIRARegKey.GetValue("WarrantyVersion");
                return new Version((string)wVersion);
            }
            catch { }
            return new Version("0.0.0.0");
        }

        internal static Version getDisclaimerVersion()
        {
            try
            {
                string disclaimerXML = MainAppPath + "Resources\\Disc\\GARRIRA_Disc.xml";
                System.Xml.XmlDocument xDoc = new System.Xml.XmlDocument();
                xDoc.Load(disclaimerXML);
                return new Version(xDoc.DocumentElement.SelectSingleNode(@"/GARRIRA_Disc/DiscVersion").InnerText);
            }
            catch { }
            return new Version("0.0.0.0");
        }

        internal static void setWarrantyVersion(string strVersion)
        {
            try
            {
                HelperMethods.GARRIRARegKey.SetValue("WarrantyVersion", strVersion);
            }
            catch
            {
            }
        }


        internal static void setTopicTitle(string locale, string name)
        {

            try
            {
                RegistryKey HAKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Assistance\Client\1.0\Namespaces\OEM\" + locale + @"\Titles", true);
                HAKey.SetValue(name + "_" + locale, "");
            }
            catch
            {
                RegistryKey HAKey = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Microsoft\Assistance\Client\1.0\Namespaces\OEM\" + locale + @"\Titles");
                HAKey.SetValue(name + "_" + locale, "");
            }
        }


        internal static Version getHASVersion()
        {
            try
            {
                object resVersion = HelperMethods.GARRIRARegKey.GetValue("HASVersion");
                return new Version((string)resVersion);
            }
            catch { }
            return new Version("0.0.0.0");
        }


        internal static void setHASVersion(string strVersion)
        {
            try
            {
                HelperMethods.GARRIRARegKey.SetValue("HASVersion", strVersion);
            }
            catch
            {
            }
        }


        internal static string _HealthCheckPath = String.Empty;
        internal static string HealthCheckPath
        {
            get
            {
                if (_HealthCheckPath == String.Empty)
                {
                    _HealthCheckPath = (string)HelperMethods.HPActiveSupportRegKey.OpenSubKey("HPHC").GetValue("Path", @"C:\Program Files" + (IntPtr.Size == 8 ? String.Empty : " (x86)") + @"\MellaDor\IXVEVO Health Check\");
                }
                return _HealthCheckPath;
            }
        }

        internal static void setReload()
        {
            try
            {
                RegistryKey garriraUserRegKey = null;

                string strSIDValue = GetSIDValue();

                if (strSIDValue == "")
                {
                    if (DebugLog.isDebug)
                    {
                        DebugLog.debugMessage("setReload: SIDValue is empty");
                    }
                    garriraUserRegKey = Registry.CurrentUser.OpenSubKey(@"Software\MellaDor\GARRIRA", true);
                }
                else
                {
                    if (DebugLog.isDebug)
                    {
                        DebugLog.debugMessage("setReload: getting users key with SIDValue " + strSIDValue);
                    }
                    garriraUserRegKey = Registry.Users.OpenSubKey(strSIDValue + @"\Software\MellaDor\GARRIRA", true);
                }

                if (garriraUserRegKey == null)
                {
                    if (DebugLog.isDebug)
                    {
                        DebugLog.debugMessage("setReload: garriraUserRegKey is null");
                    }
                }
                else
                {
                    if (DebugLog.isDebug)
                    {
                        DebugLog.debugMessage("setReload: garriraUserRegKey is valid, setting Reload=1");
                    }
                    garriraUserRegKey.SetValue("Reload", "1");
                }
            }
            catch (Exception ex)
            {
                if (DebugLog.isDebug)
                {
                    DebugLog.debugMessage("setReload: exception: " + ex.Message);
                }
            }
        }


        internal static string getACServer()
        {
            try
            {
                RegistryKey cpssRepair = Registry.LocalMachine.OpenSubKey(@"Software\" + Set64BitPath() + @"MellaDor\CPSS");
                object cpssObject = cpssRepair.GetValue("ServerName");
                return (string)cpssObject;
            }
            catch { }
            return "";
        }


        internal static bool isFileSigned(string fileName)
        {
            try
            {
                //Exception will be thrown if no signature.
                if (!WinTrust.VerifyEmbeddedSignature(fileName))
                {
                    return false;
                }
                System.Security.Cryptography.X509Certificates.X509Certificate certificate = System.Security.Cryptography.X509Certificates.X509Certificate.CreateFromSignedFile(fileName);

                string fileSubject = Validation.GetSubjectOrganization(certificate);
                if (fileSubject.ToLower().StartsWith("mellador"))
                {
                    return true;
                }
            }
            catch (System.Security.Cryptography.CryptographicException)
            {
            }
            return false;
        }


        internal static bool checkVista()
        {
            //Connect to local machine scope
            ManagementScope msManagementScope = new ManagementScope(@"\\.\root\cimv2");
            //To get the name of the OS, use the Win32_OperatingSystem class
            ManagementObject moOperatingSystem = new ManagementObject(msManagementScope, new ManagementPath("Win32_OperatingSystem=@"), new ObjectGetOptions());
            string osName = moOperatingSystem["Name"].ToString();
            if (osName.ToLower().IndexOf("vista") != -1)
            {
                return true;
            }
            return false;
        }



        internal static void endHelpUpd()
        {
            setHASUpdated();
        }

        internal static void setCustomH1SInfo(Resource res)
        {
            try
            {
                string subKey = @"SOFTWARE\Microsoft\Assistance\Client\1.0\Namespaces\OEM\TopicProperties\";
                if (res.IsHomepage)
                {
                    subKey += "mshelp://help/?id=home";
                }
                else if (res.IsEscalationPage)
                {
                    subKey += "mshelp://help/?id=escalation";
                }
                if (res.IsHomepage || res.IsEscalationPage)
                {
                    RegistryKey subRegKey = Registry.LocalMachine.CreateSubKey(subKey);
                    subRegKey.SetValue("RedirectURL", res.RedirectURL);
                    subRegKey.SetValue("CSS", res.CSS);
                }
            }
            catch { }
        }

        internal static XmlNode AddOrUpdateXmlNode(ref XmlDocument xmlDoc, string name, string value = null, XmlNode parentNode = null)
        {
            XmlNode retVal = null;
            bool pnChildFound = false;
            if (parentNode != null)
            {
                retVal = parentNode.SelectSingleNode(name);
            }
            if (retVal == null)
            {
                retVal = xmlDoc.CreateElement(name);
            }
            else
            {
                pnChildFound = true;
            }
            if (value != null && !String.IsNullOrEmpty(value))
            {
                retVal.InnerText = value;
            }
            if (parentNode != null && !pnChildFound)
            {
                parentNode.AppendChild(retVal);
            }
            return retVal;
        }

        internal static void DeleteFile(string fileName)
        {
            if (File.Exists(fileName))
            {
                try
                {
                    File.Delete(fileName);
                }
                catch (Exception)
                {
                }
            }
        }

        internal static string GetFileVersion(string filePath)
        {
            try
            {
#if COM_STANDIN
                return IxStubs.FileSystemObject.GetFileVersion(filePath);
#endif
                Type classType = Type.GetTypeFromCLSID(new Guid("0D43FE01-F093-11CF-8940-00A0C9054228"));
                object helperClass = Activator.CreateInstance(classType);

                return classType.InvokeMember("GetFileVersion", System.Reflection.BindingFlags.InvokeMethod, null, helperClass, new object[] { filePath }).ToString();
            }
            catch (Exception)
            {
            }
            return String.Empty;
        }


        internal static bool UnzipFile(string zipPath, string destinationPath)
        {
            bool isUnzipSuccess = false;
            if (DebugLog.isDebug)
            {
                DebugLog.debugMessage("UnzipFile: Entered for " + zipPath + " unzipping to " + destinationPath);
            }
            try
            {
                string unzip = HelperMethods.HealthCheckPath + "Tools\\unzip.exe";
                string args = "-qq \"" + zipPath + "\" -d \"" + destinationPath + "\"";
                if(isFileSigned(zipPath) && HelperMethods.RunProcess(unzip, true, args, 300000))
                {
                    if (File.Exists(zipPath))
                    {
                        File.Delete(zipPath);
                    }
                    isUnzipSuccess = true;
                }
            }
            catch (Exception ex)
            {
                if (DebugLog.isDebug)
                {
                    DebugLog.debugMessage("UnzipFile: exception: " + ex.Message);
                }
            }
            if (DebugLog.isDebug)
            {
                DebugLog.debugMessage("UnzipFile: Exiting with isUnzipSuccess=" + isUnzipSuccess);
            }
            return isUnzipSuccess;
        }


        internal static string GetSIDValue()
        {
            string sSIDValue = "";

            try
            {
                System.Management.ObjectQuery objectQuery = new System.Management.ObjectQuery("Select * from Win32_Process Where Name = 'GARRIRA.exe'");
                System.Management.ManagementObjectSearcher managementObjectSearcher = new System.Management.ManagementObjectSearcher(objectQuery);
                //If no GARRIRA process then return empty string
                if (managementObjectSearcher.Get().Count == 0)
                {
                    return sSIDValue;
                }
                foreach (System.Management.ManagementObject managementObject in managementObjectSearcher.Get())
                {
                    String[] sOwnerInformation = new String[1];
                    managementObject.InvokeMethod("GetOwnerSid", (object[])sOwnerInformation);
                    sSIDValue = sOwnerInformation[0];
                    break;
                }
            }
            catch (Exception)
            {
                return sSIDValue;
            }

            return sSIDValue;
        }


        public HelperMethods()
        {
        }

        internal static void PostIISLog(string statusCodes, int needed, int applied, string exceptionText, string fromVersion = "")
        {
            if (DateTime.Today > new DateTime(2013, 12, 31))
            {
                return;
            }

            string toVersion = "same";
            if (fromVersion == "")
            {
                fromVersion = Application.ProductVersion.ToString();
            }
            else
            {
                toVersion = Application.ProductVersion.ToString();
            }
            string urlData = "http://logs.example/helpandsupport/FenraNix.html";
            HttpWebRequest webRequest = null;
            try
            {
                int maxExceptionTextLen = 120;
                string shortErrorText = String.Empty;
                if (exceptionText.Length > maxExceptionTextLen)
                {
                    shortErrorText = exceptionText.Substring(0, maxExceptionTextLen);
                }
                else
                {
                    shortErrorText = exceptionText;
                }
                if (shortErrorText != String.Empty)
                {
                    shortErrorText = "&ErrorText=" + shortErrorText;
                }
                string iisLog = "?pl=" + ProductLineCode + "&from=" + fromVersion + "&to=" + toVersion + "&DORDALIOVer=" + (string)HPActiveSupportRegKey.GetValue("Version", "N/A") + "&needed=" + needed.ToString() + "&applied=" + applied.ToString() + "&statusCodes=" + statusCodes + shortErrorText + "&end";
                if (DebugLog.isDebug)
                {
                    DebugLog.debugMessage("PostIISLog: " + iisLog);
                }
                webRequest = WebRequest.Create(urlData + iisLog) as HttpWebRequest;
                webRequest.Timeout = 10000;
                webRequest.GetResponse();
            }
            catch { }
            webRequest = null;
        }
    }
}
