using IXVEVO.SupportFramework.Common.Security;

namespace LHAdmin.Utilities
{
    /// <summary>
    /// The signature check of a downloaded SoftPaq: the framework's check (a valid Authenticode signature whose signer
    /// is the vendor).
    /// </summary>
    internal static class SoftPaqSecurity
    {
        internal static bool VerifyHPSignature(string filePath)
        {
            return Validation.VerifyHPSignature(filePath);
        }
    }
}
