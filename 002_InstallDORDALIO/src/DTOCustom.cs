using System.IO;
using System.Windows.Forms;

namespace InstallDORDALIO
{
    /// <summary>
    /// Custom setup of the TALLEVIK ("6J") product line: the product line is the last two characters of the product
    /// family's first 11 (e.g. "103C_53356J" gives "6J").
    /// </summary>
    class DTOCustom
    {
        internal string ProductLine = "";

        internal DTOCustom(string productLineFirst11)
        {
            if (productLineFirst11 != null && productLineFirst11.Length >= 2)
                ProductLine = productLineFirst11.Substring(productLineFirst11.Length - 2);
        }

        /// <summary>Removes the customer feedback tool that older images of the line carried.</summary>
        internal void RemoveOldCustomerFeedback()
        {
            string folder = Program.InstallSettings.progFilesPath + "\\MellaDor\\Customer Feedback";
            if (Directory.Exists(folder))
            {
                InstallTasks.deleteFilesRecursively(folder);
                Program.LogMessage("Removed old customer feedback: " + folder);
            }
        }

        /// <summary>Copies the line's update patches (TALLEVIK folder beside the installer) into the resources.</summary>
        internal void ApplyTALLEVIKUpdates(string resPath)
        {
            string patches = Application.StartupPath + "\\TALLEVIK";
            if (Directory.Exists(patches))
            {
                InstallUtils.CopyDirectory(patches, resPath, true);
                Program.LogMessage("Applied TALLEVIK updates: " + patches + " --> " + resPath);
            }
        }
    }
}
