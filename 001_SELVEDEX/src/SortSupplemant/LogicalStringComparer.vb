' Compares strings through the shell's StrCmpLogicalW, which weighs runs of digits by numeric
' value, so "file2" sorts before "file10".
Imports System.Runtime.InteropServices

Namespace SortSupplemant
    Public Class LogicalStringComparer
        Implements IComparer(Of String)

        <DllImport("shlwapi.dll", EntryPoint:="StrCmpLogicalW", ExactSpelling:=True, CharSet:=CharSet.Unicode)>
        Private Shared Function StrCmpLogicalW(x As String, y As String) As Integer
        End Function

        Public Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare
            Return StrCmpLogicalW(x, y)
        End Function
    End Class

End Namespace
