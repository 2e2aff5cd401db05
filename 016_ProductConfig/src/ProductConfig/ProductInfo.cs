/*
 * Decides whether the machine counts as a premium, TouchSmart or Microsoft-signature product. Each
 * property first asks the nested FeatureByteInfo, which parses a feature-byte string out of the
 * SMBIOS data cached in the registry and tests it for aligned two-character codes. Only when no
 * such string was found does a property fall back to a flag file, an environment variable or the
 * PCSUBBRAND entry of an INI file. The string is read once per ProductInfo instance and shared by
 * all three properties.
 */
using System;
using System.Text;
using System.IO;
using Microsoft.Win32;
using System.Management;
using IXVEVO.SupportFramework.Common.Security;
using IXVEVO.SupportFramework.Common.AppProperties;

namespace ProductConfig
{
    public class ProductInfo
    {
        /// <summary>
        /// Without feature bytes, the result depends only on whether the mssign.flg file exists at
        /// that fixed path.
        /// </summary>
        public bool IsMicrosoftSignature
        {
            get
            {
                if (_featureByteInfo.FeatureByteIsAvailable())
                {
                    return _featureByteInfo.IsMicrosoftSignature;
                }
                else
                    return System.IO.File.Exists(@"C:\SYSTEM.SAV\FLAGS\mssign.flg");
            }
        }

        /// <summary>
        /// Falls back to the SEG.PRM environment variable, which must be exactly "1"; an unset
        /// variable gives null and therefore false.
        /// </summary>
        public bool IsPremiumProduct
        {
            get
            {
                if (_featureByteInfo.FeatureByteIsAvailable())
                {
                    return _featureByteInfo.IsPremiumProduct;
                }
                else if (Environment.GetEnvironmentVariable("SEG.PRM") == "1")
                {
                    return true;
                }
                return false;
            }
        }


        /// <summary>
        /// ExpandEnvironmentVariables leaves "%PLT.TOU%" unchanged when the variable is undefined,
        /// so only a defined value of "1" matches; otherwise a PCSUBBRAND of "crossfire" in any
        /// letter case decides.
        /// </summary>
        public bool IsTouchSmartProduct
        {
            get
            {
                if (_featureByteInfo.FeatureByteIsAvailable())
                {
                    return _featureByteInfo.IsTouchSmartProduct;
                }
                else if (System.Environment.ExpandEnvironmentVariables("%PLT.TOU%") == "1")
                {
                    return true;
                }
                else return getPCSUBBRANDForCPC().ToLower() == "crossfire";
            }
        }

        private string getPCSUBBRANDForCPC()
        {
            string ret = "";
            try
            {
                // Only the .DEFAULT profile under HKEY_USERS is read; a missing key leaves ret as
                // "" and so makes the crossfire check false.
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
        /// Searches case-insensitively but cuts the value from the original text, keeping its case.
        /// For "[x]\r\nPCSUBBRAND=crossfire\r\n", the key is found at 5 and the next \r at 25, and
        /// Substring(16, 9) gives "crossfire". A key at offset 0 is not matched because the index
        /// must be above zero, and a value with no \r after it returns "".
        /// </summary>
        private string getINIValue(string RSFile, string searchStr)
        {
            string ret = "";
            try
            {
                if (System.IO.File.Exists(RSFile))
                {
                    System.IO.StreamReader sr = new StreamReader(RSFile);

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

        /// <summary>
        /// Holds the parsed feature-byte string; null or empty means no usable string, and every
        /// flag then reads false.
        /// </summary>
        private class FeatureByteInfo
        {
            string FByteString;
            public FeatureByteInfo()
            {
                FByteString = GetFeatureByteString();
            }

            public bool FeatureByteIsAvailable()
            {
                return !string.IsNullOrEmpty(FByteString);
            }

            public bool IsMicrosoftSignature
            {
                get
                {
                    if (string.IsNullOrEmpty(FByteString))
                        return false;
                    return CharctersIsPresent('b', 'g');
                }
            }

            public bool IsPremiumProduct
            {
                get
                {
                    if (string.IsNullOrEmpty(FByteString))
                        return false;
                    return CharctersIsPresent('a', 'H');
                }
            }

            public bool IsTouchSmartProduct
            {
                get
                {
                    if (string.IsNullOrEmpty(FByteString))
                        return false;
                    return CharctersIsPresent('7', 'R') || CharctersIsPresent('5', 'G');
                }
            }

            /// <summary>
            /// Returns string.Empty when the mssmbios Data key is missing and null for every other
            /// failure; both count as unavailable.
            /// </summary>
            private string GetFeatureByteString()
            {
                try
                {
                    RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\services\mssmbios\Data", false);
                    if (key == null)
                        return string.Empty;

                    byte[] data = (byte[])key.GetValue("SMBiosData");
                    string str = Encoding.Default.GetString(data);
                    int locFBYTE = str.IndexOf("FBYTE#");
                    if (locFBYTE < 0)
                    {
                        // Try the back-up method, since the FeatureByte string is not available.
                        return null;
                    }

                    // Skips the six characters of "FBYTE#". For "..FBYTE#3X7R.q", locFBYTE becomes
                    // 8 and the '.' is at 12, so locNextFb drops to 11, fbLen is 4, and the result
                    // is "3X7R".
                    locFBYTE += 6;
                    int locNextFb = str.IndexOf('.', locFBYTE);
                    if (locNextFb < 0)
                    {
                        // If the second delimiter is missing, then something is wrong with
                        // the SMBios data.
                        return null;
                    }

                    // Count back 1 character, because the actual
                    // feature bytes end at the character preceeding the second delimiter.
                    locNextFb--;

                    // Calculate the length of the FByte string.
                    int fbLen = locNextFb - locFBYTE + 1;
                    if (fbLen < 2 || fbLen > 250)
                        // If the string is less than 2 or greater than 250, then the data
                        // is corrupt.
                        return null;

                    // Retrieve the feature byte string.
                    string fByteStr = str.Substring(locFBYTE, fbLen);

                    // Remove all null characters.
                    string ret = fByteStr.Replace("\0", "");
                    // Spaces are removed as well, so the pair scan sees a compacted string whose
                    // length can be smaller than fbLen.
                    ret = ret.Replace(" ", "");

                    return ret;
                }
                catch
                {
                    // Fall through if we have a failure.
                    return null;
                }

            }

            /// <summary>
            /// Tests whether the two characters appear as a pair starting at an even offset. For
            /// "3X7R", pairs 0-1 and 2-3 are checked, so ('7','R') matches. In "X7R", the odd
            /// length drops the last character and only "X7" is checked, and a one-character string
            /// checks nothing.
            /// </summary>
            private bool CharctersIsPresent(char one, char two)
            {
                try
                {
                    int endValue = 0;

                    if (FByteString.Length % 2 == 0)
                    {
                        endValue = FByteString.Length - 2;
                    }
                    else endValue = FByteString.Length - 3;

                    for (int i = 0; i <= endValue; i += 2)
                    {
                        if (FByteString[i] == one && FByteString[i + 1] == two)
                            return true;
                    }
                }
                catch
                {

                }

                return false;
            }
        }
        /// <summary>
        /// Built when each ProductInfo is constructed, so every new ProductInfo reads the SMBIOS
        /// registry data again.
        /// </summary>
        private FeatureByteInfo _featureByteInfo = new FeatureByteInfo();
    }
}
