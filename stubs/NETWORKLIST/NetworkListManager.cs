// Stand-in for the Network List Manager COM interop (tlbimp of netprofm.dll). Only the members the parts call.
// IsConnectedToInternet: a network interface other than loopback is up. IXVEVO_NLM=0 (or 1) forces the answer,
// so a run or a test can be offline.
using System;
using System.Net.NetworkInformation;

namespace NETWORKLIST
{
    public class NetworkListManager
    {
        public bool IsConnectedToInternet
        {
            get
            {
                string forced = Environment.GetEnvironmentVariable("IXVEVO_NLM");
                if (!string.IsNullOrEmpty(forced)) return forced == "1";
                return NetworkInterface.GetIsNetworkAvailable();
            }
        }
    }
}
