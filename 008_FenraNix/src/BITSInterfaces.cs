/*
 * Declares the managed COM interop view of the Windows Background Intelligent Transfer Service
 * (BITS). It covers the manager, job, file, error, callback and enumerator interfaces, and the
 * enums and structs that their methods pass by value. A caller gets IBackgroundCopyManager,
 * creates or finds an IBackgroundCopyJob, adds files, and reads progress, state and errors back
 * through these declarations. Every declaration has to match the native binary layout. Interface
 * methods are called by vtable slot, so the declared order of members and parameters matters more
 * than their names.
 */
using System;
using System.Runtime.InteropServices;

namespace FenraNix
{
    #region BITS Interfaces

    /// <summary>
    /// The members take 0, 1 and 2 in declared order, and the native side reads only that integer,
    /// so reordering them changes the proxy mode that is sent.
    /// </summary>
    internal enum BG_JOB_PROXY_USAGE
    {
        BG_JOB_PROXY_USAGE_PRECONFIG,
        BG_JOB_PROXY_USAGE_NO_PROXY,
        BG_JOB_PROXY_USAGE_OVERRIDE
    };

    /// <summary>
    /// FOREGROUND is 0 and LOW is 3 by position, and SetPriority and GetPriority exchange these raw
    /// values.
    /// </summary>
    internal enum BG_JOB_PRIORITY
    {
        BG_JOB_PRIORITY_FOREGROUND,
        BG_JOB_PRIORITY_HIGH,
        BG_JOB_PRIORITY_NORMAL,
        BG_JOB_PRIORITY_LOW,
    };

    /// <summary>
    /// GetState fills one of these values, 0 for QUEUED through 8 for CANCELLED, so the members
    /// must keep this order.
    /// </summary>
    internal enum BG_JOB_STATE
    {
        BG_JOB_STATE_QUEUED,
        BG_JOB_STATE_CONNECTING,
        BG_JOB_STATE_TRANSFERRING,
        BG_JOB_STATE_SUSPENDED,
        BG_JOB_STATE_ERROR,
        BG_JOB_STATE_TRANSIENT_ERROR,
        BG_JOB_STATE_TRANSFERRED,
        BG_JOB_STATE_ACKNOWLEDGED,
        BG_JOB_STATE_CANCELLED
    };

    /// <summary>
    /// Only the download type is declared, as value 0, so it is the only value CreateJob and
    /// GetType can name here.
    /// </summary>
    internal enum BG_JOB_TYPE
    {
        BG_JOB_TYPE_DOWNLOAD,
    };

    /// <summary>
    /// Each member is the previous one plus one, so NONE is 0 and GENERAL_TRANSPORT is 6.
    /// </summary>
    internal enum BG_ERROR_CONTEXT
    {
        BG_ERROR_CONTEXT_NONE =  0,
        BG_ERROR_CONTEXT_UNKNOWN = ( BG_ERROR_CONTEXT_NONE + 1 ) ,
        BG_ERROR_CONTEXT_GENERAL_QUEUE_MANAGER =  ( BG_ERROR_CONTEXT_UNKNOWN + 1 ) ,
        BG_ERROR_CONTEXT_QUEUE_MANAGER_NOTIFICATION =  ( BG_ERROR_CONTEXT_GENERAL_QUEUE_MANAGER + 1 ) ,
        BG_ERROR_CONTEXT_LOCAL_FILE =  ( BG_ERROR_CONTEXT_QUEUE_MANAGER_NOTIFICATION + 1 ) ,
        BG_ERROR_CONTEXT_REMOTE_FILE =  ( BG_ERROR_CONTEXT_LOCAL_FILE + 1 ) ,
        BG_ERROR_CONTEXT_GENERAL_TRANSPORT =  ( BG_ERROR_CONTEXT_REMOTE_FILE + 1 )
    };

    /// <summary>
    /// Holds two 32-bit halves of one 64-bit time value, which recombines as ((ulong)dwHighDateTime
    /// &lt;&lt; 32) | dwLowDateTime.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    internal struct _FILETIME
    {
        public uint dwLowDateTime;
        public uint dwHighDateTime;
    };

    /// <summary>
    /// Pack 8 keeps the two 64-bit counters on 8-byte boundaries, giving 8 + 8 + 4 + 4 = 24 bytes
    /// with no padding.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 8)]
    internal struct _BG_JOB_PROGRESS
    {
        public UInt64 BytesTotal;
        public UInt64 BytesTransferred;        
        public UInt32 FilesTotal;        
        public UInt32 FilesTransferred;        
    };

    /// <summary>
    /// Three 8-byte _FILETIME values sit back to back in 24 bytes, and Pack 4 adds no gaps between
    /// them.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    internal struct _BG_JOB_TIMES
    {
        public _FILETIME CreationTime;        
        public _FILETIME ModificationTime;
        public _FILETIME TransferCompletionTime;
    };

    /// <summary>
    /// The fields take 8 + 8 + 4 = 20 bytes, and the 8-byte alignment pads the struct to 24.
    /// Completed is a 32-bit flag, where nonzero means the file is finished.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 8)]
    internal struct _BG_FILE_PROGRESS
    {
        public UInt64 BytesTotal;        
        public UInt64 BytesTransferred;
        public int Completed;
    };

    /// <summary>
    /// Both strings marshal as pointers to null-terminated UTF-16 text, so the native side receives
    /// two pointers rather than inline characters.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    internal struct _BG_FILE_INFO
    {
        [MarshalAs(UnmanagedType.LPWStr)]
        public string RemoteName;        
        [MarshalAs(UnmanagedType.LPWStr)]
        public string LocalName;
    };

    /// <summary>
    /// InterfaceIsIUnknown means slots start after QueryInterface, AddRef and Release, and each
    /// method below binds to the next slot in declared order.
    /// </summary>
    [ComImport,Guid("CA51E165-C365-424C-8D41-24AAA4FF3C40"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    internal interface IEnumBackgroundCopyFiles
    {
        /// <summary>
        /// rgelt is a single interface reference, so a call can hand back at most one file, and a
        /// celt of 1 matches this declaration. pceltFetched reports whether that one arrived.
        /// </summary>
        void Next([In] uint celt,
            [MarshalAs(UnmanagedType.Interface), Out] out IBackgroundCopyFile rgelt,
            [Out] out uint pceltFetched);
        void Skip([In] uint celt);
        void Reset();
        void Clone([MarshalAs(UnmanagedType.Interface), Out] out IEnumBackgroundCopyFiles ppenum);
        void GetCount([Out] out uint puCount);
    };

    /// <summary>
    /// Has the same slot layout as the file enumerator, but yields jobs, and comes from
    /// IBackgroundCopyManager.EnumJobs.
    /// </summary>
    [ComImport,Guid("1AF4F612-3B71-466F-8F58-7B6F73AC57AD"),InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    internal interface IEnumBackgroundCopyJobs
    {
        void Next([In] uint celt,
            [MarshalAs(UnmanagedType.Interface), Out] out IBackgroundCopyJob rgelt,
            [Out] out uint pceltFetched);
        void Skip([In] uint celt);
        void Reset();
        void Clone([MarshalAs(UnmanagedType.Interface), Out] out IEnumBackgroundCopyJobs ppenum);
        void GetCount([Out] out uint puCount);
    };

    /// <summary>
    /// A managed object implementing this interface can be passed to
    /// IBackgroundCopyJob.SetNotifyInterface, and BITS then calls these methods on transfer
    /// completion, error and change.
    /// </summary>
    [ComImport,Guid("97EA99C7-0186-4AD4-8DF9-C5B4E0ED6B22"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    internal interface IBackgroundCopyCallback
    {
        void JobTransferred([MarshalAs(UnmanagedType.Interface), In] IBackgroundCopyJob pJob);
        void JobError([MarshalAs(UnmanagedType.Interface), In] IBackgroundCopyJob pJob,
            [MarshalAs(UnmanagedType.Interface), In] IBackgroundCopyError pError);
        void JobModification([MarshalAs(UnmanagedType.Interface), In] IBackgroundCopyJob pJob,
            [In] uint dwReserved);
    };

    /// <summary>
    /// Describes one file in a job. GetProgress fills _BG_FILE_PROGRESS, whose layout must match
    /// the native struct.
    /// </summary>
    [ComImport, Guid("01B7BD23-FB88-4A77-8490-5891D3E4653A"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    internal interface IBackgroundCopyFile
    {
        void GetRemoteName([MarshalAs(UnmanagedType.LPWStr), Out] out string pVal);
        void GetLocalName([MarshalAs(UnmanagedType.LPWStr), Out] out string pVal);
        void GetProgress([Out] out _BG_FILE_PROGRESS pVal);
    };

    /// <summary>
    /// With the default PreserveSig of false, each void method here turns a failing HRESULT into a
    /// thrown exception instead of a return value.
    /// </summary>
    [ComImport, Guid("19C613A0-FCB8-4F28-81AE-897C3D078F81"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    internal interface IBackgroundCopyError
    {
        /// <summary>
        /// pCode receives the transfer's failure HRESULT as an int, and pContext says which stage
        /// produced it.
        /// </summary>
        void GetError(out BG_ERROR_CONTEXT pContext, [MarshalAs(UnmanagedType.Error),Out] out int pCode);
        void GetFile( [MarshalAs(UnmanagedType.Interface), Out] out IBackgroundCopyFile pVal);
        void GetErrorDescription( [In] uint LanguageId, [MarshalAs(UnmanagedType.LPWStr), Out]out string pErrorDescription);
        void GetErrorContextDescription([In]uint LanguageId,
            [MarshalAs(UnmanagedType.LPWStr), Out]out string pContextDescription);
        void GetProtocol([MarshalAs(UnmanagedType.LPWStr), Out] out string pProtocol);
    };


    /// <summary>
    /// The slot order runs from AddFileSet to TakeOwnership. Inserting, removing or moving any
    /// method shifts every later call onto the wrong native function.
    /// </summary>
    [ComImport, Guid("37668D37-507E-4160-9316-26306D150B12"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    internal interface IBackgroundCopyJob
    {
        /// <summary>
        /// Because pFileSet is passed by ref, the native side gets a pointer to this one struct as
        /// the start of the set.
        /// </summary>
        void AddFileSet([In] uint cFileCount,
            [In]ref _BG_FILE_INFO pFileSet);
        void AddFile([MarshalAs(UnmanagedType.LPWStr), In] string RemoteUrl,
            [MarshalAs(UnmanagedType.LPWStr), In] string LocalName);
        void EnumFiles([MarshalAs(UnmanagedType.Interface), Out] out IEnumBackgroundCopyFiles pEnum);
        void Suspend();
        void Resume();
        void Cancel();
        void Complete();
        void GetId([Out] out Guid pVal);
        void GetType([Out] out BG_JOB_TYPE pVal);
        void GetProgress([Out] out _BG_JOB_PROGRESS pVal);
        void GetTimes([Out] out _BG_JOB_TIMES pVal);
        void GetState([Out] out BG_JOB_STATE pVal);
        void GetError([MarshalAs(UnmanagedType.Interface), Out] out IBackgroundCopyError ppError);
        void GetOwner([MarshalAs(UnmanagedType.LPWStr), Out] out string pVal);
        void SetDisplayName([MarshalAs(UnmanagedType.LPWStr), In] string Val);
        void GetDisplayName([MarshalAs(UnmanagedType.LPWStr), Out] out string pVal);
        void SetDescription([MarshalAs(UnmanagedType.LPWStr), In] string Val);
        void GetDescription([MarshalAs(UnmanagedType.LPWStr), Out] out string pVal);
        void SetPriority([In] BG_JOB_PRIORITY Val);
        void GetPriority([Out] out BG_JOB_PRIORITY pVal);
        void SetNotifyFlags([In] uint Val);
        void GetNotifyFlags([Out] out uint pVal);
        /// <summary>
        /// Marshaled as IUnknown, so BITS can query the object for the callback interface itself.
        /// </summary>
        void SetNotifyInterface([MarshalAs(UnmanagedType.IUnknown), In] object Val);
        void GetNotifyInterface([MarshalAs(UnmanagedType.IUnknown), Out] out Object  pVal);
        void SetMinimumRetryDelay([In] uint Seconds);
        void GetMinimumRetryDelay([Out] out uint Seconds);
        void SetNoProgressTimeout([In] uint Seconds);
        void GetNoProgressTimeout([Out] out uint Seconds);
        void GetErrorCount([Out] out uint Errors);
        void SetProxySettings([In] BG_JOB_PROXY_USAGE ProxyUsage,
                    [MarshalAs(UnmanagedType.LPWStr), In] string ProxyList,
                    [MarshalAs(UnmanagedType.LPWStr), In] string ProxyBypassList);
        void GetProxySettings([Out] out BG_JOB_PROXY_USAGE pProxyUsage,
                    [MarshalAs(UnmanagedType.LPWStr), Out] out string pProxyList,
                    [MarshalAs(UnmanagedType.LPWStr), Out] out string pProxyBypassList);
        void TakeOwnership();
    };

    /// <summary>
    /// The root interface of the set. Jobs, job enumerators and error text are all reached from
    /// here.
    /// </summary>
    [ComImport,Guid("5CE34C0D-0DC9-4C1F-897C-DAA1B78CEE7C"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    internal interface IBackgroundCopyManager
    {
        /// <summary>
        /// Returns both the new job's Guid and its interface. The Guid can later be given to GetJob
        /// to reach the same job again.
        /// </summary>
        void CreateJob( [MarshalAs(UnmanagedType.LPWStr), In] string DisplayName,
            [In] BG_JOB_TYPE Type,
            [Out] out Guid pJobId,
            [MarshalAs(UnmanagedType.Interface), Out] out IBackgroundCopyJob ppJob);
        void GetJob([In] ref Guid jobID,
            [MarshalAs(UnmanagedType.Interface), Out] out IBackgroundCopyJob ppJob);
        void EnumJobs([In] uint dwFlags,
            [MarshalAs(UnmanagedType.Interface), Out] out IEnumBackgroundCopyJobs ppenum);
        void GetErrorDescription( [MarshalAs(UnmanagedType.Error), In] int hResult,
            [In] uint LanguageId,
            [MarshalAs(UnmanagedType.LPWStr), Out] out string pErrorDescription);
    };

    #endregion BITS Interfaces
}
