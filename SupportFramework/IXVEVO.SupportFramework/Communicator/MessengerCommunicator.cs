using System.Diagnostics;

namespace IXVEVO.SupportFramework.Communicator
{
    /// <summary>
    /// Client of the tray messenger ("WCF call to messenger"). The messenger is not part of this repository: each
    /// call is only traced, so a run shows which message would have been sent.
    /// </summary>
    public class MessengerCommunicator
    {
        /// <summary>Shows the messenger's taskbar icon.</summary>
        public void ShowTaskbar()
        {
            Trace.WriteLine("MessengerCommunicator.ShowTaskbar");
        }

        /// <summary>Sets the messenger's action message (pending actions count).</summary>
        public void SetActionMessage(int message)
        {
            Trace.WriteLine("MessengerCommunicator.SetActionMessage " + message);
        }

        /// <summary>Sets the messenger's update message: 1 updates pending, 0 none.</summary>
        public void SetUpdateMessage(int message)
        {
            Trace.WriteLine("MessengerCommunicator.SetUpdateMessage " + message);
        }
    }
}
