namespace InstallDORDALIO.Properties
{
    /// <summary>
    /// The installer's strings in Resources.resx.
    /// </summary>
    internal class Resources
    {
        private static System.Resources.ResourceManager resourceMan;

        internal static System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                    resourceMan = new System.Resources.ResourceManager("InstallDORDALIO.Properties.Resources", typeof(Resources).Assembly);
                return resourceMan;
            }
        }

        internal static string ASLInstallLoc
        {
            get { return ResourceManager.GetString("ASLInstallLoc"); }
        }
    }
}
