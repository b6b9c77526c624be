' A modal dialog edits a time as nine single-digit boxes (two each for hours, minutes and seconds,
' three for milliseconds) and returns it as seconds snapped to whole frames. The constructor
' splits the starting value into digits shown both in labels and in the boxes. The typing handlers
' move focus one box forward after each digit and wrap Tab between the first and last box. The OK
' handler parses the digits, offers to clamp to the maximum, rounds to a frame and closes with
' DialogResult True.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace IxtaFen
Public Class TimeInputDialog
    ''' <summary>
    ''' Assigned only on the OK path, after rounding to a frame.
    ''' </summary>
    Public Property ResultSeconds As Double = 0

    Private _fps As Double = 30.0
    Private _maxSeconds As Double = 0
    Private _textBoxes As TextBox()
    ''' <summary>
    ''' While True, TextChanged ignores text set by code, so those assignments neither clamp nor
    ''' move focus.
    ''' </summary>
    Private _isInternalChange As Boolean = False

    ''' <summary>
    ''' 初期時間を受け取るコンストラクタ
    ''' </summary>
    Public Sub New(initialSeconds As Double, fps As Double, maxSeconds As Double)
        InitializeComponent()
        _fps = fps
        _maxSeconds = maxSeconds
        ' Array order is the order focus advances in as digits are typed.
        _textBoxes = New TextBox() {txtH1, txtH2, txtM1, txtM2, txtS1, txtS2, txtF1, txtF2, txtF3}

        ' TotalHours keeps whole days in the hours, as the maximum-length message does (25:00:00.000).
        Dim t As TimeSpan = TimeSpan.FromSeconds(initialSeconds)
        ' Example: 3725.5 s gives TotalHours 1.03 so "01", then "02", "05" and "500".
        Dim hStr As String = CInt(Math.Floor(t.TotalHours)).ToString("D2")
        Dim mStr As String = t.Minutes.ToString("D2")
        Dim sStr As String = t.Seconds.ToString("D2")
        Dim fStr As String = t.Milliseconds.ToString("D3")

        ' The labels keep the starting value on view while the boxes are edited.
        lblH1.Text = hStr(0).ToString() : lblH2.Text = hStr(1).ToString()
        lblM1.Text = mStr(0).ToString() : lblM2.Text = mStr(1).ToString()
        lblS1.Text = sStr(0).ToString() : lblS2.Text = sStr(1).ToString()
        lblF1.Text = fStr(0).ToString() : lblF2.Text = fStr(1).ToString() : lblF3.Text = fStr(2).ToString()

        ' Without the flag, each assignment below would fire TextChanged and jump focus along the
        ' row.
        _isInternalChange = True
        ' 内部変更としてテキストをセット
        txtH1.Text = hStr(0).ToString() : txtH2.Text = hStr(1).ToString()
        txtM1.Text = mStr(0).ToString() : txtM2.Text = mStr(1).ToString()
        txtS1.Text = sStr(0).ToString() : txtS2.Text = sStr(1).ToString()
        txtF1.Text = fStr(0).ToString() : txtF2.Text = fStr(1).ToString() : txtF3.Text = fStr(2).ToString()
        _isInternalChange = False
    End Sub

    Private Sub TextBox_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles _
        txtH1.PreviewMouseLeftButtonDown, txtH2.PreviewMouseLeftButtonDown,
        txtM1.PreviewMouseLeftButtonDown, txtM2.PreviewMouseLeftButtonDown,
        txtS1.PreviewMouseLeftButtonDown, txtS2.PreviewMouseLeftButtonDown,
        txtF1.PreviewMouseLeftButtonDown, txtF2.PreviewMouseLeftButtonDown, txtF3.PreviewMouseLeftButtonDown
        Dim tb = TryCast(sender, TextBox)
        ' On the first click into an unfocused box the text is selected so a typed digit replaces
        ' it; marking the event handled stops the click from placing a caret and dropping that
        ' selection.
        If tb IsNot Nothing AndAlso Not tb.IsKeyboardFocusWithin Then
            e.Handled = True
            tb.Focus()
            tb.SelectAll()
        End If
    End Sub

    Private Sub TextBox_GotFocus(sender As Object, e As RoutedEventArgs) Handles _
        txtH1.GotFocus, txtH2.GotFocus,
        txtM1.GotFocus, txtM2.GotFocus,
        txtS1.GotFocus, txtS2.GotFocus,
        txtF1.GotFocus, txtF2.GotFocus, txtF3.GotFocus
        DirectCast(sender, TextBox).SelectAll()
    End Sub

    Private Sub TextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' Also skips events raised before the constructor has filled the array.
        If _isInternalChange OrElse _textBoxes Is Nothing Then Return
        Dim currentTextBox = DirectCast(sender, TextBox)
        ' A box holding one character counts as filled; e.g. typing 7 in the tens box of minutes
        ' turns it into 5, then focus moves on, except from the last box, which has no next.
        If currentTextBox.Text.Length = 1 Then
            If currentTextBox Is txtM1 OrElse currentTextBox Is txtS1 Then
                Dim num As Integer
                If Integer.TryParse(currentTextBox.Text, num) Then
                    If num > 5 Then
                        _isInternalChange = True : currentTextBox.Text = "5" : _isInternalChange = False
                    End If
                End If
            End If
            Dim currentIndex As Integer = Array.IndexOf(_textBoxes, currentTextBox)
            If currentIndex >= 0 AndAlso currentIndex < _textBoxes.Length - 1 Then
                _textBoxes(currentIndex + 1).Focus()
            End If
        End If
    End Sub

    Private Sub TextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim currentTextBox As TextBox = DirectCast(sender, TextBox)
        If e.Key = Key.Tab Then
            ' Shift+Tab on the first box wraps to the last, Tab on the last wraps to the first;
            ' other Tabs use normal traversal.
            If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then
                If currentTextBox Is txtH1 Then
                    txtF3.Focus() : e.Handled = True : Return
                End If
            Else
                If currentTextBox Is txtF3 Then
                    txtH1.Focus() : e.Handled = True : Return
                End If
            End If
        Else
            ' Top-row and numpad digits plus the listed editing keys pass; any other key is
            ' swallowed.
            Dim isNumberKey As Boolean = (e.Key >= Key.D0 AndAlso e.Key <= Key.D9) OrElse (e.Key >= Key.NumPad0 AndAlso e.Key <= Key.NumPad9)
            Dim isControlKey As Boolean = (e.Key = Key.Back OrElse e.Key = Key.Delete OrElse e.Key = Key.Enter OrElse e.Key = Key.Escape OrElse e.Key = Key.Tab)
            If Not isNumberKey AndAlso Not isControlKey Then
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub btnChange_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' An empty box makes Parse throw, which the Catch reports as invalid input.
            Dim h As Integer = Integer.Parse(txtH1.Text & txtH2.Text)
            Dim m As Integer = Integer.Parse(txtM1.Text & txtM2.Text)
            Dim s As Integer = Integer.Parse(txtS1.Text & txtS2.Text)
            Dim f As Integer = Integer.Parse(txtF1.Text & txtF2.Text & txtF3.Text)
            ' Example: 01:02:05.500 gives 3600 + 120 + 5 + 0.5 = 3725.5.
            Dim seconds As Double = (h * 3600) + (m * 60) + s + (f / 1000.0)

            ' 最大長チェック
            If seconds > _maxSeconds + 0.0001 Then ' Double比較の誤差を許容
                Dim maxTime As TimeSpan = TimeSpan.FromSeconds(_maxSeconds)

                Dim maxStr As String = $"{CInt(Math.Floor(maxTime.TotalHours)):D2}:{maxTime.Minutes:D2}:{maxTime.Seconds:D2}.{maxTime.Milliseconds:D3}"

                Dim result As MessageBoxResult = MessageBox.Show("最大長を超えています。最大長 " & maxStr & " に設定しますか？", "確認", MessageBoxButton.OKCancel, MessageBoxImage.Question)
                ' OK clamps to the maximum; Cancel leaves the dialog open with the input
                ' unchanged.
                If result = MessageBoxResult.OK Then
                    seconds = _maxSeconds
                Else
                    Return
                End If
            End If

            ' 1. まずフレーム数に変換してから四捨五入し、最終的なフレーム数を確定させる
            Dim totalFrames As Double = Math.Round(seconds * _fps)

            ' 2. そのフレーム数を指定FPSで再び秒数に変換して返す
            ResultSeconds = totalFrames / _fps

            ' Example at 30 fps: 1.01 s is 30.3 frames, rounded to 30, giving 1.0 s. Setting
            ' DialogResult closes the dialog.
            DialogResult = True
        Catch
            MessageBox.Show("入力値が不正です。")
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

    Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        Try
            ' Lets the window be dragged from any spot; DragMove throws if the left button is no
            ' longer down, and the empty Catch absorbs that.
            Me.DragMove()
        Catch
        End Try
    End Sub
End Class
End Namespace
