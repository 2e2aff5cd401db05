using IXVEVO.SupportFramework.Shared.DiagLog;
using Microsoft.Win32;
using System;
using System.IO;
using System.Net;

namespace LHAdmin.Utilities
{
    /// <summary>
    /// Resolves the assistant's download link through a redirector page, then saves the file into
    /// the per-user temp folder and checks its signature.
    /// </summary>
    public static class DownloadUtil
    {
        private static readonly string DORDALIOProductUrl = "http://redirector.example/helpandsupport/npc/npcRedirectorPage.asp?Context=softpaqforLH";

        public static readonly string DownloadsFolder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\MellaDor\\IXVEVO Support Framework\\Temp\\";

        /// <summary>
        /// Gets the redirector URL.
        /// </summary>
        internal static string GetRedirectorURL()
        {
            // Check whether a test key has been set and use this URL instead
            if (DebugLog.isDebug)
            {
                try
                {
                    RegistryKey baseKey = Registry.LocalMachine.OpenSubKey("Software\\" + SharedCommon.Set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRATest");
                    object setting = baseKey.GetValue("RedirectServer");
                    if (setting != null)
                    {
                        // The same Context query is appended to the override, so the value read
                        // from the registry must be a base URL without a query string.
                        return setting.ToString() + "?Context=softpaqforLH";
                    }
                }
                catch
                {
                }
            }

            return DORDALIOProductUrl;
        }

        /// <summary>
        /// Downloads the specified SoftPaq
        /// </summary>
        /// <param name="fileName">The name of the file to store in the downloads folder</param>
        public static bool DownloadFile(string fileName)
        {
            // Get the redirector URL
            string redirectorURL = GetRedirectorURL();

            //Make sure redirectorURL is not 'null' or 'empty'
            if (string.IsNullOrEmpty(redirectorURL) == true)
            {
                return false;
            }

            string downloadFolder = DownloadsFolder;

            string localFilePath = downloadFolder + fileName;

            // Use a local variable to store the HTML result
            string downloadLocation = string.Empty;

            try
            {
                // Use .Net Web Client to fetch the DORDALIO download URL from the redirector
                WebClient client = new WebClient();
                string htmlResult = client.DownloadString(redirectorURL);
                client.Dispose();
                // Parse the tags from the HTML
                if (!string.IsNullOrEmpty(htmlResult))
                {
                    string preText = "var redirectUrl = '"; //'; for notepad++
                    string postText = "';</script>";

                    // Get the start of the preText
                    int preStart = htmlResult.IndexOf(preText);

                    // If the start was found
                    if (preStart > 0)
                    {
                        // Skip over the pre text to the start of the URL to download
                        // NOTE: When this is not the desired SoftPaq this will not be found and will not be parsed in
                        preStart += preText.Length;

                        // Get the end of the postText
                        int postStart = htmlResult.IndexOf(postText, preStart);

                        // Now extract the URL from the code
                        downloadLocation = htmlResult.Substring(preStart, postStart - preStart);
                    }
                }

                // If not found then fail
                if (string.IsNullOrEmpty(downloadLocation) == true)
                {
                    return false;
                }

                // Make sure the Downloads folder exists

                if (System.IO.Directory.Exists(downloadFolder) == false)
                {
                    System.IO.Directory.CreateDirectory(downloadFolder);
                }

                //Make sure the local file path does not exist before downloading
                if (File.Exists(localFilePath) == true)
                {
                    // Any older file with the same name is deleted first, so the signature check
                    // only ever sees the new download.
                    File.Delete(localFilePath);
                }

                // Use .Net Web Client to perform the file download
                WebClient webClient = new WebClient();
                webClient.DownloadFile(new Uri(downloadLocation), localFilePath);

            }
            catch
            {
                // Do not throw exceptions from this function
                return false;
            }

            //Make sure the file exists on the file system before validating with WinTrust
            if (File.Exists(localFilePath) == true)
            {
                //Validate the downloaded file with Microsoft Wintrust
                return SoftPaqSecurity.VerifyHPSignature(localFilePath);
            }
            else
            {
                return false;
            }

        }

    }
}
