Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace UsefulControls
''' <summary>
''' 入力する文字を制限するテキストボックス
''' </summary>
Public Class RestrictionTextBox
    Inherits TextBox
    ''' <summary>
    ''' キー入力を制限する方法を取得または設定します。
    ''' </summary>
    ''' <returns>制限方法</returns>
    <Category("制限")> <Description("制限方法を取得または設定します。")> <DefaultValue(Restrict.Allow)>
    Public Property RestrictionMode As Restrict = Restrict.Allow
    ''' <summary>
    ''' 制限する文字を取得または設定します。
    ''' </summary>
    ''' <returns>制限文字</returns>
    <Category("制限")> <Description("制限する文字を取得または設定します。")>
    Public Property RestrictionCharacters As New List(Of Char)
    ''' <summary>
    ''' Set when PreviewTextInput has checked and let through the typed text, so the next
    ''' TextChanged skips the full rescan and clears it. A rejected character brings no TextChanged,
    ''' so it leaves the flag clear.
    ''' </summary>
    Private Inspected As Boolean = False
    Private Sub RestrictionTextBox_PreviewTextInput(sender As Object,
                                                    e As System.Windows.Input.TextCompositionEventArgs) _
                                                    Handles MyBase.PreviewTextInput
        ' An empty or Nothing list disables filtering, and empty input passes through.
        If RestrictionCharacters IsNot Nothing AndAlso RestrictionCharacters.Count <> 0 _
           AndAlso Not String.IsNullOrEmpty(e.Text) Then
            Dim including = RestrictionCharacters.Contains(e.Text(0))
            ' Handling cancels the input: listed characters in Ban mode, unlisted ones in Allow
            ' mode.
            e.Handled = If(RestrictionMode = Restrict.Ban, including, Not including)
            '処理は済んでいるという旨を伝える
            Inspected = Not e.Handled
        End If
    End Sub
    Private Sub RestrictionTextBox_TextChanged(sender As Object, e As TextChangedEventArgs) Handles MyBase.TextChanged
        '先度の処理で済んでいたら処理は終わっているはず
        If Inspected Then
            Inspected = False
            Return
        End If
        If RestrictionCharacters IsNot Nothing AndAlso RestrictionCharacters.Count <> 0 Then
            Dim caret = CaretIndex
            Dim processed = New StringBuilder(Text.Length)
            ' One past the count of kept characters. Example: "12x3" with caret 2, digits allowed:
            ' x is dropped at index 3, which is past 2, so the caret stays 2 in "123".
            Dim index = 1
            For Each ch In Text
                Dim includes = RestrictionCharacters.Contains(ch)
                ' From here, includes means the character is dropped.
                If RestrictionMode = Restrict.Allow Then includes = Not includes
                If includes Then
                    caret -= If(index <= caret, 1, 0)
                Else
                    processed.Append(ch)
                    index += 1
                End If
            Next
            Text = processed.ToString()
            ' Set after Text so it counts positions in the filtered string.
            CaretIndex = caret
        End If
    End Sub
    ''' <summary>
    ''' 制限をセットアップします。
    ''' </summary>
    ''' <param name="mode">制限方法</param>
    ''' <param name="chars">制限文字列</param>
    Public Sub Setup(mode As Restrict, chars As String)
        RestrictionMode = mode
        ' Adds to the current list without clearing it; chars must not be Nothing.
        For Each ch In chars
            RestrictionCharacters.Add(ch)
        Next
    End Sub
    ''' <summary>
    ''' 小数モードにする
    ''' </summary>
    Public Sub SetupDecimalMode()
        RestrictionMode = Restrict.Allow
        ' Presets replace the list. Only characters are checked, so "1-2..3" is accepted.
        RestrictionCharacters = New List(Of Char)("-0123456789.".ToCharArray())
        ' IME is off so keystrokes arrive as the plain listed characters.
        InputMethod.SetIsInputMethodEnabled(Me, False)
    End Sub
    ''' <summary>
    ''' 16進数モードにする
    ''' </summary>
    Public Sub SetupHexadecimalMode()
        RestrictionMode = Restrict.Allow
        RestrictionCharacters = New List(Of Char)("0123456789abcdefABCDEF")
        InputMethod.SetIsInputMethodEnabled(Me, False)
    End Sub
    ''' <summary>
    ''' パスモードにする
    ''' </summary>
    Public Sub SetupPathMode()
        RestrictionMode = Restrict.Ban
        RestrictionCharacters = Path.GetInvalidPathChars().ToList()
        ' IME stays on because every character outside the banned set is allowed.
        InputMethod.SetIsInputMethodEnabled(Me, True)
    End Sub
    ''' <summary>
    ''' ファイル名モードにする
    ''' </summary>
    Public Sub SetupFileNameMode()
        RestrictionMode = Restrict.Ban
        RestrictionCharacters = Path.GetInvalidFileNameChars().ToList()
        InputMethod.SetIsInputMethodEnabled(Me, True)
    End Sub
End Class
''' <summary>
''' キー入力の制限方法
''' </summary>
Public Enum Restrict
    ''' <summary>
    ''' 入力を許可する
    ''' </summary>
    Allow
    ''' <summary>
    ''' 入力を禁止する
    ''' </summary>
    Ban
End Enum
End Namespace
