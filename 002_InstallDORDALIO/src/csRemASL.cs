using System.IO;

namespace InstallDORDALIO
{
    /// <summary>Removes the old Active Support Library: its start-menu shortcuts and its folder.</summary>
    class csRemASL
    {
        internal static void removeASL()
        {
            InstallTasks.deleteShortCuts();
            string folder = Program.InstallSettings.progFilesPath + "\\Velvito-Calmelix\\HP Active Support Library";
            if (Directory.Exists(folder))
                InstallTasks.deleteFilesRecursively(folder);
        }
    }
}
