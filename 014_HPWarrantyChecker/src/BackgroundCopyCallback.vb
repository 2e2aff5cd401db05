' Declares COM interop types for the Windows Background Intelligent Transfer Service so managed
' code can queue and watch file downloads. Creating a BackgroundCopyManager starts the native
' service object, and its IBackgroundCopyManager.CreateJob yields an IBackgroundCopyJob. Files are
' then added to the job, state and progress are read back into the structures declared at the end,
' and failures arrive as IBackgroundCopyError. The enums, structures and member order all mirror
' native layouts, so changing a value, a field or a member position breaks calls at run time
' rather than at compile time.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' Values cross the boundary as raw Integers, so each must equal the native constant; renumbering
''' or inserting a member silently misreports where a failure happened.
''' </summary>
Friend Enum BG_ERROR_CONTEXT As Integer
    BG_ERROR_CONTEXT_NONE = 0
    BG_ERROR_CONTEXT_UNKNOWN = 1
    BG_ERROR_CONTEXT_GENERAL_QUEUE_MANAGER = 2
    BG_ERROR_CONTEXT_QUEUE_MANAGER_NOTIFICATION = 3
    BG_ERROR_CONTEXT_LOCAL_FILE = 4
    BG_ERROR_CONTEXT_REMOTE_FILE = 5
    BG_ERROR_CONTEXT_GENERAL_TRANSPORT = 6
End Enum

''' <summary>
''' Lower numbers mean higher priority: FOREGROUND = 0 is the most urgent and LOW = 3 the least.
''' </summary>
Friend Enum BG_JOB_PRIORITY As Integer
    BG_JOB_PRIORITY_FOREGROUND = 0
    BG_JOB_PRIORITY_HIGH = 1
    BG_JOB_PRIORITY_NORMAL = 2
    BG_JOB_PRIORITY_LOW = 3
End Enum

Friend Enum BG_JOB_PROXY_USAGE As Integer
    BG_JOB_PROXY_USAGE_PRECONFIG = 0
    BG_JOB_PROXY_USAGE_NO_PROXY = 1
    BG_JOB_PROXY_USAGE_OVERRIDE = 2
End Enum

''' <summary>
''' Read through IBackgroundCopyJob.GetState; TRANSFERRED means the data is downloaded but the job
''' still needs Complete before it becomes ACKNOWLEDGED.
''' </summary>
Friend Enum BG_JOB_STATE As Integer
    BG_JOB_STATE_QUEUED = 0
    BG_JOB_STATE_CONNECTING = 1
    BG_JOB_STATE_TRANSFERRING = 2
    BG_JOB_STATE_SUSPENDED = 3
    BG_JOB_STATE_ERROR = 4
    BG_JOB_STATE_TRANSIENT_ERROR = 5
    BG_JOB_STATE_TRANSFERRED = 6
    BG_JOB_STATE_ACKNOWLEDGED = 7
    BG_JOB_STATE_CANCELLED = 8
End Enum

''' <summary>
''' Only the download type is declared, so CreateJob can be asked only for download jobs from this
''' code.
''' </summary>
Friend Enum BG_JOB_TYPE As Integer
    BG_JOB_TYPE_DOWNLOAD = 0
End Enum

''' <summary>
''' With ComImport the Guid is the class id: New BackgroundCopyManager() makes the runtime create
''' the native object, and the empty bodies never run because calls go to that object through
''' IBackgroundCopyManager.
''' </summary>
<ComImport(), Guid("4991D34B-80A1-4291-83B6-3328366B9097"), ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FCanCreate)>
Friend Class BackgroundCopyManager
    Implements IBackgroundCopyManager

    Public Sub GetErrorDescription(ByVal hResult As Integer, ByVal LanguageId As UInteger, ByRef pErrorDescription As String) Implements IBackgroundCopyManager.GetErrorDescription
    End Sub

    Public Sub EnumJobs(ByVal dwFlags As UInteger, ByRef ppenum As IEnumBackgroundCopyJobs) Implements IBackgroundCopyManager.EnumJobs
    End Sub

    Public Sub CreateJob(ByVal DisplayName As String, ByVal [Type] As BG_JOB_TYPE, ByRef pJobId As Guid, ByRef ppJob As IBackgroundCopyJob) Implements IBackgroundCopyManager.CreateJob
    End Sub

    Public Sub GetJob(ByRef jobID As Guid, ByRef ppJob As IBackgroundCopyJob) Implements IBackgroundCopyManager.GetJob
    End Sub
End Class

''' <summary>
''' A managed class implementing this can be registered with IBackgroundCopyJob.SetNotifyInterface,
''' after which the service calls it when a job finishes, fails or changes.
''' </summary>
<ComImport(), Guid("97EA99C7-0186-4AD4-8DF9-C5B4E0ED6B22"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IBackgroundCopyCallback
    Sub JobTransferred(<MarshalAs(UnmanagedType.Interface)> ByVal pJob As IBackgroundCopyJob)
    Sub JobError(<MarshalAs(UnmanagedType.Interface)> ByVal pJob As IBackgroundCopyJob, <MarshalAs(UnmanagedType.Interface)> ByVal pError As IBackgroundCopyError)
    Sub JobModification(<MarshalAs(UnmanagedType.Interface)> ByVal pJob As IBackgroundCopyJob, ByVal dwReserved As UInteger)
End Interface

<ComImport(), Guid("19C613A0-FCB8-4F28-81AE-897C3D078F81"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IBackgroundCopyError
    ''' <summary>
    ''' pCode receives the failing HRESULT as an Integer, while pContext tells whether the local
    ''' file, the remote file or the transport failed.
    ''' </summary>
    Sub GetError(ByRef pContext As BG_ERROR_CONTEXT, <MarshalAs(UnmanagedType.Error)> ByRef pCode As Integer)
    Sub GetFile(<MarshalAs(UnmanagedType.Interface)> ByRef pVal As IBackgroundCopyFile)
    Sub GetErrorDescription(ByVal LanguageId As UInteger, <MarshalAs(UnmanagedType.LPWStr)> ByRef pErrorDescription As String)
    Sub GetErrorContextDescription(ByVal LanguageId As UInteger, <MarshalAs(UnmanagedType.LPWStr)> ByRef pContextDescription As String)
    Sub GetProtocol(<MarshalAs(UnmanagedType.LPWStr)> ByRef pProtocol As String)
End Interface

<ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("01B7BD23-FB88-4A77-8490-5891D3E4653A")>
Friend Interface IBackgroundCopyFile
    Sub GetRemoteName(<MarshalAs(UnmanagedType.LPWStr)> ByRef pVal As String)
    Sub GetLocalName(<MarshalAs(UnmanagedType.LPWStr)> ByRef pVal As String)
    Sub GetProgress(ByRef pVal As _BG_FILE_PROGRESS)
End Interface

''' <summary>
''' For an IUnknown-based interface the runtime calls members by vtable slot in declaration order,
''' so this order must stay exactly as it is; a Sub without PreserveSig turns a failing HRESULT into
''' a thrown exception.
''' </summary>
<ComImport(), Guid("37668D37-507E-4160-9316-26306D150B12"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IBackgroundCopyJob
    ''' <summary>
    ''' pFileSet is a single ByRef structure, so only one file fits through it and cFileCount must
    ''' be 1.
    ''' </summary>
    Sub AddFileSet(ByVal cFileCount As UInteger, ByRef pFileSet As _BG_FILE_INFO)
    Sub AddFile(<MarshalAs(UnmanagedType.LPWStr)> ByVal RemoteUrl As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal LocalName As String)
    Sub EnumFiles(<MarshalAs(UnmanagedType.Interface)> ByRef pEnum As IEnumBackgroundCopyFiles)
    Sub Suspend()
    Sub [Resume]()
    Sub Cancel()
    Sub Complete()
    Sub GetId(ByRef pVal As Guid)
    ''' <summary>
    ''' Brackets are needed because GetType is a Visual Basic keyword.
    ''' </summary>
    Sub [GetType](ByRef pVal As BG_JOB_TYPE)
    Sub GetProgress(ByRef pVal As _BG_JOB_PROGRESS)
    Sub GetTimes(ByRef pVal As _BG_JOB_TIMES)
    Sub GetState(ByRef pVal As BG_JOB_STATE)
    Sub GetError(<MarshalAs(UnmanagedType.Interface)> ByRef ppError As IBackgroundCopyError)
    Sub GetOwner(<MarshalAs(UnmanagedType.LPWStr)> ByRef pVal As String)
    Sub SetDisplayName(<MarshalAs(UnmanagedType.LPWStr)> ByVal Val As String)
    Sub GetDisplayName(<MarshalAs(UnmanagedType.LPWStr)> ByRef pVal As String)
    Sub SetDescription(<MarshalAs(UnmanagedType.LPWStr)> ByVal Val As String)
    Sub GetDescription(<MarshalAs(UnmanagedType.LPWStr)> ByRef pVal As String)
    Sub SetPriority(ByVal Val As BG_JOB_PRIORITY)
    Sub GetPriority(ByRef pVal As BG_JOB_PRIORITY)
    Sub SetNotifyFlags(ByVal Val As UInteger)
    Sub GetNotifyFlags(ByRef pVal As UInteger)
    ''' <summary>
    ''' Val goes across as a bare IUnknown, so any COM-visible object, such as an
    ''' IBackgroundCopyCallback implementation, can be registered here.
    ''' </summary>
    Sub SetNotifyInterface(<MarshalAs(UnmanagedType.IUnknown)> ByVal Val As Object)
    Sub GetNotifyInterface(<MarshalAs(UnmanagedType.IUnknown)> ByRef pVal As Object)
    Sub SetMinimumRetryDelay(ByVal Seconds As UInteger)
    Sub GetMinimumRetryDelay(ByRef Seconds As UInteger)
    Sub SetNoProgressTimeout(ByVal Seconds As UInteger)
    Sub GetNoProgressTimeout(ByRef Seconds As UInteger)
    Sub GetErrorCount(ByRef Errors As UInteger)
    Sub SetProxySettings(ByVal ProxyUsage As BG_JOB_PROXY_USAGE, <MarshalAs(UnmanagedType.LPWStr)> ByVal ProxyList As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal ProxyBypassList As String)
    Sub GetProxySettings(ByRef pProxyUsage As BG_JOB_PROXY_USAGE, <MarshalAs(UnmanagedType.LPWStr)> ByRef pProxyList As String, <MarshalAs(UnmanagedType.LPWStr)> ByRef pProxyBypassList As String)
    Sub TakeOwnership()
End Interface

<ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("5CE34C0D-0DC9-4C1F-897C-DAA1B78CEE7C")>
Friend Interface IBackgroundCopyManager
    ''' <summary>
    ''' pJobId and ppJob are both outputs; the returned id can later be passed to GetJob to reopen
    ''' the same job.
    ''' </summary>
    Sub CreateJob(<MarshalAs(UnmanagedType.LPWStr)> ByVal DisplayName As String, ByVal [Type] As BG_JOB_TYPE, ByRef pJobId As Guid, <MarshalAs(UnmanagedType.Interface)> ByRef ppJob As IBackgroundCopyJob)
    Sub GetJob(ByRef jobID As Guid, <MarshalAs(UnmanagedType.Interface)> ByRef ppJob As IBackgroundCopyJob)
    Sub EnumJobs(ByVal dwFlags As UInteger, <MarshalAs(UnmanagedType.Interface)> ByRef ppenum As IEnumBackgroundCopyJobs)
    Sub GetErrorDescription(<MarshalAs(UnmanagedType.Error)> ByVal hResult As Integer, ByVal LanguageId As UInteger, <MarshalAs(UnmanagedType.LPWStr)> ByRef pErrorDescription As String)
End Interface

<ComImport(), Guid("CA51E165-C365-424C-8D41-24AAA4FF3C40"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IEnumBackgroundCopyFiles
    ''' <summary>
    ''' rgelt is one ByRef slot, so celt must be 1; pceltFetched then reads 1 when an element came
    ''' back and 0 once the list is exhausted.
    ''' </summary>
    Sub [Next](ByVal celt As UInteger, <MarshalAs(UnmanagedType.Interface)> ByRef rgelt As IBackgroundCopyFile, ByRef pceltFetched As UInteger)
    Sub Skip(ByVal celt As UInteger)
    Sub Reset()
    Sub Clone(<MarshalAs(UnmanagedType.Interface)> ByRef ppenum As IEnumBackgroundCopyFiles)
    Sub GetCount(ByRef puCount As UInteger)
End Interface

<ComImport(), Guid("1AF4F612-3B71-466F-8F58-7B6F73AC57AD"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IEnumBackgroundCopyJobs
    ''' <summary>
    ''' The same one-element rule applies here: request 1 and stop when pceltFetched comes back 0.
    ''' </summary>
    Sub [Next](ByVal celt As UInteger, <MarshalAs(UnmanagedType.Interface)> ByRef rgelt As IBackgroundCopyJob, ByRef pceltFetched As UInteger)
    Sub Skip(ByVal celt As UInteger)
    Sub Reset()
    Sub Clone(<MarshalAs(UnmanagedType.Interface)> ByRef ppenum As IEnumBackgroundCopyJobs)
    Sub GetCount(ByRef puCount As UInteger)
End Interface

''' <summary>
''' Each String is marshaled as a pointer to a native wide string, so the structure holds two
''' pointers rather than the text itself.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=4)>
Friend Structure _BG_FILE_INFO
    <MarshalAs(UnmanagedType.LPWStr)>
    Public RemoteName As String
    <MarshalAs(UnmanagedType.LPWStr)>
    Public LocalName As String
End Structure

''' <summary>
''' Completed is a native BOOL held as Integer, where any nonzero value means the file is done; Pack
''' 8 aligns the ULongs, giving 8 + 8 + 4 bytes plus 4 bytes of tail padding, 24 in all.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=8)>
Friend Structure _BG_FILE_PROGRESS
    Public BytesTotal As ULong
    Public BytesTransferred As ULong
    Public Completed As Integer
End Structure

''' <summary>
''' Two ULongs and two UIntegers fill 24 bytes with no padding; a percentage is BytesTransferred *
''' 100 / BytesTotal, so 512 of 2048 bytes gives 25.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=8)>
Friend Structure _BG_JOB_PROGRESS
    Public BytesTotal As ULong
    Public BytesTransferred As ULong
    Public FilesTotal As UInteger
    Public FilesTransferred As UInteger
End Structure

''' <summary>
''' Three FILETIMEs of 8 bytes each sit back to back, 24 bytes in all.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=4)>
Friend Structure _BG_JOB_TIMES
    Public CreationTime As _FILETIME
    Public ModificationTime As _FILETIME
    Public TransferCompletionTime As _FILETIME
End Structure

<StructLayout(LayoutKind.Sequential, Pack:=4)>
Friend Structure _FILETIME
    Public dwLowDateTime As UInteger
    Public dwHighDateTime As UInteger
End Structure
