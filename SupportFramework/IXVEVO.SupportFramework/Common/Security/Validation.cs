using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace IXVEVO.SupportFramework.Common.Security
{
    /// <summary>
    /// Signature checks for files the suite loads: a valid Authenticode signature whose signer is the vendor.
    /// </summary>
    public static class Validation
    {
        public static bool VerifyHPSignature(string fileName)
        {
            try
            {
                if (!WinTrust.VerifyEmbeddedSignature(fileName))
                {
                    return false;
                }
                X509Certificate certificate = X509Certificate.CreateFromSignedFile(fileName);
                return certificate.Subject.ToLower().Contains("mellador");
            }
            catch (CryptographicException)
            {
                return false;
            }
        }
    }
}
