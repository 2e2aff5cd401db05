// Stand-in for the Managed Wifi API (NativeWifi: WlanClient and the Wlan types), which wraps Windows' wlanapi.dll.
// Only the members 007 NorlaFen calls. On Linux it reads the wireless interfaces and their link quality from
// /proc/net/wireless and the connected network's name from `iwgetid -r` (wireless-tools) when present. Listing the
// networks in range needs a scan (root), so GetAvailableNetworkList gives none.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;

namespace NativeWifi
{
    public static class Wlan
    {
        public enum WlanInterfaceState { NotReady = 0, Connected = 1, AdHocNetworkFormed = 2, Disconnecting = 3, Disconnected = 4, Associating = 5, Discovering = 6, Authenticating = 7 }
        public enum Dot11BssType { Infrastructure = 1, Independent = 2, Any = 3 }
        public enum Dot11AuthAlgorithm : uint { IEEE80211_Open = 1, IEEE80211_SharedKey = 2, WPA = 3, WPA_PSK = 4, WPA_None = 5, RSNA = 6, RSNA_PSK = 7 }
        [Flags] public enum WlanGetAvailableNetworkFlags { IncludeAllAdhocProfiles = 1, IncludeAllManualHiddenProfiles = 2 }

        public struct Dot11Ssid { public uint SSIDLength; public byte[] SSID; }
        public struct WlanAssociationAttributes { public Dot11Ssid dot11Ssid; public uint wlanSignalQuality; }
        public struct WlanSecurityAttributes { public bool securityEnabled; public Dot11AuthAlgorithm dot11AuthAlgorithm; }
        public struct WlanConnectionAttributes
        {
            public WlanInterfaceState isState;
            public string profileName;
            public WlanAssociationAttributes wlanAssociationAttributes;
            public WlanSecurityAttributes wlanSecurityAttributes;
        }
        public struct WlanAvailableNetwork
        {
            public string profileName;
            public Dot11Ssid dot11Ssid;
            public Dot11BssType dot11BssType;
            public uint wlanSignalQuality;
            public bool securityEnabled;
            public Dot11AuthAlgorithm dot11DefaultAuthAlgorithm;
        }
    }

    public class WlanClient
    {
        public class WlanInterface
        {
            private readonly string _name;
            private readonly uint _quality;
            internal WlanInterface(string name, uint quality) { _name = name; _quality = quality; }

            public Wlan.WlanInterfaceState InterfaceState => _quality > 0 ? Wlan.WlanInterfaceState.Connected : Wlan.WlanInterfaceState.Disconnected;

            public Wlan.WlanConnectionAttributes CurrentConnection
            {
                get
                {
                    var a = new Wlan.WlanConnectionAttributes { isState = InterfaceState, profileName = _quality > 0 ? Ssid() : "" };
                    a.wlanAssociationAttributes.wlanSignalQuality = _quality;
                    return a;
                }
            }

            public Wlan.WlanAvailableNetwork[] GetAvailableNetworkList(Wlan.WlanGetAvailableNetworkFlags flags) => new Wlan.WlanAvailableNetwork[0];

            private string Ssid()
            {
                try
                {
                    var p = Process.Start(new ProcessStartInfo("iwgetid", _name + " -r") { UseShellExecute = false, RedirectStandardOutput = true });
                    string ssid = p.StandardOutput.ReadToEnd().Trim();
                    p.WaitForExit();
                    return ssid;
                }
                catch (Exception) { return ""; }
            }
        }

        /// <summary>One interface per line of /proc/net/wireless ("wlan0: 0000   56.  -54. ..."); link quality of 70 is 100%.</summary>
        public WlanInterface[] Interfaces
        {
            get
            {
                var list = new List<WlanInterface>();
                if (!File.Exists("/proc/net/wireless")) return list.ToArray();
                string[] lines = File.ReadAllLines("/proc/net/wireless");
                for (int i = 2; i < lines.Length; i++)
                {
                    string[] f = lines[i].Split(new[] { ' ', ':' }, StringSplitOptions.RemoveEmptyEntries);
                    if (f.Length < 3) continue;
                    double link;
                    double.TryParse(f[2].TrimEnd('.'), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out link);
                    list.Add(new WlanInterface(f[0], (uint)Math.Min(100, Math.Max(0, link * 100 / 70))));
                }
                return list.ToArray();
            }
        }
    }
}
