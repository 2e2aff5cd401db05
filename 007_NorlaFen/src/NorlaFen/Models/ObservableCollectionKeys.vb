Imports System.Collections.ObjectModel

Namespace NorlaFen.Models
    ''' <summary>
    ''' An ObservableCollection whose items can also be found by a string key (a root cause by its
    ''' description, a repair by its GUID, a test URL by itself). Items added without a key are not
    ''' found by key.
    ''' </summary>
    Public Class ObservableCollectionKeys(Of T)
        Inherits ObservableCollection(Of T)

        Private ReadOnly _keys As New Dictionary(Of String, T)

        Public Overloads Sub Add(key As String, item As T)
            _keys.Add(key, item)
            MyBase.Add(item)
        End Sub

        Public Function ContainsKey(key As String) As Boolean
            Return _keys.ContainsKey(key)
        End Function

        Default Public Overloads ReadOnly Property Item(key As String) As T
            Get
                Return _keys(key)
            End Get
        End Property

        Protected Overrides Sub ClearItems()
            _keys.Clear()
            MyBase.ClearItems()
        End Sub
    End Class
End Namespace
