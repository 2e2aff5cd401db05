Namespace HPUnzip
    ''' <summary>
    ''' While native code holds this callback, keep the delegate referenced from a field, or the
    ''' garbage collector may free it.
    ''' </summary>
    Friend Delegate Function PSP_FILE_CALLBACK(context As UInteger, notification As UInteger, param1 As IntPtr, param2 As IntPtr) As UInteger

    Friend Enum SetupIterateCabinetAction As UInteger
        Iterate = 0

        ''' <summary>
        ''' Implicitly 1.
        ''' </summary>
        Extract
    End Enum

    Friend Enum FILEOP As UInteger
        'FILEOP_ABORT Cancel all setup operations on this file
        FILEOP_ABORT = 0

        'FILEOP_DOIT  Perform operation
        FILEOP_DOIT

        'FILEOP_SKIP  Skip copying this file, or skip the simulated deletion
        FILEOP_SKIP
    End Enum

End Namespace
