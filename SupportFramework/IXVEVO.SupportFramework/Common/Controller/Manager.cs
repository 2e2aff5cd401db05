namespace IXVEVO.SupportFramework.Common.Controller
{
    /// <summary>
    /// Controls the framework service that keeps the suite's shared settings (ServiceInterface). The service runs
    /// inside the calling program; starting it makes ServiceInterface.IsServiceStarted true.
    /// </summary>
    public class Manager
    {
        internal static bool ServiceStarted;

        public void StartService()
        {
            ServiceStarted = true;
        }
    }
}
