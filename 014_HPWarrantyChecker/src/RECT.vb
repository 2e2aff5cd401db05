' Sequential layout lets RECT cross into native calls as four edge coordinates.
Imports System.Runtime.InteropServices

<StructLayout(LayoutKind.Sequential)>
Public Structure RECT
    Public Left As Integer
    Public Top As Integer
    Public Right As Integer
    Public Bottom As Integer
End Structure
