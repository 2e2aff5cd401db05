namespace IXVEVO.SupportFramework.Communicator
{
    /// <summary>
    /// Client of the main application (GARRIRA.exe). The main application and its IPC service are not part of this
    /// repository, so this client has nobody to talk to: it answers as a machine where the main application is not
    /// running (idle) and closes nothing.
    /// </summary>
    public class DORDALIOCommunicator : IHPSACommunicator
    {
        public void CloseSafely()
        {
        }

        /// <summary>True when the main application is not busy (not scanning or installing).</summary>
        public bool IsIdle()
        {
            return true;
        }
    }
}
