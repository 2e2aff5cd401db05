' Writes debug messages to an append-mode log file, and only while a shared debug flag is on. The
' startup code sets debugFlagRegkeyPath, which opens the registry key and loads the flag from its
' "debug" value; setting isDebug writes the flag back to that key. Each debugMessage call reopens,
' writes and closes the log file.
Imports System.IO
Imports System.Windows.Forms

Public Class debugLog
    Private Shared debugFlagRegkey As Microsoft.Win32.RegistryKey
    Private Shared logFile As StreamWriter
    Private Shared _isDebug As Boolean = False
    ''' <summary>
    ''' The log folder is built from the common application data folder plus the company and product
    ''' names taken from the Windows Forms application.
    ''' </summary>
    Public Shared appDataFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & System.Windows.Forms.Application.CompanyName & "\" & System.Windows.Forms.Application.ProductName

    Public Shared WriteOnly Property debugFlagRegkeyPath() As String
        Set(value As String)
            ' The key is opened under LocalMachine with write access first, and read-only if that
            ' throws. A missing key leaves debugFlagRegkey as Nothing, and the flag keeps its
            ' current value.
            Try
                debugFlagRegkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(value, True)
            Catch ex As Exception
                Try
                    debugFlagRegkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(value, False)
                Catch ex2 As Exception
                End Try
            End Try
            If debugFlagRegkey IsNot Nothing Then
                ' The stored string, or the default "False", is converted to Boolean by implicit
                ' conversion.
                _isDebug = debugFlagRegkey.GetValue("debug", "False")
            End If
        End Set
    End Property
    Public Shared Property isDebug() As Boolean
        Get
            Return _isDebug
        End Get
        Set(value As Boolean)
            _isDebug = value
            If debugFlagRegkey IsNot Nothing Then
                Try
                    debugFlagRegkey.SetValue("debug", _isDebug.ToString)
                Catch ex As Exception

                End Try
            End If
        End Set
    End Property

    Public Shared Sub debugMessage(msg As String, Optional popup As Boolean = False)
        ' When debugging is off, neither the popup nor the log write happens.
        If Not _isDebug Then Return
        If (popup) Then
            MsgBox(msg, MsgBoxStyle.Exclamation)
        End If
        If logFile Is Nothing Then
            Try
                Dim logfolder As String = appDataFolder & "\logs"
                If Not System.IO.Directory.Exists(logfolder) Then System.IO.Directory.CreateDirectory(logfolder)
                ' Opening with True appends to ProductName.log; a failure to create the folder or
                ' the file drops the message silently.
                logFile = New System.IO.StreamWriter(logfolder & "\" & System.Windows.Forms.Application.ProductName & ".log", True)
            Catch ex As Exception
                Return
            End Try
        End If
        If logFile IsNot Nothing Then
            Try
                logFile.WriteLine(Now & ": " & msg)
                ' Closing after every line means no handle stays open between calls, so logFile is
                ' Nothing again on the next call.
                logFile.Close()
                logFile = Nothing
            Catch ex As Exception

            End Try
        End If
    End Sub
End Class
