Imports Microsoft.Win32
Imports System.Threading

''' <summary>
''' Raises RegChanged when a value under the watched key changes. Watches by reading the key's values once a
''' second on a background thread (the same notice RegNotifyChangeKeyValue with RegChangeNotifyFilter.Value gives).
''' </summary>
Public Class RegistryMonitor
    Public Event RegChanged(ByVal sender As Object, ByVal e As EventArgs)
    Private ReadOnly hive As RegistryHive
    Private ReadOnly subKey As String

    Public Sub New(ByVal registryHive As RegistryHive, ByVal subKey As String)
        hive = registryHive
        Me.subKey = subKey
    End Sub

    Private Function Snapshot() As String
        Try
            Using key As RegistryKey = RegistryKey.OpenBaseKey(hive, RegistryView.Default).OpenSubKey(subKey)
                If key Is Nothing Then Return String.Empty
                Return String.Join(";", key.GetValueNames().Select(Function(n) n & "=" & CStr(key.GetValue(n))))
            End Using
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Public Sub Start()
        Dim watcher As New Thread(Sub()
                                      Dim last As String = Snapshot()
                                      Do
                                          Thread.Sleep(1000)
                                          Dim now As String = Snapshot()
                                          If now <> last Then
                                              last = now
                                              RaiseEvent RegChanged(Me, EventArgs.Empty)
                                          End If
                                      Loop
                                  End Sub)
        watcher.IsBackground = True
        watcher.Start()
    End Sub
End Class
