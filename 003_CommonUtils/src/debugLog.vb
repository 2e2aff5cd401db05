Imports System.IO

''' <summary>Debug log of the eDocs programs: appLogFolder\appName.log, written while isDebug is set.</summary>
Public Class debugLog
    Public Shared appLogFolder As String = ""
    Public Shared appName As String = ""
    Public Shared isDebug As Boolean = False

    Public Shared Sub debugMessage(msg As String, ParamArray args() As Object)
        If Not isDebug Then Return
        Try
            If args IsNot Nothing AndAlso args.Length > 0 Then msg = String.Format(msg, args)
            Directory.CreateDirectory(appLogFolder)
            File.AppendAllText(Path.Combine(appLogFolder, appName & ".log"), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & msg & vbCrLf)
        Catch ex As Exception
        End Try
    End Sub
End Class
