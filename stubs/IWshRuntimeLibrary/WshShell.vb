' Stand-in for the Windows Script Host's COM shortcut objects (IWshRuntimeLibrary), which only
' Windows has. It keeps a shortcut as plain "Name=Value" lines, not as a real .lnk file, with only
' the members that SELVEDEX.StorageIO.Shortcut calls.
''' <summary>
''' ショートカットを開くシェル
''' </summary>
Public Class WshShell
    ''' <summary>
    ''' path に保存されたショートカットを開き、無ければ新しく始める
    ''' </summary>
    Public Function CreateShortcut(path As String) As IWshShortcut
        Dim link As New IWshShortcut With {.FullName = IO.Path.GetFullPath(path)}
        If File.Exists(path) Then
            For Each line In File.ReadAllLines(path)
                Dim pair = line.Split("="c, 2)
                Select Case pair(0)
                    Case NameOf(link.TargetPath) : link.TargetPath = pair(1)
                    Case NameOf(link.Arguments) : link.Arguments = pair(1)
                    Case NameOf(link.WorkingDirectory) : link.WorkingDirectory = pair(1)
                    Case NameOf(link.Hotkey) : link.Hotkey = pair(1)
                    Case NameOf(link.WindowStyle) : link.WindowStyle = CInt(pair(1))
                    Case NameOf(link.Description) : link.Description = pair(1)
                    Case NameOf(link.IconLocation) : link.IconLocation = pair(1)
                End Select
            Next
        End If
        Return link
    End Function
End Class

''' <summary>
''' ショートカットの内容
''' </summary>
Public Class IWshShortcut
    Public Property FullName As String
    Public Property TargetPath As String = ""
    Public Property Arguments As String = ""
    Public Property WorkingDirectory As String = ""
    Public Property Hotkey As String = ""
    Public Property WindowStyle As Integer = 1
    Public Property Description As String = ""
    Public Property IconLocation As String = ",0"

    ''' <summary>
    ''' FullName に書き出す
    ''' </summary>
    Public Sub Save()
        File.WriteAllLines(FullName, {
            $"{NameOf(TargetPath)}={TargetPath}",
            $"{NameOf(Arguments)}={Arguments}",
            $"{NameOf(WorkingDirectory)}={WorkingDirectory}",
            $"{NameOf(Hotkey)}={Hotkey}",
            $"{NameOf(WindowStyle)}={WindowStyle}",
            $"{NameOf(Description)}={Description}",
            $"{NameOf(IconLocation)}={IconLocation}"})
    End Sub
End Class
