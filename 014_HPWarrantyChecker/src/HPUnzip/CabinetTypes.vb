Imports System.Runtime.InteropServices

Namespace HPUnzip
    ''' <summary>setupapi's FILE_IN_CABINET_INFO: one entry of a cabinet as SetupIterateCabinet reports it.</summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Friend Structure FILE_IN_CABINET_INFO
        Public NameInCabinet As String
        Public FileSize As UInt32
        Public Win32Error As UInt32
        Public DosDate As UInt16
        Public DosTime As UInt16
        Public DosAttribs As UInt16
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public FullTargetName As String
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Friend Structure FILETIME
        Public dwLowDateTime As UInt32
        Public dwHighDateTime As UInt32
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Friend Structure SYSTEMTIME
        Public wYear As UInt16
        Public wMonth As UInt16
        Public wDayOfWeek As UInt16
        Public wDay As UInt16
        Public wHour As UInt16
        Public wMinute As UInt16
        Public wSecond As UInt16
        Public wMilliseconds As UInt16
    End Structure

    ''' <summary>kernel32's DOS date/time conversions.</summary>
    Friend Class DateTimeConvert
        Friend Declare Function DosDateTimeToFileTime Lib "kernel32.dll" (ByVal wFatDate As UInt16, ByVal wFatTime As UInt16, ByRef lpFileTime As FILETIME) As Boolean
        Friend Declare Function FileTimeToSystemTime Lib "kernel32.dll" (ByRef lpFileTime As FILETIME, ByRef lpSystemTime As SYSTEMTIME) As Boolean
    End Class
End Namespace
