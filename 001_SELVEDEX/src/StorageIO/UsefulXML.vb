' Reads and writes objects as XML files and builds Windows shortcut files. UsefulXML serializes an
' object to a path, truncates any existing file first, and can then add hidden and read-only
' attributes; it also reads a file back into a given type. Shortcut holds a Windows Script Host
' shell and one shortcut object for its lifetime. Its properties pass straight through to that
' shortcut, and nothing reaches disk until Save runs, while Create fills every property and saves
' in one call. Dispose releases both COM objects, so the instance must not be used afterwards.
Imports System.Xml.Serialization
Imports System.IO
Imports System.Runtime.InteropServices

Namespace StorageIO
    Public Class UsefulXML
        ''' <summary>
        ''' An existing file is opened and emptied below rather than re-created, since Windows refuses
        ''' to re-create a hidden file; it fails if an earlier call with protect left it read-only.
        ''' </summary>
        Public Shared Sub XmlSerializer(Of T)(path As String, source As T, hide As Boolean, protect As Boolean)
            Dim fi As New FileInfo(path)
            ' The serializer is built from the runtime type of source rather than T, so a derived
            ' instance is written with its own members. A null source fails here, before any file
            ' is touched.
            Dim serializer As New XmlSerializer(source.[GetType]())

            '   ハンドルを使用する場合は適切に閉じる
            Using sw As New StreamWriter(fi.Open(FileMode.OpenOrCreate, FileAccess.Write))
                ' OpenOrCreate keeps the old length, so without truncation a shorter document
                ' would leave the tail of the previous content after the new XML.
                sw.BaseStream.SetLength(0)
                serializer.Serialize(sw, source)
            End Using

            '   xmlファイルは隠し属性と読み取り専用属性にする
            If hide Then If (fi.Attributes And FileAttributes.Hidden) = 0 Then fi.Attributes = fi.Attributes Or FileAttributes.Hidden
            ' Attributes are set only after the writer is closed, since a read-only flag before
            ' the write would make the open fail.
            If protect Then If (fi.Attributes And FileAttributes.ReadOnly) = 0 Then fi.Attributes = fi.Attributes Or FileAttributes.ReadOnly
        End Sub

        ''' <summary>
        ''' オブジェクトをXMLにシリアライズする
        ''' </summary>
        ''' <typeparam name="T">シリアライズするオブジェクトの型)</typeparam>
        ''' <param name="path">ファイル名</param>
        ''' <param name="source">シリアライズするオブジェクト</param>
        Public Shared Sub XmlSerializer(Of T)(path As String, source As T)
            ' This overload neither hides nor protects the file.
            XmlSerializer(Of T)(path, source, False, False)
        End Sub

        ''' <summary>
        ''' xmlファイルから読み込み、オブジェクトにデシリアライズする
        ''' </summary>
        ''' <typeparam name="T">デシリアライズするオブジェクトの型</typeparam>
        ''' <param name="path">ファイル名</param>
        ''' <returns>デシリアライズされたオブジェクト</returns>
        Public Shared Function XmlDeserializer(Of T)(path As String) As T
            ' Deserializes by the requested type T, so a document whose root element does not
            ' match that type makes Deserialize throw.
            Dim serializer As New XmlSerializer(GetType(T))

            '   ハンドルを使用する場合は適切に閉じる
            Using fs As New FileStream(path, FileMode.Open, FileAccess.Read)
                ' Assigning to the function name sets the return value, and Using still closes the
                ' stream if Deserialize throws. FileMode.Open makes a missing file throw instead
                ' of creating one.
                XmlDeserializer = CType(serializer.Deserialize(fs), T)
            End Using
        End Function
    End Class

    ''' <summary>
    ''' ショートカットの作成を行うクラス
    ''' </summary>
    Public Class Shortcut
        Implements IDisposable
        Private disposedValue As Boolean

        ''' <summary>
        ''' Both COM references are set once in the constructor and released in Dispose, and every
        ''' property below reads or writes the shortcut directly.
        ''' </summary>
        Private ReadOnly WshShell As IWshRuntimeLibrary.WshShell
        Private ReadOnly WshShortcut As IWshRuntimeLibrary.IWshShortcut

        ''' <summary>
        ''' ショートカットファイルのフルパス
        ''' </summary>
        Public ReadOnly Property FullName As String
            Get
                Return WshShortcut.FullName
            End Get
        End Property

        ''' <summary>
        ''' リンク先のフルパス
        ''' </summary>
        Public Property TargetPath As String
            Get
                Return WshShortcut.TargetPath
            End Get
            Set(value As String)
                WshShortcut.TargetPath = value
            End Set
        End Property

        ''' <summary>
        ''' 引数部分
        ''' </summary>
        Public Property Arguments As String
            Get
                Return WshShortcut.Arguments
            End Get
            Set(value As String)
                WshShortcut.Arguments = value
            End Set
        End Property

        '''' <summary>
        '''' 実行時フォルダのフルパス
        '''' </summary>
        Public Property WorkingDirectory As String
            Get
                Return WshShortcut.WorkingDirectory
            End Get
            Set(value As String)
                WshShortcut.WorkingDirectory = value
            End Set
        End Property

        '''' <summary>
        '''' ホットキー
        '''' </summary>
        Public Property Hotkey As String
            Get
                Return WshShortcut.Hotkey
            End Get
            Set(value As String)
                WshShortcut.Hotkey = value
            End Set
        End Property


        '''' <summary>
        '''' 実行時の大きさ
        '''' </summary>
        Public Property WindowStyle As Integer
            Get
                Return WshShortcut.WindowStyle
            End Get
            Set(value As Integer)
                WshShortcut.WindowStyle = value
            End Set
        End Property

        ''' <summary>
        ''' 説明
        ''' </summary>
        Public Property Description As String
            Get
                Return WshShortcut.Description
            End Get
            Set(value As String)
                WshShortcut.Description = value
            End Set
        End Property

        ''' <summary>
        ''' アイコンの場所
        ''' </summary>
        Public Property IconLocation As String
            Get
                Return WshShortcut.IconLocation
            End Get
            Set(value As String)
                ' A blank value is stored as ",0", so the shortcut never receives null or
                ' whitespace for its icon.
                WshShortcut.IconLocation = If(String.IsNullOrWhiteSpace(value), ",0", value)
            End Set
        End Property

        ''' <summary>
        ''' パスからショートカットを作成する
        ''' </summary>
        ''' <param name="path">作成するショートカットのフルパス</param>
        Public Sub New(path As String)
            WshShell = Nothing
            WshShortcut = Nothing

            Try
                WshShell = New IWshRuntimeLibrary.WshShell
                ' CreateShortcut only prepares the shortcut in memory, and the file at path is
                ' written when Save runs.
                WshShortcut = CType(WshShell.CreateShortcut(path), IWshRuntimeLibrary.IWshShortcut)
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' ショートカットを保存する
        ''' </summary>
        Public Sub Save()
            Try
                WshShortcut.Save()
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' ショートカットを作成する
        ''' </summary>
        Public Sub Create(targetPath As String, Optional arguments As String = "", Optional workingDirectory As String = Nothing, Optional hotkey As String = "", Optional windowStyle As Integer = 1, Optional description As String = "", Optional iconLocation As String = Nothing)
            Me.TargetPath = targetPath
            Me.Arguments = arguments
            ' With no working directory given, the target's folder is used, so "C:\Tools\app.exe"
            ' gives "C:\Tools".
            Me.WorkingDirectory = If(String.IsNullOrEmpty(workingDirectory), IO.Path.GetDirectoryName(targetPath), workingDirectory)
            Me.Hotkey = hotkey
            Me.WindowStyle = windowStyle
            Me.Description = description
            ' A blank icon location defaults to icon index 0 of the target, for example
            ' "C:\Tools\app.exe,0", so the setter's own ",0" fallback is not reached from here.
            Me.IconLocation = If(String.IsNullOrWhiteSpace(iconLocation), $"{targetPath},0", iconLocation)
            ' Create writes the file immediately, so callers need no separate Save afterwards.
            Me.Save()
        End Sub

        ''' <summary>
        ''' disposedValue turns repeat calls into no-ops. FinalReleaseComObject drops every runtime
        ''' reference to each COM object, releasing the shortcut first and then the shell.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not disposedValue Then
                If disposing Then
                    If WshShortcut IsNot Nothing Then Marshal.FinalReleaseComObject(WshShortcut)
                    If WshShell IsNot Nothing Then Marshal.FinalReleaseComObject(WshShell)
                End If
                disposedValue = True
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            ' Finalization is suppressed because the COM objects have already been released.
            GC.SuppressFinalize(Me)
        End Sub
    End Class

End Namespace
