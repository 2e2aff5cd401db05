// Stand-in for WinVerifyTrust (wintrust.dll, Authenticode) on Linux: really verifies the file's embedded Authenticode
// signature (hash of the file as signed, signature, and a chain to a trusted root) with Mono.Security. Compiled into
// the framework (IXVEVO.SupportFramework.csproj) when not on Windows; WinTrust.VerifyEmbeddedSignature calls it.
// Trusted roots are Mono's: `certmgr -add -c Trust root.cer` (user store under $XDG_CONFIG_HOME or ~/.config/.mono).
// An unsigned, altered or untrusted file fails; a file that cannot be read fails (WinVerifyTrust returns an error).
namespace IxStubs
{
    internal static class Authenticode
    {
        internal static bool Verify(string fileName)
        {
            try
            {
                var signature = new Mono.Security.Authenticode.AuthenticodeDeformatter(fileName);
                // IsTrusted looks at the signer's chain only; Reason 0 also means the file's hash matches (2: altered).
                return signature.IsTrusted() && signature.Reason == 0;
            }
            catch (System.Exception)
            {
                return false;
            }
        }
    }
}
