using System.IO;

namespace InstallDORDALIO
{
    class InstallUtils
    {
        /// <summary>Copies a folder with its subfolders; existing files are replaced when overwrite is set.</summary>
        internal static void CopyDirectory(string source, string target, bool overwrite)
        {
            Directory.CreateDirectory(target);
            foreach (string file in Directory.GetFiles(source))
                File.Copy(file, Path.Combine(target, Path.GetFileName(file)), overwrite);
            foreach (string dir in Directory.GetDirectories(source))
                CopyDirectory(dir, Path.Combine(target, Path.GetFileName(dir)), overwrite);
        }
    }
}
