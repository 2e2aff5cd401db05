/*
 * Gathers facts about the local machine and writes them as named contact-option parameters through
 * a ServiceInterface, starting the service first if it is not running. Main calls
 * updateContactOptionParameters, which first runs Clean to clear the previous parameter set while
 * carrying over the last-update value and the three product OID values. It then writes config,
 * version, language, OS, product line, product ID, product number, resource version and system ID
 * values. When the registry lacks any of the three OIDs, ProductInformation.Load posts the product
 * number to a lookup service, and the OIDs from its first JSON result are written. The static
 * fields of Program hold the shared service client and the three OID value names used for both
 * reading and writing.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using IXVEVO.SupportFramework.Common.AppProperties;
using IXVEVO.SupportFramework.Logging;
using System.Net;
using System.Text;
using Microsoft.Win32;
using IXVEVO.SupportFramework.Common.Controller; 
using IXVEVO.SupportFramework.ServiceManager.Interfaces; 
using SystemInformation = IXVEVO.SupportFramework.Common.SystemInformation;

namespace ContactOptionParameters
{
    /// <summary>
    /// Data contract mirroring one element of the JSON array returned by the product lookup
    /// service; each DataMember field name is the JSON key it is read from, so renaming a field
    /// changes which key fills it.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute]
    internal class ProductInformation
    {
        /// <summary>
        /// Text and address pair used for each of the four link members.
        /// </summary>
        [System.Runtime.Serialization.DataContractAttribute]
        public class ProductLookupLink
        {
            [System.Runtime.Serialization.DataMember]
            public string Text;

            [System.Runtime.Serialization.DataMember]
            public string Uri;
        }

        [System.Runtime.Serialization.DataMember]
        public string LgImgUri;

        [System.Runtime.Serialization.DataMember]
        public string SmImgUri;

        [System.Runtime.Serialization.DataMember]
        public ProductLookupLink FaqLink;

        [System.Runtime.Serialization.DataMember]
        public ProductLookupLink ManualLink;

        [System.Runtime.Serialization.DataMember]
        public ProductLookupLink SupportLink;

        [System.Runtime.Serialization.DataMember]
        public ProductLookupLink SoftwareLink;

        [System.Runtime.Serialization.DataMember]
        public string SupportSubcategoryOid;

        [System.Runtime.Serialization.DataMember]
        public string ProductNumberOid;

        [System.Runtime.Serialization.DataMember]
        public string ProductLineCode;

        [System.Runtime.Serialization.DataMember]
        public string Audience;

        [System.Runtime.Serialization.DataMember]
        public string IdMethod;

        [System.Runtime.Serialization.DataMember]
        public string ProductNumber;

        [System.Runtime.Serialization.DataMember]
        public string ProductNameOid;

        [System.Runtime.Serialization.DataMember]
        public string SupportNameOid;

        [System.Runtime.Serialization.DataMember]
        public string ProductName;

        [System.Runtime.Serialization.DataMember]
        public string ProductSeriesOid;

        [System.Runtime.Serialization.DataMember]
        public string ProductBigSeriesOid;

        [System.Runtime.Serialization.DataMember]
        public string SerialNumber;

        [System.Runtime.Serialization.DataMember]
        public string Pid;

        [System.Runtime.Serialization.DataMember]
        public string DetectMethod;

        /// <summary>
        /// Posts the product number as JSON, reads the whole response as text, deserializes it as
        /// an array and copies its first element into this instance. Returns true only when that
        /// array has at least one element. An empty array returns false, and any exception from the
        /// request, the response or deserialization is swallowed and also returns false, leaving
        /// the fields as they were.
        /// </summary>
        public bool Load(string productNumber)
        {
            string url = "http://productlookup.example/ediags/solutions/ProductIdentification";
            HttpWebRequest httpWebRequest = WebRequest.Create(url) as HttpWebRequest;
            httpWebRequest.Proxy = WebRequest.DefaultWebProxy;
            httpWebRequest.ContentType = "application/json; charset=utf-8";
            httpWebRequest.Method = "POST";
            // For a product number ABC123 the body is {"pk":[{"ProductNumber":"ABC123"}]}; the
            // number is inserted as it is.
            string postData = "{\"pk\":[{\"ProductNumber\":\"" + productNumber + "\"}]}";
            byte[] array = Encoding.UTF8.GetBytes(postData);
            // ContentLength is set from the encoded byte count before the request stream is
            // opened, since the UTF-8 length can differ from the string length.
            httpWebRequest.ContentLength = array.Length;

            try
            {
                string productInfo;
                using (Stream requestStream = httpWebRequest.GetRequestStream())
                {
                    requestStream.Write(array, 0, array.Length);
                    // The response is requested only after the whole body has been written to the
                    // request stream.
                    using (HttpWebResponse httpWebResponse = httpWebRequest.GetResponse() as HttpWebResponse)
                    {
                        using (Stream responseStream = httpWebResponse.GetResponseStream())
                        {
                            StreamReader streamReader;
                            streamReader = new StreamReader(responseStream);
                            productInfo = streamReader.ReadToEnd();
                        }
                    }
                }
                var infoArray = JsonDeserialize<ProductInformation[]>(productInfo);
                if (infoArray.Length > 0)
                {
                    CopyToThis(infoArray[0]);
                    return true;
                }
                else
                    return false;
            }
            catch (Exception)
            {
            }
            return false;
        }

        /// <summary>
        /// Builds a DataContractJsonSerializer for T and reads the UTF-8 bytes of the string; Load
        /// uses it with ProductInformation[] so the service's top-level JSON array maps to an array
        /// of this type.
        /// </summary>
        private T JsonDeserialize<T>(string jsonString)
        {
            var ser = new System.Runtime.Serialization.Json.DataContractJsonSerializer(typeof(T));
            var stream = new MemoryStream(Encoding.UTF8.GetBytes(jsonString));
            return (T)ser.ReadObject(stream);
        }

        /// <summary>
        /// Copies every field from the deserialized element. The four links are always replaced by
        /// new ProductLookupLink objects, so after a successful Load they are never null even when
        /// the response omitted them; in that case their Text and Uri are null.
        /// </summary>
        private void CopyToThis(ProductInformation pi)
        {
            this.LgImgUri = pi.LgImgUri;
            this.SmImgUri = pi.SmImgUri;
            this.SupportSubcategoryOid = pi.SupportSubcategoryOid;
            this.ProductNumberOid = pi.ProductNumberOid;
            this.ProductLineCode = pi.ProductLineCode;
            this.Audience = pi.Audience;
            this.IdMethod = pi.IdMethod;
            this.ProductNumber = pi.ProductNumber;
            this.ProductNameOid = pi.ProductNameOid;
            this.SupportNameOid = pi.SupportNameOid;
            this.ProductName = pi.ProductName;
            this.ProductSeriesOid = pi.ProductSeriesOid;
            this.ProductBigSeriesOid = pi.ProductBigSeriesOid;
            this.SerialNumber = pi.SerialNumber;
            this.Pid = pi.Pid;
            this.DetectMethod = pi.DetectMethod;
            this.FaqLink = new ProductLookupLink();
            this.FaqLink.Text = pi.FaqLink != null ? pi.FaqLink.Text : null;
            this.FaqLink.Uri = pi.FaqLink != null ? pi.FaqLink.Uri : null;
            this.ManualLink = new ProductLookupLink(); 
            this.ManualLink.Text = pi.ManualLink != null ? pi.ManualLink.Text : null;
            this.ManualLink.Uri = pi.ManualLink != null ? pi.ManualLink.Uri : null; 
            this.SupportLink = new ProductLookupLink();
            this.SupportLink.Text = pi.SupportLink != null ? pi.SupportLink.Text : null;
            this.SupportLink.Uri = pi.SupportLink != null ? pi.SupportLink.Uri : null;
            this.SoftwareLink = new ProductLookupLink();
            this.SoftwareLink.Text = pi.SoftwareLink != null ? pi.SoftwareLink.Text : null;
            this.SoftwareLink.Uri = pi.SoftwareLink != null ? pi.SoftwareLink.Uri : null; 
        }
    }

    static class Program
    {
        /// <summary>
        /// Single service client shared by every method in Program for the start check, the removal
        /// and all parameter writes.
        /// </summary>
        private static ServiceInterface m_serviceInterface = new ServiceInterface();
        /// <summary>
        /// Value names of the three product OID parameters, used by Clean to preserve them, by
        /// ProductOIDValuesExist to test them and by updateContactOptionParameters to write lookup
        /// results.
        /// </summary>
        private static string m_ProductNameOID = "ProductNameOid";
        private static string m_ProductSeriesOid = "ProductSeriesOid";
        private static string m_ProductBigSeriesOid = "ProductBigSeriesOid";
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            try
            {
                // The service is started before any parameter update, since every later step
                // writes through it.
                if (!m_serviceInterface.IsServiceStarted())
                {
                    // The Manager is created only to start the service and is not kept.
                    Manager appContoller = new Manager();
                    appContoller.StartService();
                }
                updateContactOptionParameters(); 
            }
            catch (Exception ex)
            {
              // Any exception from starting the service or from the update ends here and is only
              // logged, so when a step throws midway, the parameters after it are not written.
              DebugLogUtility.LogDebugMessage(DebugLogCategory.DEBUG, string.Format("Exception Thrown, Message is : {0}", ex.Message));
            }
        }

        private static void updateContactOptionParameters()
        {
            // Clean must run first: it clears the previous parameters, and the writes below
            // rebuild the set.
            Clean(); 
            //Assign the config version
            m_serviceInterface.UpdateContactOptionParameter("ConfigVersion", SupportAssistantCommon.ConfigVersion);
            //Update the DTO premium flag
            if (!SystemInformation.HPSystemInformation.IsNotebookProduct())
            {
                // The premium flag is written only on non-notebook products; on notebooks no
                // DtoPremiumFlag is written at all.
                if (isDesktopPremium())
                {
                    m_serviceInterface.UpdateContactOptionParameter("DtoPremiumFlag", "1");
                }
                else
                {
                    m_serviceInterface.UpdateContactOptionParameter("DtoPremiumFlag", "0");
                }
            }
            //Update the install flag
            m_serviceInterface.UpdateContactOptionParameter("Install", SupportAssistantCommon.AnalysisAutoInstall);
            m_serviceInterface.UpdateContactOptionParameter("DORDALIOVersion", SupportAssistantCommon.ApplicationVersion);
            m_serviceInterface.UpdateContactOptionParameter("Language", SupportAssistantCommon.UILanguage);
            //Update the windows version.
            if (Environment.OSVersion.Version.ToString().StartsWith("6.1"))
            {
                // Only versions whose string begins with 6.1 or 6.2 get OS and useCase values; for
                // example 6.1.7601.0 gives OS 7 and useCase W7D, and any other version writes
                // neither.
                m_serviceInterface.UpdateContactOptionParameter("OS", "7");
                m_serviceInterface.UpdateContactOptionParameter("useCase", "W7D");
            }
            else if (Environment.OSVersion.Version.ToString().StartsWith("6.2"))
            {
                m_serviceInterface.UpdateContactOptionParameter("OS", "8");
                m_serviceInterface.UpdateContactOptionParameter("useCase", "W8D");
            }

            //Get the product line info.
            string productLine = SharedCommon.ProductLine;
            string productLineFormat = string.Empty;
            // ProductLine is written only when the shared product line text is non-empty.
            if (!string.IsNullOrEmpty(productLine))
            {
                //If the string contains TouchSmart the productinfo we need is TS.
                //Else,the productinfo we need is the last two characters of productLine. 
                if (productLine.ToLower().Contains("TouchSmart".ToLower()))
                {
                    // Matching is case-insensitive because both sides are lowered, so a line
                    // containing touchsmart in any case gives TS.
                    productLineFormat = "TS";
                }
                else
                {
                    // Otherwise the last two characters are upper-cased, so a line ending in "dv"
                    // gives DV.
                    productLineFormat = productLine.Substring((productLine.Length - 2)).ToUpper();
                }
                m_serviceInterface.UpdateContactOptionParameter("ProductLine", productLineFormat);
            }

            //Update the Product ID
            var productID = Registry.LocalMachine.OpenSubKey("Software\\" + SharedCommon.Set64BitPath() + "MellaDor\\HPActiveSupport")
             .GetValue("ProductID", "");
            // The ProductID value is read with an empty-string default, so a missing value writes
            // an empty ProductId rather than skipping it.
            m_serviceInterface.UpdateContactOptionParameter("ProductId", productID.ToString());

            //Update the Local production line info.
            string localProductNumber = new SystemInformation.HPSystemInformation().ProductNumber;
            // The full product number, including any part after '#', is written here; the trimmed
            // form is used only for the lookup below.
            m_serviceInterface.UpdateContactOptionParameter("ProductNumber", localProductNumber);

            //Update the resource versions info.
            updateResourcesVersion();

            //Update the sysID info.
            var activeCheckKey = Registry.LocalMachine.OpenSubKey("Software\\" + SharedCommon.Set64BitPath() + "MellaDor\\CPSS\\ActiveCheck");
            // SysId is written only when the ActiveCheck key exists; a missing SysID value inside
            // it writes an empty string.
            if (activeCheckKey != null)
            {
                var systemID = activeCheckKey.GetValue("SysID", "");
                m_serviceInterface.UpdateContactOptionParameter("SysId", systemID.ToString());
            }

            //Set the new value for ProductNameOid, ProductSeriesOid, ProductBigSeriesOid. 
            if (!ProductOIDValuesExist() && !string.IsNullOrEmpty(localProductNumber))
            {
                //eliminate the region code when product number contains '#2ABCD' format.
                string productNumberPK = localProductNumber.Contains('#') ? localProductNumber.Substring(0, localProductNumber.IndexOf('#')) : localProductNumber;
                // The lookup runs only when at least one of the three OIDs is missing or empty
                // under the Parameters key and a local product number is known. Its key drops
                // everything from the first '#', so ABC123#XYZ becomes ABC123, while a number
                // without '#' is used whole.
                ProductInformation productInfo = new ProductInformation();
                if (productInfo.Load(productNumberPK))
                {
                    // All three OIDs are written together from the first lookup result; a failed
                    // or empty lookup writes none of them.
                    m_serviceInterface.UpdateContactOptionParameter(m_ProductNameOID, productInfo.ProductNameOid);
                    m_serviceInterface.UpdateContactOptionParameter(m_ProductSeriesOid, productInfo.ProductSeriesOid);
                    m_serviceInterface.UpdateContactOptionParameter(m_ProductBigSeriesOid, productInfo.ProductBigSeriesOid);
                }
            }

            // set the default time out value (10 minutes)
            m_serviceInterface.UpdateContactOptionData("TimeOut", "10");
        }

        /// <summary>
        /// Don't delete the parameters not related to the Contactoption.
        /// </summary>
        private static void Clean()
        {
            // Values that must survive the removal of the previous parameters are captured here
            // before it runs and written back after it.
            string lastUpdateTime = string.Empty;
            string lastUpdateKeyName = string.Empty;
            string productNameOID = string.Empty;
            string productSeriesOID = string.Empty;
            string productBigSeriesOID = string.Empty;

            // Same path that ProductOIDValuesExist reads.
            string registryPath = "SOFTWARE\\" + SharedCommon.Set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRA\\ContactOption\\Parameters";
            // When the Parameters key does not exist, nothing is removed or restored and the
            // method returns.
            if (Registry.LocalMachine.OpenSubKey(registryPath)!=null)
            {
                foreach(string parameterKey in Registry.LocalMachine.OpenSubKey(registryPath).GetValueNames())
                {
                    // Any value whose name begins with LastUpdate is kept under its own name; if
                    // several match, the last one enumerated wins.
                    if (parameterKey.StartsWith("LastUpdate"))
                    {
                        lastUpdateKeyName = parameterKey;
                        lastUpdateTime =Registry.LocalMachine.OpenSubKey(registryPath).GetValue(parameterKey).ToString();
                    }
                    else if (parameterKey.Equals(m_ProductNameOID))
                    {
                        productNameOID = Registry.LocalMachine.OpenSubKey(registryPath).GetValue(parameterKey).ToString();
                    }
                    else if (parameterKey.Equals(m_ProductSeriesOid))
                    {
                        productSeriesOID = Registry.LocalMachine.OpenSubKey(registryPath).GetValue(parameterKey).ToString();
                    }
                    else if (parameterKey.Equals(m_ProductBigSeriesOid))
                    {
                        productBigSeriesOID = Registry.LocalMachine.OpenSubKey(registryPath).GetValue(parameterKey).ToString();
                    }
                }
                DebugLogUtility.LogDebugMessage(DebugLogCategory.DEBUG, "trying to delete the previous Parameters key");
                // Removal happens only after every value to keep has been read, since they cannot
                // be recovered from the key afterwards.
                m_serviceInterface.RemovePreviousContactOptionParameters();
            }
            else
                return;
            // Each captured value is restored only when non-empty, so an empty OID or last-update
            // value is not carried over.
            if (!string.IsNullOrEmpty(lastUpdateKeyName) && !string.IsNullOrEmpty(lastUpdateTime))
            {
                m_serviceInterface.UpdateContactOptionParameter(lastUpdateKeyName, lastUpdateTime);
            }
            if (!string.IsNullOrEmpty(productNameOID))
            {
                m_serviceInterface.UpdateContactOptionParameter(m_ProductNameOID, productNameOID);
            }
            if (!string.IsNullOrEmpty(productSeriesOID))
            {
                m_serviceInterface.UpdateContactOptionParameter(m_ProductSeriesOid, productSeriesOID);
            }
            if (!string.IsNullOrEmpty(productBigSeriesOID))
            {
                m_serviceInterface.UpdateContactOptionParameter(m_ProductBigSeriesOid, productBigSeriesOID);
            }
        }
        
        /// <summary>
        /// Reads the raw SMBIOS table stored under the mssmbios service key and scans it for the
        /// six-byte marker the log calls FBYTE#. Bytes after that marker up to the first dot are
        /// collected, and the desktop counts as premium when a specific two-byte code appears at an
        /// even offset among them. Any exception while reading or scanning is logged and returns
        /// false.
        /// </summary>
        private static bool isDesktopPremium()
        {
            var isPremium = false;
            try
            {
              var byteArray = Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\services\\mssmbios\\Data")
               .GetValue("SMBiosData") as byte[];
              // flagCharIndex doubles as the found flag: once it is non-zero, every following byte
              // is collected instead of matched.
              int flagCharIndex = 0;
              int dotCharIndex = 0;
              List<byte> premiumSupportBytes = new List<byte>();
              for (int index = 0; index < byteArray.Length; index++)
              {
                if (flagCharIndex > 0)
                {
                  if (byteArray[index] == 0x2e)
                  {
                    dotCharIndex = index;
                    DebugLogUtility.LogDebugMessage(DebugLogCategory.DEBUG, string.Format("Found the Dot character, the index is: {0}", index));
                    break;
                  }
                  else
                  {
                    premiumSupportBytes.Add(byteArray[index]);
                  }
                }
                else
                {
                  // The bound check keeps the six-byte comparison inside the array, so a position
                  // fewer than six bytes before the end is never tested.
                  if (index + 5 < byteArray.Length)
                  {
                    if (byteArray[index] == 0x46 && byteArray[index + 1] == 0x42 && byteArray[index + 2] == 0x59 && byteArray[index + 3] == 0x54 && byteArray[index + 4] == 0x45 && byteArray[index + 5] == 0x23)
                    {
                      flagCharIndex = index;
                      // Advancing by 5, plus the loop increment, moves the scan to the first byte
                      // after '#', so the marker itself is not collected.
                      index = index + 5;
                      DebugLogUtility.LogDebugMessage(DebugLogCategory.DEBUG, string.Format("Found the FBYTE#, the index is: {0}", index));
                    }
                  } 
                }
              }
              // Without a terminating dot, dotCharIndex stays 0 and the result is false even if
              // bytes were collected.
              if (dotCharIndex > 0 && premiumSupportBytes.Count > 0)
              {
                DebugLogUtility.LogDebugMessage(DebugLogCategory.DEBUG, "Starting to analyze the premium bytes");
                // Bytes are checked in non-overlapping pairs from offset 0; with collected bytes
                // b0..b4 the pairs are (b0,b1) and (b2,b3), the odd trailing b4 is skipped by the
                // bound check, and a code starting at an odd offset is not matched.
                for (int index = 0; index < premiumSupportBytes.Count; index += 2)
                {

                  if (index + 1 < premiumSupportBytes.Count)
                  {
                    if (premiumSupportBytes[index] == 0x61 && premiumSupportBytes[index + 1] == 0x48)
                    {
                      isPremium = true;
                      break;
                    }
                  }
                }
              }
              else
              {
                isPremium = false;
              }
              if (isPremium)
              {
                  DebugLogUtility.LogDebugMessage(DebugLogCategory.DEBUG, "Current Desktop is Premium");
                  return true;
              }
              else
              {
                  DebugLogUtility.LogDebugMessage(DebugLogCategory.DEBUG, "Current Desktop is not Premium");
                  return false;
              }
            }
            catch (Exception e)
            {
                DebugLogUtility.LogDebugMessage(DebugLogCategory.DEBUG, Environment.NewLine + string.Format("Exception thrown, Message is : {0}", e.Message));
                return false;
            }
        }

        /// <summary>
        /// Writes one parameter per .exe in the Resources\Contact folder under the main application
        /// path, named Resource_ plus the file name without extension and holding its product
        /// version; for example Chat.exe gives Resource_Chat.
        /// </summary>
        private static void updateResourcesVersion()
        {
            string resourcePath =SupportAssistantCommon.MainAppPath + "Resources\\Contact";
            var resourceExeFiles = Directory.GetFiles(resourcePath, "*.exe");
            if (resourceExeFiles != null && resourceExeFiles.Length > 0)
            {
                FileVersionInfo myFileVersionInfo;
                string eachResourceName; 
                foreach (string eachExeFile in resourceExeFiles)
                {
                    myFileVersionInfo = FileVersionInfo.GetVersionInfo(eachExeFile);
                    eachResourceName = Path.GetFileNameWithoutExtension(eachExeFile);
                    m_serviceInterface.UpdateContactOptionParameter("Resource_" + eachResourceName, myFileVersionInfo.ProductVersion);
                }
            }
        }

        /// <summary>
        /// Returns true only when the Parameters key exists and all three OID values are present as
        /// non-empty strings; a missing key, a missing value or an empty one returns false, which
        /// lets the web lookup run.
        /// </summary>
        private static bool ProductOIDValuesExist()
        {
            string registryPath = "SOFTWARE\\" + SharedCommon.Set64BitPath() + "MellaDor\\HPActiveSupport\\GARRIRA\\ContactOption\\Parameters";
            RegistryKey rKey = Registry.LocalMachine.OpenSubKey(registryPath);
            if (rKey == null) return false;
            foreach (string val in new string[] { m_ProductNameOID, m_ProductSeriesOid, m_ProductBigSeriesOid })
            {
                // GetValue with a null default plus the as cast turns a missing or non-string
                // value into null, which the next check treats as missing.
                string value = rKey.GetValue(val, null) as string;
                if(string.IsNullOrEmpty(value))
                    return false;
            }
            return true;
        }
    }

}
