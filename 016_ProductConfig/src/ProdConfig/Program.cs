using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Xml;
using Microsoft.Win32;
using System.Management;
using System.Security.Principal;
using IXVEVO.SupportFramework.Common.Security;
using IXVEVO.SupportFramework.Common.AppProperties;
using ProductConfig;


namespace ProdConfig
{
    /// <summary>
    /// Runs once per start and writes the product and targeting values. The result of
    /// ApplyRegistryChanges is discarded.
    /// </summary>
    static class Program
    {
        static string psgProductFamily;
        static string productLine;
        const string fallbackProductFamily = "103C_5335KV";
        /// <summary>
        /// PROCESSOR_ARCHITECTURE describes the running process. A 64-bit process inserts
        /// Wow6432Node explicitly, while a 32-bit process on a 64-bit OS is redirected there by the
        /// registry. Both therefore use the 32-bit view.
        /// </summary>
        static string str64RegPath = Environment.ExpandEnvironmentVariables("%PROCESSOR_ARCHITECTURE%").Contains("64") ? @"Wow6432Node\" : "";
       
        [STAThread]
        static void Main()
        {
            
            psgProductFamily = GetProductLineFirst11FromWMI();
            // Needs at least 11 characters. With the fallback family "103C_5335KV", productLine is
            // "KV". A shorter or null family is replaced by the fallback family.
            if (psgProductFamily == null || psgProductFamily.Length < 11)
                psgProductFamily = fallbackProductFamily;
            productLine = psgProductFamily.Substring(9, 2);
            ApplyRegistryChanges();
        }

       

        /// <summary>
        /// Writes the product, system and targeting values to the registry.
        /// </summary>
        public static bool ApplyRegistryChanges()
        {
            try
            {
                string regSubKey = @"Software\" + str64RegPath + @"MellaDor\HPActiveSupport";
                // hpsh stays null when the key does not exist. It is never created, so the
                // ProductID and SysID writes below are skipped in that case.
                RegistryKey hpsh = Registry.LocalMachine.OpenSubKey(regSubKey, true);
                RegistryKey garriraTarget = Registry.LocalMachine.OpenSubKey(@"Software\" + str64RegPath + @"MellaDor\HPActiveSupport\GARRIRA\Targeting", true);
                if (garriraTarget == null)
                {
                    garriraTarget = Registry.LocalMachine.CreateSubKey(@"Software\" + str64RegPath + @"MellaDor\HPActiveSupport\GARRIRA\Targeting");
                }
                string targetKey;

                try
                {
                    // Clears every Targeting value first, so no target from an earlier run
                    // survives. If a delete fails, clearing stops silently and the run continues.
                    foreach (string key in garriraTarget.GetValueNames())
                    {
                        targetKey = key;
                        garriraTarget.DeleteValue(targetKey);
                    }
                }
                catch { }

                // Set the OS version for the targeting SKU
                try
                {
                    System.OperatingSystem osInfo = Environment.OSVersion;

                    // Version 6.3 is written as "8.1" and 6.2 as "8". Every other version,
                    // including later ones, is written as "7".
                    if (osInfo.Version.Major == 6 && osInfo.Version.Minor == 3)
                    {
                        garriraTarget.SetValue("Windows", "8.1");
                    }
                    else if (osInfo.Version.Major == 6 && osInfo.Version.Minor == 2)
                    {
                        garriraTarget.SetValue("Windows", "8");
                    }
                    else garriraTarget.SetValue("Windows", "7");
                }
                catch { }

                // This will identify the target device and write to the registry
                // Key targeting is based on a varying set of 'unique' ids
                string productNumber = GetProductNumber();
                string deviceSysID = GetSysID();
                if (hpsh != null)
                {
                    // ProductID is overwritten on every run. SysID is written only when it is
                    // missing or empty, so a stored SysID is kept.
                    hpsh.SetValue("ProductID", productNumber);
                }
                if (hpsh != null && ((string)hpsh.GetValue("SysID", "")) == "")
                {
                    hpsh.SetValue("SysID", deviceSysID);
                }

                //Fixes for TS/Presario
                if (productLine == "6J")
                {
                    // For the "6J" line, SysID is forced to "Pavilion" whatever was stored.
                    // TouchSmart is checked first, so a TouchSmart machine keeps "Pavilion" and
                    // never gets "Presario".
                    if (hpsh != null)
                    {
                        hpsh.SetValue("SysID", "Pavilion");
                        ProductInfo prdInfo = new ProductInfo();
                        if (prdInfo.IsTouchSmartProduct)
                        {
                            hpsh.SetValue("ProductID", "TS");
                        }
                        else if (Environment.ExpandEnvironmentVariables("%PCBRAND%").ToLower() == "presario")
                        {
                            hpsh.SetValue("SysID", "Presario");
                        }
                    }
                }

                //Load and read the packaged Sku xml
                XmlDocument skuConfigDoc = LoadSKUXml();

                if (skuConfigDoc != null)
                {
                    // SKUs that write the same KeyName overwrite each other, so the last matching
                    // SKU in processing order wins, for both the targeting value and ProductID.
                    List<XmlNode> skuNodes = GetSortedSKUNodes(skuConfigDoc);

                    foreach (XmlNode SKUparts in skuNodes)
                    {
                        // Every SKU must have KeyName, KeyValue and IdType. A missing child
                        // throws, and the whole run then ends with false, skipping the SKUs that
                        // follow.
                        targetKey = SKUparts.SelectSingleNode("KeyName").InnerText;
                        string targetValue = SKUparts.SelectSingleNode("KeyValue").InnerText;
                        string targetType = SKUparts.SelectSingleNode("IdType").InnerText;
                        XmlNode targetProductId = SKUparts.SelectSingleNode("ProductId");
                        switch (targetType)
                        {
                            case "ProductID":
                                //If this Sku is based on the productnumber and it matches, we are done
                                if (productNumber != "")
                                {
                                    // Requires an Id child whose text equals the product number
                                    // exactly.
                                    if (SKUparts.SelectSingleNode("Id[.='" + productNumber + @"']") != null)
                                    {
                                        garriraTarget.SetValue(targetKey, targetValue);
                                        if (targetProductId != null && hpsh != null)
                                        {
                                            hpsh.SetValue("ProductID", targetProductId.InnerText);
                                        }
                                    }
                                }
                                break;
                            case "SysID":
                                //If this Sku is based on the system id and it and the value list match, we are done
                                if (deviceSysID != "")
                                {

                                    foreach (XmlNode targetItem in SKUparts.SelectNodes("Id"))
                                    {
                                        string valueList = targetItem.InnerText;
                                        // Contains is a substring test, so the SysID also matches
                                        // inside a longer entry. Only the first Id list containing
                                        // the SysID is considered. A "DtoPremium" list on a
                                        // non-premium machine still ends the search, and nothing
                                        // is written for this SKU.
                                        if (valueList.Contains(deviceSysID))
                                        {
                                            bool writeTarget = false;
                                            if (valueList.Contains("DtoPremium"))
                                            {
                                                ProductInfo prdInfo = new ProductInfo();
                                                if (prdInfo.IsPremiumProduct)
                                                {
                                                    writeTarget = true;
                                                }
                                            }
                                            else
                                            {
                                                writeTarget = true;
                                            }
                                            if (writeTarget)
                                            {
                                                garriraTarget.SetValue(targetKey, targetValue);
                                                if (targetProductId != null && hpsh != null)
                                                {
                                                    hpsh.SetValue("ProductID", targetProductId.InnerText);
                                                }
                                            }
                                            break;
                                        }
                                    }
                                }
                                break;
                            case "CountryId":
                                //If this Sku is based on the country and it and the value list match, we are done
                                string country = UserLocation.GetLocation();
                                if (SKUparts.SelectSingleNode("Id[.='" + country + @"']") != null)
                                {
                                    garriraTarget.SetValue(targetKey, targetValue);
                                }
                                break;
                        }


                    }
                }
            }
            catch (Exception)
            {
                // Any exception skips all remaining writes, while the writes already made stay in
                // place.
                return false;
            }
            return true;
        }

        /// <summary>
        /// Sort the SKU nodes using the ProcessingOrder tag
        /// </summary>
        /// <param name="skuXmlDoc">SKU xml with processing order tags</param>
        /// <returns>List of nodes sorted</returns>
        private static List<XmlNode> GetSortedSKUNodes(XmlDocument skuXmlDoc)
        {
            if (skuXmlDoc == null)
                return null;

            List<XmlNode> skuNodes = new List<XmlNode>();
            bool skipSorting = false;
            // Sorting happens only when every SKU has ProcessingOrder. If even one lacks it, all
            // SKUs keep document order.
            foreach (XmlNode skuNode in skuXmlDoc.DocumentElement.SelectNodes("SKUS/SKU"))
            {
                skuNodes.Add(skuNode);
                XmlNode procOrder = skuNode.SelectSingleNode("ProcessingOrder");
                if (procOrder == null)
                    skipSorting = true;
            }

            if (skipSorting)
                return skuNodes; //No processing order, keep the xml order

            // The below algo is simple/efficient for small lists
            for (int i = skuNodes.Count - 1; i > 0; i--)
            {
                bool swapped = false;
                for (int j = 0; j < i; j++)
                {
                    XmlNode procOrderNode = skuNodes[j].SelectSingleNode("ProcessingOrder");
                    int procOrderCur = Convert.ToInt32(procOrderNode.InnerText);
                    XmlNode procOrderNextNode = skuNodes[j + 1].SelectSingleNode("ProcessingOrder");
                    int procOrderNext = Convert.ToInt32(procOrderNextNode.InnerText);

                    if (procOrderCur > procOrderNext)
                    {
                        //swap
                        XmlNode tempNode = skuNodes[j];
                        skuNodes[j] = skuNodes[j + 1];
                        skuNodes[j + 1] = tempNode;
                        swapped = true;
                    }
                }

                if (!swapped)
                {
                    break; //Its already sorted, no need to continue
                }
            }

            return skuNodes;

        }


        /// <summary>
        /// Gets the product number from the MS_SystemInformation WMI
        /// </summary>
        /// <returns>Returns the Product number as a string</returns>
        private static string GetProductNumber()
        {
            try
            {
                // Query the WMI to get the product id.
                ManagementObjectSearcher searcher =
                    new ManagementObjectSearcher("root\\wmi", @"Select * from MS_SystemInformation");

                // Only the first instance is used. A null SystemSKU throws, and the method returns
                // "".
                foreach (ManagementObject wmiObj in searcher.Get())
                {
                    return wmiObj["SystemSKU"].ToString();
                }
            }
            catch
            {
                // Fall through if the exception is thrown while querying the WMI.
            }

            return "";
        }

        /// <summary>
        /// Gets the system id from the Win32_BaseBoard WMI
        /// </summary>
        /// <returns>Returns the system id as a string</returns>
        private static string GetSysID()
        {
            try
            {
                // Query the WMI to get systemid.
                ManagementObjectSearcher searcher =
                    new ManagementObjectSearcher("root\\cimv2", "Select * from Win32_BaseBoard");

                // Only the first baseboard is used. A null Product returns "", and an empty SysID
                // disables SysID matching.
                foreach (ManagementObject wmiObj in searcher.Get())
                {
                    return wmiObj["Product"].ToString();
                }
            }
            catch (Exception)
            {
                // Fall through if the exception is thrown while querying the WMI.
            }

            return "";
        }

        /// <summary>
        /// Load the SKU xml from the SA package. If its not there, return null
        /// </summary>
        /// <returns></returns>
        private static XmlDocument LoadSKUXml()
        {
            try
            {
                XmlDocument packagedSkuConfigXmlDoc = new XmlDocument();
                string appPath = SupportAssistantCommon.MainAppPath;
                string strPackagedSkuFile = appPath + @"\Resources\GARRIRA_SKU.dll";
                bool bVerified = false;
                // The xml is used only if the file exists, passes the signature check, loads as an
                // assembly and contains the named resource. Otherwise null is returned and no SKU
                // targeting runs.
                if (File.Exists(strPackagedSkuFile))
                {
                    bool verified = Validation.VerifyHPSignature(strPackagedSkuFile);
                    if(verified)
                    {
                        Assembly assembly = Assembly.LoadFile(strPackagedSkuFile);
                        if (assembly != null)
                        {
                            // The resource name must match exactly. A missing resource gives a
                            // null stream, StreamReader throws, and the method returns null.
                            using (Stream stream = assembly.GetManifestResourceStream("GARRIRA_SKU.GARRIRA_SKU.xml"))
                            {
                                using (StreamReader reader = new StreamReader(stream))
                                {
                                    packagedSkuConfigXmlDoc.LoadXml(reader.ReadToEnd());
                                    reader.Close();
                                    stream.Close();
                                    bVerified = true;
                                }
                            }
                        }
                    }
                }
                if(!bVerified)
                     packagedSkuConfigXmlDoc = null;
                return packagedSkuConfigXmlDoc;
            }
            catch
            {
                // Fall through if the package cannot be loaded.
            }

            return null;
        }

        /// <summary>
        /// Get the prefix of the product name using WMI. 
        /// </summary>
        /// <returns>Family product number</returns>
        private static string GetProductLineFirst11FromWMI()
        {       
            // Query the WMI to get the product number.
            string query = @"Select SystemFamily from MS_SystemInformation";
            ManagementObjectSearcher searcher =
                 new ManagementObjectSearcher("root\\wmi", query);
            // Used when WMI returns no instance. If the query itself throws, this value is
            // returned unchanged. A null SystemFamily makes Length throw and returns null.
            string ret = fallbackProductFamily;
            try
            {
                foreach (ManagementObject wmiObj in searcher.Get())
                {
                    ret = (string)wmiObj["SystemFamily"];
                    break;
                }
                // Example: a family of "103c_5335kv extra" becomes "103C_5335KV".
                if (ret.Length > 11) ret = ret.Substring(0, 11);
                return ret.ToUpper();
            }
            catch
            {
            }
            finally
            {
                searcher.Dispose();
            }
            return ret;
        }

        /// <summary>
        /// this methode reads a value from the pcsubbrand. ini file. This ini file resides in the roaming location of the user profile. Since we can not access this 
        /// directly, we access a shortcut (RstonPos key) in the registry of the HKEY_USERS hive. Default subkey is used to get the sid of the current user profile.
        /// This funcation is meant for the ABV project which requires CPC, CTR and CPC-W slection on the same platfrom. 
        /// </summary>
        /// <returns>sa value. For non sa machine or for older platform where sa key is not there, this function will return us empty string value. </returns>
        static private string getPCSUBBRANDForCPC()
        {
            string ret = "";
            try
            {
                RegistryKey myKey = Registry.Users.OpenSubKey(@".DEFAULT\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\HP\HPQware", false);

                if (myKey == null)
                {
                }
                else
                {
                    string rstonePosPath = Convert.ToString(myKey.GetValue("RStonePost", ""));
                    ret = getINIValue(rstonePosPath, "PCSUBBRAND=");
                }

            }
            catch (Exception exc)
            {
            }

            return ret;
        }

        /// <summary>
        /// this methode reads the value of the given key from the given ini file.
        /// </summary>
        /// <returns>the value. If the file or the key is not there, this function will return us empty string value. </returns>
        static private string getINIValue(string RSFile, string searchStr)
        {
            string ret = "";
            try
            {
                if (File.Exists(RSFile))
                {
                    StreamReader sr = new StreamReader(RSFile);

                    string Ini = sr.ReadToEnd(); sr.Close(); string IniLow = Ini.ToLower();
                    int SAvalue = IniLow.IndexOf(searchStr.ToLower());// Get Index into the string value where SA value is present to extract the correct value
                    if (SAvalue > 0)
                    {
                        int SAeol = Ini.IndexOf("\r", SAvalue); // Get Index where SA entry ends with end of line.
                        if (SAeol > 0)
                        {
                            ret = Ini.Substring(SAvalue + searchStr.Length, SAeol - SAvalue - searchStr.Length); // Read the SA value from the ini file based on the index retirved from above.
                        }
                    }
                }
                else
                {
                }

            }
            catch (Exception exc)
            {
            }

            return ret;
        }


        private static string GetLocation()
        {
            RegistryKey hpsh = Registry.LocalMachine.OpenSubKey(@"Software\" + str64RegPath + @"MellaDor\HPActiveSupport\GARRIRA");
            if (hpsh == null)
                return null;
            string regLocation = (string)hpsh.GetValue("Country", "notfound");
            if (!string.IsNullOrEmpty(regLocation) && regLocation != "notfound")
            {
                return regLocation.ToUpper();
            }
            return UserLocation.GetLocation();
        }

    }
}
