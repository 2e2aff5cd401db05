' Represents one cabinet entry as a file record. The constructor splits the entry's stored name
' into directory and file name and converts its packed DOS date and time into a DateTime. Identity
' is the Path and Name pair compared without case, so Date and Size do not affect Equals,
' GetHashCode or the = operator.
Namespace HPUnzip
    Friend Class TFile

        Public Sub New(ByVal fileInCabinetInfo As FILE_IN_CABINET_INFO)
            Name = System.IO.Path.GetFileName(fileInCabinetInfo.NameInCabinet)
            Path = System.IO.Path.GetDirectoryName(fileInCabinetInfo.NameInCabinet)
            Size = fileInCabinetInfo.FileSize
            [Date] = GetDateTime(fileInCabinetInfo.DosDate, fileInCabinetInfo.DosTime)
        End Sub

        Public Sub New()
            ' Instances can only be built from cabinet entry information.
            Throw New NotSupportedException()
        End Sub


        Public Property Name() As String = ""
        Public Property [Date]() As DateTime
        Public Property Size() As UInt32 = 0
        Public Property Path() As String = ""
        Public ReadOnly Property FullName() As String
            Get
                ' For an entry with no directory part, Path is empty and the result begins with
                ' the separator, for example "\readme.txt" on Windows.
                Return (Path & System.IO.Path.DirectorySeparatorChar.ToString & Name)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return FullName
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Built from Path and Name, ignoring case, to agree with Equals.
            Dim comparer As StringComparer = StringComparer.CurrentCultureIgnoreCase
            Return comparer.GetHashCode(If(Path, "")) Xor comparer.GetHashCode(If(Name, ""))
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing Then
                Return False
            End If

            If Not Me.GetType() Is obj.GetType() Then
                Return False
            End If

            Dim p As TFile = CType(obj, TFile)
            If String.Compare(Path, p.Path, True) <> 0 OrElse String.Compare(Name, p.Name, True) <> 0 Then
                Return False
            End If

            Return True

        End Function

        Public Shared Operator =(ByVal a As TFile, ByVal b As TFile) As Boolean
            ' A Nothing left operand gives False even when the right one is also Nothing, so <>
            ' below gives True in that case.
            If a Is Nothing Then
                Return False
            End If
            Return a.Equals(b)
        End Operator

        Public Shared Operator <>(ByVal a As TFile, ByVal b As TFile) As Boolean
            Return Not a = b
        End Operator

        ''' <summary>
        ''' Converts DOS date and time to FILETIME, then to SYSTEMTIME, then copies the fields down
        ''' to milliseconds into a DateTime whose Kind is Unspecified.
        ''' </summary>
        Private Function GetDateTime(ByVal date_ As UInt16, ByVal time As UInt16) As DateTime
            Dim file_time As New FILETIME()
            Dim system_time As New SYSTEMTIME()
            DateTimeConvert.DosDateTimeToFileTime(date_, time, file_time)
            DateTimeConvert.FileTimeToSystemTime(file_time, system_time)
            Return New DateTime(system_time.wYear, system_time.wMonth, system_time.wDay, system_time.wHour, system_time.wMinute, system_time.wSecond, system_time.wMilliseconds)
        End Function
    End Class

End Namespace
