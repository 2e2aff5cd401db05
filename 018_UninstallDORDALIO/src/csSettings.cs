using System;
using System.IO;
using Microsoft.Win32;

namespace UninstallDORDALIO
{
    /// <summary>
    /// The uninstaller's view of where the assistant lives: registry prefix, program folders and install paths.
    /// </summary>
    class csSettings
    {
        /// <summary>
        /// 64-bit Windows holds a SysWOW64 folder; the suite is a 32-bit program there.
        /// </summary>
        internal bool is64Bit
        {
            get { return Directory.Exists(Environment.GetEnvironmentVariable("windir") + "\\SysWOW64"); }
        }

        /// <summary>"Wow6432Node\" on 64-bit Windows, else "".</summary>
        internal string str64RegPath
        {
            get { return is64Bit ? "Wow6432Node\\" : ""; }
        }

        /// <summary>The 32-bit program files folder, without a trailing "\".</summary>
        internal string progFilesPath
        {
            get { return Environment.GetEnvironmentVariable(is64Bit ? "ProgramFiles(x86)" : "ProgramFiles"); }
        }

        /// <summary>The Health Check folder (HPHC "Path"), ending in "\".</summary>
        internal string getHCAppPath()
        {
            return getPath("MellaDor\\HPActiveSupport\\HPHC", progFilesPath + "\\MellaDor\\IXVEVO Health Check\\");
        }

        /// <summary>The Support Framework folder (HPActiveSupport "Path"), ending in "\".</summary>
        internal string getMainAppPath()
        {
            return getPath("MellaDor\\HPActiveSupport", progFilesPath + "\\MellaDor\\IXVEVO Support Framework\\");
        }

        private string getPath(string key, string defaultPath)
        {
            RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + key);
            string path = rk == null ? null : rk.GetValue("Path") as string;
            if (string.IsNullOrEmpty(path))
            {
                return defaultPath;
            }
            return path.EndsWith("\\") ? path : path + "\\";
        }
    }
}
