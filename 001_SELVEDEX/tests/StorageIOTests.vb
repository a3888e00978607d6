''' <summary>
''' Round-trip tests for StorageIO. Each test makes its own random temporary folder, writes through
''' the code under test, reads the result back, and deletes the folder in Finally.
''' </summary>
Public Class StorageIOTests
    Private Shared Function NewFolder() As String
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(folder)
        Return folder
    End Function

    <Fact>
    Public Sub UsefulXMLProtectLeavesTheFileReadOnlyAndStillLoadable()
        Dim folder = NewFolder()
        Dim path = IO.Path.Combine(folder, "list.xml")
        Dim source As New List(Of String) From {"一", "二"}
        Try
            ' The default call must leave the file writable, which gives a baseline for the
            ' protected write below.
            StorageIO.UsefulXML.XmlSerializer(path, New List(Of String) From {"一", "二", "三"})
            Assert.Equal(0, CInt(IO.File.GetAttributes(path) And IO.FileAttributes.ReadOnly))

            ' Rewriting the same file with (False, True) must set the read-only attribute, unlike
            ' the default call.
            StorageIO.UsefulXML.XmlSerializer(path, source, False, True)
            Assert.NotEqual(0, CInt(IO.File.GetAttributes(path) And IO.FileAttributes.ReadOnly))
            ' Reading back must give the two-item list, so the three-item file was fully replaced.
            Assert.Equal(source, StorageIO.UsefulXML.XmlDeserializer(Of List(Of String))(path))
        Finally
            ' Clear read-only first so that the recursive delete can remove the protected file.
            IO.File.SetAttributes(path, IO.FileAttributes.Normal)
            IO.Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ShortcutCreateTakesTheWorkingFolderAndIconFromTheTarget()
        Dim folder = NewFolder()
        Dim path = IO.Path.Combine(folder, "Shirase.lnk")
        Dim target = IO.Path.Combine(folder, "Shirase.exe")
        Try
            Dim link As New StorageIO.Shortcut(path)
            ' The target file is never created; only its path is recorded.
            link.Create(target, "/remind")

            Dim back As New StorageIO.Shortcut(path)
            Assert.Equal(path, back.FullName)
            Assert.Equal(target, back.TargetPath)
            Assert.Equal("/remind", back.Arguments)
            ' Neither value was passed to Create, so both must be derived from the target path.
            Assert.Equal(folder, back.WorkingDirectory)
            Assert.Equal(target & ",0", back.IconLocation)
        Finally
            IO.Directory.Delete(folder, True)
        End Try
    End Sub
End Class
