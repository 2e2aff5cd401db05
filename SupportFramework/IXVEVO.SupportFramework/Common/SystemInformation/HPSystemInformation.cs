using System;
using System.Linq;
using System.Management;

namespace IXVEVO.SupportFramework.Common.SystemInformation
{
    /// <summary>Facts about this PC from WMI.</summary>
    public class HPSystemInformation
    {
        /// <summary>The product number, e.g. "B2C55AA#ABA" (MS_SystemInformation.SystemSKU); "" when WMI has none.</summary>
        public string ProductNumber
        {
            get
            {
                try
                {
                    using (var searcher = new ManagementObjectSearcher("root\\wmi", "Select SystemSKU from MS_SystemInformation"))
                    {
                        foreach (ManagementObject info in searcher.Get())
                        {
                            return Convert.ToString(info["SystemSKU"]);
                        }
                    }
                }
                catch
                {
                }
                return "";
            }
        }

        /// <summary>True when the enclosure is portable, laptop, notebook or sub notebook (SMBIOS chassis 8, 9, 10, 14).</summary>
        public static bool IsNotebookProduct()
        {
            try
            {
                using (var searcher = new ManagementObjectSearcher("Select ChassisTypes from Win32_SystemEnclosure"))
                {
                    foreach (ManagementObject enclosure in searcher.Get())
                    {
                        int chassis = Convert.ToInt32(((Array)enclosure["ChassisTypes"]).GetValue(0));
                        return new[] { 8, 9, 10, 14 }.Contains(chassis);
                    }
                }
            }
            catch
            {
            }
            return false;
        }
    }
}
