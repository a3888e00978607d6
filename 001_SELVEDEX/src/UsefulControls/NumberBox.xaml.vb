' A numeric entry control that keeps a Decimal Value between Minimum and Maximum, rounded to
' DecimalPlaces, and lets the user change it by typing, through the decrement and increment
' buttons, with arrow and page keys, with the mouse wheel and with Ctrl shortcuts. Every
' assignment to Value passes through the coerce callback into ValueAdjust, which rounds the value
' and then clamps or wraps it according to the shared Hold flag. ValueAdjust also records the wrap
' direction in Circulated and restyles the button symbols. The change callback then raises
' ValueChanged carrying that Circulated. Hold is cleared just before a step that should wrap, and
' ValueAdjust sets it back to True, so wrapping applies to one adjustment only.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace UsefulControls

    Partial Public Class NumberBox
        Inherits UserControl

#Region "プロパティ定義"
#Region "Deployment"
        ''' <summary>
        ''' Selects the button arrangement; its change callback reruns Layout, which picks resources
        ''' whose keys end in the enum member's name.
        ''' </summary>
        Public Shared ReadOnly DeploymentProperty As DependencyProperty = DependencyProperty.Register(
            "Deployment", GetType(Deploy), GetType(NumberBox),
            New PropertyMetadata(Deploy.Horizontal, AddressOf DeploymentPropertyChanged))
        <Category("動作")>
        <Description("増減ボタンの配置を取得または設定します。")>
        <DefaultValue(0)>
        Public Property Deployment As Deploy
            Get
                Return GetValue(DeploymentProperty)
            End Get
            Set(ByVal value As Deploy)
                SetValue(DeploymentProperty, value)
            End Set
        End Property
        Private Shared Sub DeploymentPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim Me_ = TryCast(d, NumberBox)
            If Me_ IsNot Nothing Then
                Me_.Layout()
            End If
        End Sub
#End Region

        Public Shared ReadOnly MaxLengthProperty As DependencyProperty = DependencyProperty.Register(
            "MaxLength", GetType(Integer), GetType(NumberBox),
            New PropertyMetadata(0))
        <Category("動作")>
        <Description("入力できる最大文字数を取得または設定します。")>
        <DefaultValue(0)>
        Public Property MaxLength As Integer
            Get
                Return GetValue(MaxLengthProperty)
            End Get
            Set(ByVal value As Integer)
                SetValue(MaxLengthProperty, value)
            End Set
        End Property

#Region "DecimalPlaces"
        ''' <summary>
        ''' The coerce callback stores the count clamped to 0..28, the range Math.Round accepts for
        ''' Decimal; for example, 30 is stored as 28 and -2 as 0.
        ''' </summary>
        Public Shared ReadOnly DecimalPlacesProperty As DependencyProperty = DependencyProperty.Register(
            "DecimalPlaces", GetType(Integer), GetType(NumberBox),
            New PropertyMetadata(0, AddressOf DecimalPlacesPropertyChanged, AddressOf DecimalPlacesCoerceValue))
        <Category("動作")>
        <Description("小数点以下の桁数を取得または設定します。")>
        <DefaultValue(0)>
        Public Property DecimalPlaces As Integer
            Get
                Return GetValue(DecimalPlacesProperty)
            End Get
            Set(ByVal value As Integer)
                SetValue(DecimalPlacesProperty, value)
            End Set
        End Property
        Private Shared Sub DecimalPlacesPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim Me_ = TryCast(d, NumberBox)
            If Me_ IsNot Nothing Then
                With Me_
                    ' A positive count lets the input area accept a decimal point and enables the
                    ' Round and Floor buttons; at zero the point can no longer be typed.
                    If e.NewValue > 0 Then
                        .InputArea.RestrictionCharacters.Add("."c)
                        .Round.IsEnabled = True
                        .Floor.IsEnabled = True
                    Else
                        .InputArea.RestrictionCharacters.Remove("."c)
                        .Round.IsEnabled = False
                        .Floor.IsEnabled = False
                    End If
                    ' Re-adjusting rounds the current value to the new number of places; for
                    ' example, 2.675 becomes 2.68 when the places drop from 3 to 2, because
                    ' rounding goes away from zero.
                    .Value = .ValueAdjust(.Value)
                End With
            End If
        End Sub
        Private Shared Function DecimalPlacesCoerceValue(ByVal d As DependencyObject, ByVal baseValue As Object) As Object
            Return Math.Min(Math.Max(0, CInt(baseValue)), 28)
        End Function
#End Region

#Region "Minimum"
        Public Shared ReadOnly MinimumProperty As DependencyProperty = DependencyProperty.Register(
            "Minimum", GetType(Decimal), GetType(NumberBox),
            New PropertyMetadata(0D, AddressOf MinimumPropertyChanged))
        <Category("動作")>
        <Description("最小値を取得または設定します。")>
        <DefaultValue(0.0F)>
        Public Property Minimum As Decimal
            Get
                Return GetValue(MinimumProperty)
            End Get
            Set(ByVal value As Decimal)
                SetValue(MinimumProperty, value)
            End Set
        End Property
        Private Shared Sub MinimumPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim Me_ = TryCast(d, NumberBox)
            If Me_ IsNot Nothing Then
                With Me_
                    ' Only a negative minimum lets "-" be typed and enables Reverse, because
                    ' otherwise no negative value could survive ValueAdjust.
                    If e.NewValue < 0 Then
                        .InputArea.RestrictionCharacters.Add("-"c)
                        .Reverse.IsEnabled = True
                    Else
                        .InputArea.RestrictionCharacters.Remove("-"c)
                        .Reverse.IsEnabled = False
                    End If
                    ' Hold is normally True here, so a value below the new Minimum is clamped up
                    ' to it rather than wrapped.
                    .Value = .ValueAdjust(.Value)
                End With
            End If
        End Sub
#End Region

        Public Shared ReadOnly MaximumProperty As DependencyProperty = DependencyProperty.Register(
            "Maximum", GetType(Decimal), GetType(NumberBox),
            New PropertyMetadata(100D, AddressOf MaximumPropertyChanged))
        <Category("動作")>
        <Description("最大値を取得または設定します。")>
        <DefaultValue(100.0F)>
        Public Property Maximum As Decimal
            Get
                Return GetValue(MaximumProperty)
            End Get
            Set(ByVal value As Decimal)
                SetValue(MaximumProperty, value)
            End Set
        End Property
        Private Shared Sub MaximumPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim Me_ = TryCast(d, NumberBox)
            If Me_ IsNot Nothing Then
                ' Re-clamps the current value so that it never stays above a lowered Maximum.
                Me_.Value = Me_.ValueAdjust(Me_.Value)
            End If
        End Sub

        ''' <summary>
        ''' GetChangeValue returns this step when Ctrl is held without Shift.
        ''' </summary>
        Public Shared ReadOnly LittleChangeProperty As DependencyProperty = DependencyProperty.Register(
            "LittleChange", GetType(Decimal), GetType(NumberBox),
            New PropertyMetadata(1D))
        <Category("動作")>
        <Description("[Ctrl]キーを押しながら増減する量を取得または設定します。")>
        <DefaultValue(1.0F)>
        Public Property LittleChange As Decimal
            Get
                Return GetValue(LittleChangeProperty)
            End Get
            Set(ByVal value As Decimal)
                SetValue(LittleChangeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' GetChangeValue returns this step when neither Shift nor Ctrl is held.
        ''' </summary>
        Public Shared ReadOnly SmallChangeProperty As DependencyProperty = DependencyProperty.Register(
            "SmallChange", GetType(Decimal), GetType(NumberBox),
            New PropertyMetadata(1D))
        <Category("動作")>
        <Description("増減する量を取得または設定します。")>
        <DefaultValue(1.0F)>
        Public Property SmallChange As Decimal
            Get
                Return GetValue(SmallChangeProperty)
            End Get
            Set(ByVal value As Decimal)
                SetValue(SmallChangeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' GetChangeValue returns this step whenever Shift is held, with or without Ctrl.
        ''' </summary>
        Public Shared ReadOnly LargeChangeProperty As DependencyProperty = DependencyProperty.Register(
            "LargeChange", GetType(Decimal), GetType(NumberBox),
            New PropertyMetadata(10D))
        <Category("動作")>
        <Description("[Shift]キーを押しながら増減する量を取得または設定します。")>
        <DefaultValue(10.0F)>
        Public Property LargeChange As Decimal
            Get
                Return GetValue(LargeChangeProperty)
            End Get
            Set(ByVal value As Decimal)
                SetValue(LargeChangeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Because of the coerce callback, every set, including one from a binding, is rounded and
        ''' clamped or wrapped before it is stored.
        ''' </summary>
        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register(
            "Value", GetType(Decimal), GetType(NumberBox),
            New PropertyMetadata(0D, AddressOf ValuePropertyChanged, AddressOf ValueCoerceValue))
        <Category("動作")>
        <Description("現在の値を取得または設定します。")>
        <DefaultValue(0.0F)>
        Public Property Value As Decimal
            Get
                Return GetValue(ValueProperty)
            End Get
            Set(ByVal value As Decimal)
                SetValue(ValueProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' WPF calls this only when the stored value actually changes, so a set that coerces back
        ''' to the current value raises no ValueChanged.
        ''' </summary>
        Private Shared Sub ValuePropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim Me_ = TryCast(d, NumberBox)
            If Me_ IsNot Nothing Then
                Me_.OnValueChanged()
            End If
        End Sub
        ''' <summary>
        ''' For any object that is not a NumberBox, the value passes through unchanged.
        ''' </summary>
        Private Shared Function ValueCoerceValue(ByVal d As DependencyObject, ByVal baseValue As Object) As Object
            Dim Me_ = TryCast(d, NumberBox)
            If Me_ Is Nothing Then
                Return baseValue
            Else
                Return Me_.ValueAdjust(CDec(baseValue))
            End If
        End Function

        ''' <summary>
        ''' Target of Ctrl+D and SetDefault_Click; it is not coerced itself, only when it is
        ''' assigned to Value.
        ''' </summary>
        Public Shared ReadOnly DefaultValueProperty As DependencyProperty = DependencyProperty.Register(
            "DefaultValue", GetType(Decimal), GetType(NumberBox),
            New PropertyMetadata(0D))
        <Category("動作")>
        <Description("既定値を取得または設定します。")>
        <DefaultValue(0.0F)>
        Public Property DefaultValue As Decimal
            Get
                Return GetValue(DefaultValueProperty)
            End Get
            Set(ByVal value As Decimal)
                SetValue(DefaultValueProperty, value)
            End Set
        End Property
#End Region

        Public Event ValueChanged(sender As Object, e As NumberBoxValueChangedEventArgs)

        ''' <summary>
        ''' True makes ValueAdjust clamp an out-of-range value to the nearer limit; False makes it
        ''' wrap to the opposite limit. Each ValueAdjust call resets it to True.
        ''' </summary>
        Public Hold As Boolean = True
        ''' <summary>
        ''' Remembers the arrow or page key currently held down, so that auto-repeat can be told
        ''' apart from a fresh press; key-up clears it.
        ''' </summary>
        Public LastKey As Key = Nothing
        ''' <summary>
        ''' Wrap direction of the last ValueAdjust: 0 for none, -1 when a value below Minimum became
        ''' Maximum, 1 when a value above Maximum became Minimum.
        ''' </summary>
        Private Circulated As Integer = 0

        Public Sub New()

            ' この呼び出しは、デザイナーで必要です。
            InitializeComponent()

            ' InitializeComponent() 呼び出しの後で初期化を追加します。
            InputArea.Setup(Restrict.Allow, "0123456789")
            ' Default property values trigger no change callbacks, so the layout is applied here
            ' explicitly.
            Layout()
            ' Running ValueAdjust once sets the button symbols for the initial value.
            Value = ValueAdjust(Value)
        End Sub

        ''' <summary>
        ''' Looks up keys such as "Decrement" plus the enum name; a button whose resource is missing
        ''' is collapsed.
        ''' </summary>
        Private Sub Layout()
            Dim DeployName = [Enum].GetName(GetType(Deploy), Deployment)
            Decrement.DataContext = TryFindResource("Decrement" & DeployName)
            Increment.DataContext = TryFindResource("Increment" & DeployName)
            Decrement.Visibility = If(Decrement.DataContext Is Nothing, Visibility.Collapsed, Visibility.Visible)
            Increment.Visibility = If(Increment.DataContext Is Nothing, Visibility.Collapsed, Visibility.Visible)
        End Sub

        ''' <summary>
        ''' Focus that lands on the control is forwarded to the inner text area.
        ''' </summary>
        Private Sub MyBox_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
            InputArea.Focus()
        End Sub

        Private Sub Decrement_Click(sender As Object, e As RoutedEventArgs)
            ValueDecrement()
        End Sub

        Private Sub Increment_Click(sender As Object, e As RoutedEventArgs)
            ValueIncrement()
        End Sub

        ''' <summary>
        ''' Mouse-down arrives before Click, so pressing a button while the value already sits at a
        ''' limit makes that click wrap; for example, Value=Maximum=100 with a step of 1 gives 101,
        ''' which becomes Minimum with Circulated=1.
        ''' </summary>
        Private Sub IncrementDecrement_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
            If Value = Minimum OrElse Value = Maximum Then
                Hold = False
            End If
        End Sub

        Private Sub InputArea_PreviewKeyDown(sender As Object, e As KeyEventArgs)
            Select Case e.Key
                Case Key.PageDown, Key.Down
                    ' DecideValue runs before each step, so pending text is handled by a focus
                    ' round trip before Value is read and changed.
                    DecideValue()
                    UnholdUpDownKey(e.Key)
                    ValueDecrement()
                    e.Handled = True
                    Return
                Case Key.PageUp, Key.Up
                    DecideValue()
                    UnholdUpDownKey(e.Key)
                    ValueIncrement()
                    e.Handled = True
                    Return
                Case Key.Enter
                    DecideValue()
                    e.Handled = True
                    Return
                Case Key.Escape
                    ' Escape discards the typed text by rewriting it from the stored Value.
                    InputArea.Text = Value.ToString()
                    e.Handled = True
                    Return
                Case Key.Pause, Key.Space
                    ' Clears the text; if focus then leaves while the text is still empty,
                    ' LostKeyboardFocus sets Value to Minimum.
                    InputArea.Text = ""
                    e.Handled = True
                    Return
                Case Else
                    ' Ctrl shortcuts: D gives DefaultValue, T gives Maximum, G gives the middle, B
                    ' gives Minimum, and a digit rounds to that many places.
                    If (Keyboard.Modifiers And ModifierKeys.Control) <> 0 Then
                        Select Case e.Key
                            Case Key.D : Value = DefaultValue : e.Handled = True
                            Case Key.T : Value = Maximum : e.Handled = True
                            Case Key.G : Value = GetMiddle() : e.Handled = True
                            Case Key.B : Value = Minimum : e.Handled = True
                            Case Key.D0 To Key.D9
                                DecideValue()
                                ' For example, Ctrl+1 turns 3.25 into 3.3; ValueAdjust still
                                ' rounds to DecimalPlaces afterwards, so Ctrl+3 changes nothing
                                ' when DecimalPlaces is 2.
                                Value = Math.Round(Value, e.Key - Key.D0, MidpointRounding.AwayFromZero)
                                e.Handled = True
                        End Select
                    End If
            End Select
        End Sub

        Private Sub InputArea_PreviewKeyUp(sender As Object, e As KeyEventArgs)
            ' Clearing the key makes the next press of the same key count as a fresh press in
            ' UnholdUpDownKey.
            LastKey = Nothing
        End Sub

        Private Sub InputArea_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
            ' Leaving the box with blank text falls back to Minimum rather than keeping the old
            ' value.
            If String.IsNullOrWhiteSpace(InputArea.Text) Then Value = Minimum
        End Sub

        Private Sub InputArea_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
            ' A triple click selects the whole text and stops further handling of that click.
            If e.ClickCount = 3 Then
                InputArea.SelectAll()
                e.Handled = True
            End If
        End Sub

        Private Sub MyBox_MouseWheel(sender As Object, e As MouseWheelEventArgs)
            ' The wheel changes the value only while the text area has keyboard focus, so
            ' scrolling past the control leaves it alone.
            If InputArea.IsKeyboardFocused = True Then
                DecideValue()
                ' Integer division turns wheel delta into whole steps: 120 gives one step and -240
                ' gives minus two, while a partial notch below 120 gives zero and no change.
                Value += GetChangeValue() * (e.Delta \ Mouse.MouseWheelDeltaForOneLine)
                e.Handled = True
            End If
        End Sub

        Private Sub UnholdUpDownKey(key As Key)
            ' Only a press of a different key clears Hold. Holding Up clamps at Maximum through
            ' auto-repeat, while releasing and pressing again wraps to Minimum.
            If key <> LastKey Then
                Hold = False
                LastKey = key
            End If
        End Sub

        Private Sub DecideValue()
            ' Moving focus to the next element and straight back makes the input area lose and
            ' regain focus without the user leaving it.
            InputArea.MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
            InputArea.Focus()
        End Sub

        Private Function GetChangeValue() As Decimal
            Dim NowKey = Keyboard.Modifiers
            Dim ShiftKey = (NowKey And ModifierKeys.Shift) <> 0
            Dim CtrlKey = (NowKey And ModifierKeys.Control) <> 0
            ' Shift has priority: Shift alone or Shift+Ctrl selects LargeChange.
            If ShiftKey = False AndAlso CtrlKey = False Then
                Return SmallChange
            ElseIf ShiftKey = False AndAlso CtrlKey = True Then
                Return LittleChange
            Else
                Return LargeChange
            End If
        End Function

        Private Function ValueAdjust(value As Decimal) As Decimal
            ' Rounding happens before the range check, so the rounded value is what gets compared;
            ' with Minimum 0, Maximum 100 and no decimal places, 100.6 rounds to 101 and then
            ' becomes 100 (Hold) or 0 with Circulated=1 (no Hold).
            value = Math.Round(value, DecimalPlaces, MidpointRounding.AwayFromZero)
            ' Reset first so that an in-range value reports no wrap.
            Circulated = 0
            If value < Minimum Then
                If Hold Then
                    value = Minimum
                Else
                    value = Maximum
                    Circulated = -1
                End If
            ElseIf value > Maximum Then
                If Hold Then
                    value = Maximum
                Else
                    value = Minimum
                    Circulated = 1
                End If
            End If
            ' Restoring Hold limits a wrap to the single adjustment that cleared it.
            Hold = True
            ' At Minimum the decrement button shows the other glyph with an overline, and at
            ' Maximum the increment button shows its other glyph with a baseline, so both limits
            ' are visible on the buttons.
            With DecrementSymbol
                If value = Minimum Then
                    .Text = ChrW(&HE812)
                    .TextDecorations = TextDecorations.OverLine
                Else
                    .Text = ChrW(&HE813)
                    .TextDecorations = Nothing
                End If
            End With
            With IncrementSymbol
                If value = Maximum Then
                    .Text = ChrW(&HE813)
                    .TextDecorations = TextDecorations.Baseline
                Else
                    .Text = ChrW(&HE812)
                    .TextDecorations = Nothing
                End If
            End With
            Return value
        End Function

        Private Sub Round_Click(sender As Object, e As RoutedEventArgs)
            DecideValue()
            ' Rounds to a whole number away from zero, so 2.5 becomes 3 and -2.5 becomes -3.
            Value = Math.Round(Value, MidpointRounding.AwayFromZero)
        End Sub

        Private Sub Floor_Click(sender As Object, e As RoutedEventArgs)
            DecideValue()
            ' Floor goes toward negative infinity, so -2.5 becomes -3, not -2.
            Value = Math.Floor(Value)
        End Sub

        Private Sub Reverse_Click(sender As Object, e As RoutedEventArgs)
            DecideValue()
            ' The negated value is still coerced; with Minimum -10 and Maximum 5, -8 becomes 8 and
            ' is clamped to 5.
            Value = -Value
        End Sub

        Private Sub SetDefault_Click(sender As Object, e As RoutedEventArgs)
            Value = DefaultValue
        End Sub

        Private Sub SetMinimum_Click(sender As Object, e As RoutedEventArgs)
            Value = Minimum
        End Sub

        Private Sub SetMiddle_Click(sender As Object, e As RoutedEventArgs)
            Value = GetMiddle()
        End Sub

        Private Sub SetMaximum_Click(sender As Object, e As RoutedEventArgs)
            Value = Maximum
        End Sub

        Private Function GetMiddle() As Decimal
            ' Half the range, floored when no decimals are allowed, plus Minimum: 0..5 gives 2 (or
            ' 2.5 with one place), and -3..4 gives 3.5, floored to 3, which gives 0.
            Dim Middle = (Maximum - Minimum) / 2
            If DecimalPlaces = 0 Then Middle = Math.Floor(Middle)
            Middle += Minimum
            Return Middle
        End Function

        Private Sub OnValueChanged()
            ' Coercion runs just before the change callback, so Circulated describes the
            ' adjustment that produced this new value.
            RaiseEvent ValueChanged(Me, New NumberBoxValueChangedEventArgs With {.Circulated = Circulated})
        End Sub

        Public Sub ValueDecrement(Optional circulating As Boolean = False)
            ' Passing True makes this one step wrap instead of clamp when it leaves the range.
            If circulating Then Hold = False
            Value -= GetChangeValue()
        End Sub

        Public Sub ValueIncrement(Optional circulating As Boolean = False)
            If circulating Then Hold = False
            Value += GetChangeValue()
        End Sub

    End Class

    ''' <summary>
    ''' Carries the wrap direction of the change that raised ValueChanged.
    ''' </summary>
    Public Class NumberBoxValueChangedEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' 0 means no wrap, -1 means the value wrapped below Minimum to Maximum, and 1 means it
        ''' wrapped above Maximum to Minimum.
        ''' </summary>
        Public Property Circulated As Integer = 0
    End Class

End Namespace
