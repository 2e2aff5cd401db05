/*
 * Declares uint enums for the Windows WinVerifyTrust call: provider flags, UI choice and context,
 * the kind of subject, state action, revocation checks and result codes. Their numeric values must
 * match what the native call reads and returns.
 */
namespace IXVEVO.SupportFramework.Common.Security
{
    using System;
    using System.Security.Cryptography.X509Certificates;
    using System.Security.Cryptography;
    using System.IO;

    /// <summary>
    /// Each value is a separate bit, so flags combine with |; for example, 0x10 | 0x200 gives
    /// 0x210.
    /// </summary>
    [Flags]
    enum WinTrustDataProvFlags : uint
    {
        UseIe4TrustFlag = 0x1,
        NoIe4ChainFlag = 0x2,
        NoPolicyUsageFlag = 0x4,
        RevocationCheckNone = 0x00000010,
        RevocationCheckEndCert = 0x00000020,
        RevocationCheckChain = 0x00000040,
        RevocationCheckChainExcludeRoot = 0x00000080,
        SaferFlag = 0x00000100,
        HashOnlyFlag = 0x00000200,
        UseDefaultOsverCheck = 0x00000400,
        LifetimeSigningFlag = 0x00000800,
        CacheOnlyUrlRetrieval = 0x00001000
    }

    enum WinTrustDataUIChoice : uint
    {
        All = 1,
        None = 2,
        NoBad = 3,
        NoGood = 4
    }

    enum WinTrustDataUIContext : uint
    {
        Execute = 0,
        Install = 1
    }

    enum WinTrustDataChoice : uint
    {
        File = 1,
        Catalog = 2,
        Blob = 3,
        Signer = 4,
        Certificate = 5
    }

    /// <summary>
    /// Verify and Close are separate values, 1 and 2.
    /// </summary>
    enum WinTrustDataStateAction : uint
    {
        Ignore = 0x00000000,
        Verify = 0x00000001,
        Close = 0x00000002,
        AutoCache = 0x00000003,
        AutoCacheFlush = 0x00000004
    }

    enum WinTrustDataRevocationChecks : uint
    {
        None = 0x00000000,
        WholeChain = 0x00000001
    }

    /// <summary>
    /// The failure codes are HRESULTs with the top bit set. For example, 0x800B0001 exceeds
    /// int.MaxValue, so the uint base type holds them without overflow.
    /// </summary>
    enum WinVerifyTrustResult : uint
    {
        Success = 0,
        ProviderUnknown = 0x800B0001,           // Trust provider is not recognized on this system
        ActionUnknown = 0x800B0002,             // Trust provider does not support the specified action
        SubjectFormUnknown = 0x800B0003,        // Trust provider does not support the form specified for the subject
        SubjectNotTrusted = 0x800B0004,         // Subject failed the specified verification action
        ErrorWithWinTrust = 0x800b0100
    }
}
