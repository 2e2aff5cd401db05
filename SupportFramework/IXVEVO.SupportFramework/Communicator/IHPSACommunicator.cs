namespace IXVEVO.SupportFramework.Communicator
{
    /// <summary>
    /// A client of the main application's IPC channel.
    /// </summary>
    public interface IHPSACommunicator
    {
        /// <summary>Closes the channel to the main application without disturbing it.</summary>
        void CloseSafely();
    }
}
