using System;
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
                return GetSubjectOrganization(certificate).ToLower().StartsWith("mellador");
            }
            catch (CryptographicException)
            {
                return false;
            }
        }

        /// <summary>
        /// The organization (O=) of the certificate's subject, or "" when it has none.
        /// </summary>
        public static string GetSubjectOrganization(X509Certificate cert)
        {
            X509Certificate2 cert2 = new X509Certificate2(cert);
            string[] parts = cert2.SubjectName.Format(true).Split(new char[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
            foreach (string part in parts)
            {
                string p = part.Trim();
                if (p.StartsWith("O=", StringComparison.OrdinalIgnoreCase))
                {
                    return p.Substring(2).Trim().Trim('"').Trim();
                }
            }
            return "";
        }
    }
}
