using System;

namespace InstallDORDALIO
{
    class CurrentUser
    {
        /// <summary>The profile folder of the signed-in user.</summary>
        internal static string GetCurrentUserDir()
        {
            return Environment.GetEnvironmentVariable("USERPROFILE") ?? Environment.GetFolderPath(Environment.SpecialFolder.UserProfile);
        }
    }
}
