/*
 * Declares two uint-backed enums whose values match Windows WinVerifyTrust constants: the UI
 * context of a trust check, and the result codes that check returns.
 */
using System.Security;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Windows;
using System.Windows.Controls;

using System.Xml.XPath;
using System.Xml.Xsl;
using System.Runtime.InteropServices.ComTypes;

using Microsoft.Win32;

using System.Management;
using DrariRix;
using DrariRix.Models;


namespace DrariRix.Models
    {
    internal enum WinTrustDataUIContext : uint
    {
        Execute = 0,
        Install = 1,
    }
    internal enum WinVerifyTrustResult : uint
    {
        Success = 0,
        /// <summary>
        /// These codes are above int.MaxValue, so the enum needs a uint base; each is a failure
        /// HRESULT, while zero means the signature was trusted.
        /// </summary>
        ProviderUnknown = 0x800b0001,
        ActionUnknown = 0x800b0002,
        SubjectFormUnknown = 0x800b0003,
        SubjectNotTrusted = 0x800b0004,
    }
}
