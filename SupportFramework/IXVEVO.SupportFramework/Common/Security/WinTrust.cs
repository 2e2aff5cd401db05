using System;
using System.Runtime.InteropServices;

namespace IXVEVO.SupportFramework.Common.Security
{
    /// <summary>
    /// Authenticode check of a file's embedded signature (WinVerifyTrust, generic verify action, no UI, no
    /// revocation check). Off Windows the stand-in in stubs/Authenticode does the same check with Mono.Security.
    /// </summary>
    public static class WinTrust
    {
        static readonly Guid GenericVerifyV2 = new Guid("00AAC56B-CD44-11d0-8CC2-00C04FC295EE");

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        class WinTrustFileInfo
        {
            uint StructSize = (uint)Marshal.SizeOf(typeof(WinTrustFileInfo));
            [MarshalAs(UnmanagedType.LPTStr)] string FilePath;
            IntPtr File = IntPtr.Zero;
            IntPtr KnownSubject = IntPtr.Zero;
            public WinTrustFileInfo(string filePath) { FilePath = filePath; }
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        class WinTrustData
        {
            uint StructSize = (uint)Marshal.SizeOf(typeof(WinTrustData));
            IntPtr PolicyCallbackData = IntPtr.Zero;
            IntPtr SIPClientData = IntPtr.Zero;
            WinTrustDataUIChoice UIChoice = WinTrustDataUIChoice.None;
            WinTrustDataRevocationChecks RevocationChecks = WinTrustDataRevocationChecks.None;
            WinTrustDataChoice UnionChoice = WinTrustDataChoice.File;
            public IntPtr FileInfo;
            WinTrustDataStateAction StateAction = WinTrustDataStateAction.Ignore;
            IntPtr StateData = IntPtr.Zero;
            [MarshalAs(UnmanagedType.LPTStr)] string URLReference = null;
            WinTrustDataProvFlags ProvFlags = WinTrustDataProvFlags.RevocationCheckNone;
            WinTrustDataUIContext UIContext = WinTrustDataUIContext.Execute;
        }

        [DllImport("wintrust.dll", ExactSpelling = true, SetLastError = false, CharSet = CharSet.Unicode)]
        static extern WinVerifyTrustResult WinVerifyTrust(IntPtr hwnd, [MarshalAs(UnmanagedType.LPStruct)] Guid actionId, [In] WinTrustData data);

        public static bool VerifyEmbeddedSignature(string fileName)
        {
#if AUTHENTICODE_STANDIN
            return IxStubs.Authenticode.Verify(fileName);
#else
            IntPtr fileInfo = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(WinTrustFileInfo)));
            try
            {
                Marshal.StructureToPtr(new WinTrustFileInfo(fileName), fileInfo, false);
                return WinVerifyTrust(IntPtr.Zero, GenericVerifyV2, new WinTrustData { FileInfo = fileInfo }) == WinVerifyTrustResult.Success;
            }
            finally
            {
                Marshal.FreeHGlobal(fileInfo);
            }
#endif
        }
    }
}
