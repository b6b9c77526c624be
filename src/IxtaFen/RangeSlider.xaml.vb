' A two-thumb slider that selects a Start to End sub-range inside Minimum to Maximum. All four
' values are dependency properties whose change callback redraws through UpdateUI, which also runs
' on Loaded and SizeChanged. UpdateUI places the thumbs on a Canvas and splits three star-sized
' grid columns into a gray, blue and gray bar. Dragging converts pixel movement into a value
' change and clamps each thumb against the other. Clicking a side bar steps the matching end
' outward by 1.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Namespace IxtaFen
Public Class RangeSlider
    Public Shared ReadOnly MinimumProperty As DependencyProperty =
        DependencyProperty.Register("Minimum", GetType(Double), GetType(RangeSlider), New PropertyMetadata(0.0, AddressOf OnUIInvalidated))

    Public Shared ReadOnly MaximumProperty As DependencyProperty =
        DependencyProperty.Register("Maximum", GetType(Double), GetType(RangeSlider), New PropertyMetadata(100.0, AddressOf OnUIInvalidated))

    Public Shared ReadOnly StartProperty As DependencyProperty =
        DependencyProperty.Register("Start", GetType(Double), GetType(RangeSlider), New PropertyMetadata(0.0, AddressOf OnUIInvalidated))

    Public Shared ReadOnly EndProperty As DependencyProperty =
        DependencyProperty.Register("End", GetType(Double), GetType(RangeSlider), New PropertyMetadata(100.0, AddressOf OnUIInvalidated))

    Public Property Minimum As Double
        Get
            Return CDbl(GetValue(MinimumProperty))
        End Get
        Set(value As Double)
            SetValue(MinimumProperty, value)
        End Set
    End Property

    Public Property Maximum As Double
        Get
            Return CDbl(GetValue(MaximumProperty))
        End Get
        Set(value As Double)
            SetValue(MaximumProperty, value)
        End Set
    End Property

    Public Property Start As Double
        Get
            Return CDbl(GetValue(StartProperty))
        End Get
        Set(value As Double)
            SetValue(StartProperty, value)
        End Set
    End Property

    Public Property [End] As Double
        Get
            Return CDbl(GetValue(EndProperty))
        End Get
        Set(value As Double)
            SetValue(EndProperty, value)
        End Set
    End Property


    Public Sub New()
        InitializeComponent()
    End Sub

    Private Shared Sub OnUIInvalidated(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, RangeSlider).UpdateUI()
    End Sub

    ''' <summary>座標とバーの長さを更新</summary>
    Public Sub UpdateUI()
        ' Skips drawing before the control is loaded and on a zero or inverted range, where the
        ' rate division below would be invalid.
        If Not IsLoaded OrElse Maximum <= Minimum Then Return

        Dim total As Double = Maximum - Minimum
        Dim offset As Double = 6 'Thumb半径
        ' The thumb's 6 px radius is taken off each side; for example, a width of 212 gives a
        ' track length of 200.
        Dim length As Double = ActualWidth - (offset * 2)

        If length <= 0 Then Return

        ' 1. 座標とレイアウト比率の更新
        Dim startRate As Double = (Start - Minimum) / total
        Dim endRate As Double = ([End] - Minimum) / total

        ' 論理的な整合性の確認 (Start > End の状態では描画を更新しない)
        If endRate < startRate OrElse startRate < 0 OrElse endRate > 1 Then Return

        ' Canvas上のThumb位置
        Canvas.SetLeft(ThumbStart, startRate * length)
        Canvas.SetLeft(ThumbEnd, endRate * length)

        ' Grid列の幅比率
        ColGrayL.Width = New GridLength(startRate, GridUnitType.Star)
        ColBlue.Width = New GridLength(endRate - startRate, GridUnitType.Star)
        ColGrayR.Width = New GridLength(1.0 - endRate, GridUnitType.Star)
    End Sub

    Private Sub RangeSlider_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdateUI()
    End Sub

    Private Sub RangeSlider_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        UpdateUI()
    End Sub

    ' ドラッグ開始時にZ-Indexを操作
    Private Sub Thumb_DragStarted(sender As Object, e As DragStartedEventArgs) Handles ThumbStart.DragStarted, ThumbEnd.DragStarted
        ' The dragged thumb is raised above the other so that, when both sit at the same spot, the
        ' active one stays on top.
        Panel.SetZIndex(CType(sender, Thumb), 10)
        Panel.SetZIndex(If(sender Is ThumbStart, CType(ThumbEnd, UIElement), CType(ThumbStart, UIElement)), 0)
    End Sub

    ' つまみの座標計算（基本掴んだ座標に固定）
    Private Sub ThumbStart_DragDelta(sender As Object, e As DragDeltaEventArgs) Handles ThumbStart.DragDelta
        Dim length = ActualWidth - (6 * 2) : If length <= 0 Then Return
        ' Scales the pixel delta by value per pixel; for example, 10 px on a length of 200 with a
        ' range of 100 adds 5.
        Dim valueChange As Double = (e.HorizontalChange / length) * (Maximum - Minimum)
        ' Clamped to [Minimum, End], so Start cannot pass End; setting it triggers UpdateUI
        ' through the property callback.
        Start = Math.Max(Minimum, Math.Min([End], Start + valueChange))
    End Sub

    Private Sub ThumbEnd_DragDelta(sender As Object, e As DragDeltaEventArgs) Handles ThumbEnd.DragDelta
        Dim length = ActualWidth - (6 * 2) : If length <= 0 Then Return
        Dim valueChange As Double = (e.HorizontalChange / length) * (Maximum - Minimum)
        ' Clamped to [Start, Maximum], mirroring the Start thumb so the range never inverts.
        [End] = Math.Max(Start, Math.Min(Maximum, [End] + valueChange))
    End Sub

    ' バーのクリックでそれぞれの値を 1 ずつ増減
    ' Border/Rectangleのクリック(Bar_MouseLeftButtonDown)の判定を調整
    Private Sub Bar_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        Dim bar = TryCast(sender, FrameworkElement) : If bar Is Nothing Then Return

        ' BarL または 左側グレーバーの子要素がクリックされた場合 -> Start を減らす
        If bar.Name = "BarL" OrElse bar.Parent Is ColGrayL Then
            ' Steps by 1 in value units whatever the range, and stops at Minimum.
            Start = Math.Max(Minimum, Start - 1)
        End If

        ' BarR または 右側グレーバーの子要素がクリックされた場合 -> End を増やす
        If bar.Name = "BarR" OrElse bar.Parent Is ColGrayR Then
            [End] = Math.Min(Maximum, [End] + 1)
        End If

        ' Marks the click handled so containing elements do not also act on it.
        e.Handled = True
    End Sub

End Class
End Namespace
