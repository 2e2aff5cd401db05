using System;
using System.IO;

namespace InstallDORDALIO
{
    /// <summary>
    /// The usage-data opt-in (CIP) that the framework's reporting reads: ProgramData\MellaDor\HP Ceement\CIP.ini,
    /// 1 opted in, 2 opted out.
    /// </summary>
    class CIPOptIn
    {
        internal void setSendData(bool send)
        {
            string folder = Environment.GetEnvironmentVariable("programdata") + "\\MellaDor\\HP Ceement";
            Directory.CreateDirectory(folder);
            File.WriteAllText(folder + "\\CIP.ini", send ? "1" : "2");
            Program.LogMessage("CIP opt-in set to: " + send.ToString());
        }
    }
}
