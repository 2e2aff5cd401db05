' Keeps a debug log file whose on/off switch is a registry value under HKLM. Initialize must run
' first: it records the key path and log location, reads the switch and prepares the logs folder.
' debugMessage then appends one line per call and does nothing while debugging is off. Setting
' isDebug writes the switch back to the registry, and AddFileSecurity grants the built-in Users
' group full control over the created folder and file.
Imports Microsoft.Win32
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal

Public Class debugLog

    Shared Sub Initialize(debugFlagRegKeyPath As String, ByVal appdataFolder As String, ByVal appName As String, Optional clearLog As Boolean = False)
        _debugFlagRegKeyPath = debugFlagRegKeyPath
        m_AppDataFolder = appdataFolder
        m_AppName = appName
        Try
            ' Write access is tried first so that isDebug's setter can later store the flag. If
            ' that throws, a read-only open still lets the flag be read.
            debugFlagRegkey = Registry.LocalMachine.OpenSubKey(debugFlagRegKeyPath, True)
        Catch ex1 As Exception
            Try
                debugFlagRegkey = Registry.LocalMachine.OpenSubKey(debugFlagRegKeyPath, False)
            Catch ex2 As Exception

            End Try
        End Try

        If Not debugFlagRegkey Is Nothing Then
            ' The stored string is converted to Boolean; a missing value defaults to "False".
            _isDebug = debugFlagRegkey.GetValue("debug", "False")
        End If

        Dim logFileFolder As String = m_AppDataFolder & "\logs"
        ' For example, folder C:\Data and name Checker give C:\Data\logs\Checker.log.
        logFileName = logFileFolder & "\" & m_AppName & ".log"
        If _isDebug = True Then
            Try
                If Not Directory.Exists(logFileFolder) Then
                    Directory.CreateDirectory(logFileFolder)
                    AddFileSecurity(logFileFolder)
                End If
            Catch ex As Exception
                ' If the folder cannot be created, Initialize returns here and also skips the
                ' clearLog deletion.
                Exit Sub
            End Try
            Try
                AddFileSecurity(logFileName)
            Catch ex As Exception

            End Try
        End If

        If clearLog Then
            If File.Exists(logFileName) Then
                Try
                    File.Delete(logFileName)
                Catch ex As Exception
                End Try
            End If
        End If
        If _isDebug = True Then
            Try
                ' A Nothing message opens and closes the log without writing anything. This
                ' creates the file so its permissions can be set right after.
                debugMessage(Nothing)
                AddFileSecurity(logFileName)
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' A file is checked before a folder, and a path that is neither is left alone. All failures
    ''' are ignored.
    ''' </summary>
    Friend Shared Sub AddFileSecurity(ByVal FileOrFolderName As String)
        Try
            Dim usersSid As New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)
            Dim rule = New FileSystemAccessRule(usersSid, FileSystemRights.FullControl, AccessControlType.Allow)
            If File.Exists(FileOrFolderName) Then
                Dim sec As FileSecurity = File.GetAccessControl(FileOrFolderName)
                sec.AddAccessRule(rule)
                File.SetAccessControl(FileOrFolderName, sec)
            ElseIf Directory.Exists(FileOrFolderName) Then
                Dim sec As DirectorySecurity = Directory.GetAccessControl(FileOrFolderName)
                sec.AddAccessRule(rule)
                Directory.SetAccessControl(FileOrFolderName, sec)
            End If
        Catch ex As Exception
            'do nothing in case of any exception
        End Try
    End Sub

    Private Shared _debugFlagRegKeyPath As String
    Private Shared debugFlagRegkey As RegistryKey
    Private Shared logFile As StreamWriter
    Private Shared logFileName As String
    Private Shared _isDebug As Boolean = False
    Private Shared m_AppDataFolder As String = String.Empty
    Private Shared m_AppName As String = String.Empty

    Public Enum IndentType
        None
        Indent
        Outdent
    End Enum

    Private Shared indentCount As Integer = 0
    Private Shared indentStr As String = String.Empty

    Public Shared Property isDebug() As Boolean
        Get
            Return _isDebug
        End Get
        Set(ByVal value As Boolean)
            ' Turning debugging on creates the registry key if none was opened. In either case the
            ' new state is written as "True" or "False", so the next Initialize reads it back.
            _isDebug = value
            If _isDebug Then
                If (debugFlagRegkey Is Nothing) Then
                    Try
                        debugFlagRegkey = Registry.LocalMachine.CreateSubKey(_debugFlagRegKeyPath)
                    Catch ex As Exception
                    End Try
                End If
            End If
            If Not (debugFlagRegkey Is Nothing) Then
                Try
                    debugFlagRegkey.SetValue("debug", _isDebug.ToString)
                    debugFlagRegkey.Flush()
                Catch ex As Exception
                End Try
            End If
        End Set
    End Property

    Shared Sub debugMessage(ByVal msg As String, Optional ByVal indent As IndentType = IndentType.None)
        If _isDebug = False Then
            Exit Sub
        End If

        ' The writer is opened in append mode on every call and closed at the end, so each line
        ' reaches disk at once and no handle stays open between messages.
        If logFile Is Nothing Then
            Try
                Dim logFileFolder As String = Path.GetDirectoryName(logFileName)
                If Not Directory.Exists(logFileFolder) Then
                    Directory.CreateDirectory(logFileFolder)
                    AddFileSecurity(logFileFolder)
                End If
                logFile = New StreamWriter(logFileName, True)
            Catch ex As Exception
                Exit Sub
            End Try
        End If

        ' Outdent updates indentStr before writing, while Indent updates it only afterwards.
        ' Starting from a count of 0, an Indent message is written flush and later lines get two
        ' spaces, and the matching Outdent line is flush again. The count never drops below zero.
        If indent = IndentType.Indent Then
            indentCount = indentCount + 2
        ElseIf indent = IndentType.Outdent Then
            indentCount = indentCount - 2
            If indentCount < 0 Then
                indentCount = 0
            End If
            indentStr = If(indentCount > 0, Space(indentCount), String.Empty)
        End If

        Try
            If Not msg Is Nothing Then
                logFile.WriteLine(Now & ": " & indentStr & msg)
            End If
            logFile.Close()
        Catch ex As Exception

        End Try
        logFile = Nothing

        If indent = IndentType.Indent Then
            indentStr = Space(indentCount)
        End If
    End Sub

End Class
