' Shows an about-style profile panel. Fill packs six values into a ProfileSheet and makes it the
' panel's DataContext, where the panel's bindings read them. Orientation is a dependency property
' that defaults to Vertical. When a hyperlink asks to navigate, the panel opens its URI through
' the shell and shows a message box if that fails.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Navigation

Namespace UsefulControls
Public Class ProfilePanel
    ''' <summary>
    ''' 配置先を取得または設定します。
    ''' </summary>
    ''' <returns>並び方向</returns>
    Public Property Orientation As Orientation
        Get
            Return GetValue(OrientationProperty)
        End Get
        Set(value As Orientation)
            SetValue(OrientationProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The registered name "Orientation" matches the property name, so XAML and bindings can reach
    ''' it; the default is Vertical.
    ''' </summary>
    Public Shared ReadOnly OrientationProperty As DependencyProperty _
        = DependencyProperty.Register("Orientation", GetType(Orientation), GetType(ProfilePanel),
                                      New PropertyMetadata(Orientation.Vertical))
    ''' <summary>
    ''' プロファイルを取得または設定します。
    ''' </summary>
    ''' <returns>シート</returns>
    Public Property Sheet As ProfileSheet
        Get
            ' Sheet keeps no field of its own. Because ProfileSheet is a structure, the getter
            ' hands back a copy, so change the panel by assigning a whole new Sheet.
            Return DataContext
        End Get
        Set(value As ProfileSheet)
            DataContext = value
        End Set
    End Property
    ''' <summary>
    ''' パネルを初期化します。
    ''' </summary>
    ''' <param name="icon">アイコン</param>
    ''' <param name="title">タイトル</param>
    ''' <param name="version">バージョン</param>
    ''' <param name="copyright">著作権者</param>
    ''' <param name="company">製作会社または製作者</param>
    ''' <param name="link">リンク</param>
    Public Sub Fill(
                    icon As ImageSource, title As String, version As Version, copyright As String,
                    company As String, link As Uri
                    )
        ' Each call replaces every value at once; null arguments go through unchanged.
        Sheet = New ProfileSheet With {.Icon = icon, .Title = title, .Version = version, .Copyright = copyright,
            .Company = company, .Link = link}
    End Sub
    ''' <summary>
    ''' 参考サイトをクリックしたときの処理をします。
    ''' </summary>
    ''' <param name="sender">ハイパーリンク</param>
    ''' <param name="e">イベント引数</param>
    Private Sub Refer_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
        Try
            ' With UseShellExecute set, the absolute URI goes to the system's default handler
            ' rather than being started as a program.
            Process.Start(New ProcessStartInfo With {
                          .FileName = e.Uri.AbsoluteUri,
                          .UseShellExecute = True
                          })
            ' The event is marked handled only once the process has started.
            e.Handled = True
        Catch ex As Exception
            ' The header, a blank line, then "詳細：" with the exception message on the following
            ' line.
            MessageBox.Show(String.Format("リンクの展開に失敗しました。{0}{1}詳細：{2}{3}", Environment.NewLine, Environment.NewLine, Environment.NewLine, ex.Message),
                            "例外", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
End Class
''' <summary>
''' プロファイルの設計図
''' </summary>
Public Structure ProfileSheet
    ''' <summary>
    ''' アイコンイメージを取得または設定します。
    ''' </summary>
    ''' <returns>アイコン</returns>
    Public Property Icon As ImageSource
    ''' <summary>
    ''' タイトルを取得または設定します。
    ''' </summary>
    ''' <returns>タイトル</returns>
    Public Property Title As String
    ''' <summary>
    ''' バージョンを取得または設定します。
    ''' </summary>
    ''' <returns>バージョン</returns>
    Public Property Version As Version
    ''' <summary>
    ''' 著作権者を取得または設定します。
    ''' </summary>
    ''' <returns>著作権名</returns>
    Public Property Copyright As String
    ''' <summary>
    ''' 製作会社または製作者を取得または設定します。
    ''' </summary>
    ''' <returns>製作会社または製作者</returns>
    Public Property Company As String
    ''' <summary>
    ''' リンクを取得または設定します。
    ''' </summary>
    ''' <returns>リンク</returns>
    Public Property Link As Uri
End Structure
End Namespace
