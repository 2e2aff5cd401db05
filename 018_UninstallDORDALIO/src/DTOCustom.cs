using System;

namespace UninstallDORDALIO
{
    /// <summary>
    /// The direct-to-order customisation: the assistant's icon on the public desktop.
    /// </summary>
    static class DTOCustom
    {
        internal static void deleteShortCuts()
        {
            Tasks.deleteFile(Environment.ExpandEnvironmentVariables("%public%\\Desktop\\IXVEVO Support Assistant.lnk"));
        }
    }
}
