' A two-handle range slider that maps Minimum, Maximum, StartValue and EndValue onto pixel
' positions for two thumbs and onto three proportional grid columns. Each of the four dependency
' properties calls UpdateUI when it changes. Dragging a thumb turns its pixel movement into a
' value change and writes StartValue or EndValue, which comes back into UpdateUI through the
' property callback. UpdateUI does nothing until the control is loaded, so the Loaded and
' SizeChanged handlers draw the first layout and keep it matched to the current width.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls.Canvas ' Canvas.SetLeft を使用

Namespace IxtaFen
Partial Public Class AnimRangeSlider
    Inherits UserControl

    ' ==========================================
    ' 依存関係プロパティ (Dependency Properties)
    ' ==========================================

    ' 全体の最小値
    Public Shared ReadOnly MinimumProperty As DependencyProperty =
        DependencyProperty.Register("Minimum", GetType(Double), GetType(AnimRangeSlider),
            New PropertyMetadata(0.0, AddressOf OnUIInvalidated))

    ' 全体の最大値
    Public Shared ReadOnly MaximumProperty As DependencyProperty =
        DependencyProperty.Register("Maximum", GetType(Double), GetType(AnimRangeSlider),
            New PropertyMetadata(100.0, AddressOf OnUIInvalidated))

    ' 開始位置
    Public Shared ReadOnly StartValueProperty As DependencyProperty =
        DependencyProperty.Register("StartValue", GetType(Double), GetType(AnimRangeSlider),
            New PropertyMetadata(0.0, AddressOf OnUIInvalidated))

    ' 終了位置
    Public Shared ReadOnly EndValueProperty As DependencyProperty =
        DependencyProperty.Register("EndValue", GetType(Double), GetType(AnimRangeSlider),
            New PropertyMetadata(100.0, AddressOf OnUIInvalidated))

    ' プロパティラッパー
    Public Property Minimum() As Double
        Get
            Return GetValue(MinimumProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(MinimumProperty, value)
        End Set
    End Property

    Public Property Maximum() As Double
        Get
            Return GetValue(MaximumProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(MaximumProperty, value)
        End Set
    End Property

    Public Property StartValue() As Double
        Get
            Return GetValue(StartValueProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(StartValueProperty, value)
        End Set
    End Property

    Public Property EndValue() As Double
        Get
            Return GetValue(EndValueProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(EndValueProperty, value)
        End Set
    End Property


    ' ==========================================
    ' コンストラクタとコールバック
    ' ==========================================

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    ' 依存関係プロパティが変更されたときに呼び出され、UIを再計算・更新する
    Private Shared Sub OnUIInvalidated(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The callback is shared by all instances, so the slider is recovered from d before it is
        ' redrawn.
        Dim slider = TryCast(d, AnimRangeSlider)
        If slider IsNot Nothing Then
            slider.UpdateUI()
        End If
    End Sub

    ' ==========================================
    ' UI更新ロジック (Thumb位置とGrid列幅の設定)
    ' ==========================================

    Public Sub UpdateUI()
        ' Property callbacks can fire before layout exists, for example when XAML sets values
        ' during construction. These guards skip drawing then, and Loaded redraws the control
        ' later.
        If Not Me.IsLoaded Then Return
        ' A zero or negative span would divide by zero or invert the ratios below, so the previous
        ' layout is kept.
        If Maximum <= Minimum OrElse ColBlueIn Is Nothing Then Return

        Dim rangeSpan As Double = Maximum - Minimum
        ' Thumb幅が片方6なので、中央を揃えるとトラック有効幅は全体よりコンポーネント幅12分小さくなる
        Dim activeTrackWidth As Double = Me.ActualWidth - 12.0
        ' A control narrower than the two thumb halves has no usable track, so positioning is
        ' skipped.
        If activeTrackWidth <= 0 Then Return

        ' Example: with Minimum 0, Maximum 200, StartValue 50 and EndValue 150, ratioIn is 0.25
        ' and ratioOut is 0.75.
        Dim ratioIn As Double = (StartValue - Minimum) / rangeSpan
        Dim ratioOut As Double = (EndValue - Minimum) / rangeSpan

        ' 制約チェック: Start <= End, 0.0 <= Start, End <= 1.0
        If ratioOut < ratioIn OrElse ratioIn < 0 OrElse ratioOut > 1 Then Return

        ' 1. Thumb位置の更新 (Canvas.SetLeftはThumbの左端からの座標を指定するため、そのまま掛け算でOK)
        Canvas.SetLeft(Me.ThumbIn, ratioIn * activeTrackWidth)
        ' Continuing the example, an ActualWidth of 412 gives a 400 px track, so the thumbs' left
        ' edges land at 100 and 300.
        Canvas.SetLeft(Me.ThumbOut, ratioOut * activeTrackWidth)

        ' 2. Grid列幅の更新 (Star Semantics)
        ColBlueIn.Width = New GridLength(ratioIn, GridUnitType.Star)
        ' The earlier check ensures 0 <= ratioIn <= ratioOut <= 1, so the three star weights
        ' (0.25, 0.5, 0.25 in the example) are non-negative and sum to 1.
        ColGrayCenter.Width = New GridLength(ratioOut - ratioIn, GridUnitType.Star)
        ColBlueOut.Width = New GridLength(1.0 - ratioOut, GridUnitType.Star)
    End Sub

    ' ==========================================
    ' Thumb ドラッグイベントハンドラ
    ' ==========================================

    Private Sub Thumb_DragStarted(sender As Object, e As DragStartedEventArgs) Handles ThumbIn.DragStarted, ThumbOut.DragStarted
        Dim currentThumb = DirectCast(sender, Thumb)

        ' Thumbを最前面に持ってくる
        Panel.SetZIndex(currentThumb, 10)
        ' Raising the dragged thumb keeps it on top when both thumbs overlap, such as when
        ' StartValue equals EndValue.
        If currentThumb Is ThumbIn Then
            Panel.SetZIndex(ThumbOut, 0)
        Else
            Panel.SetZIndex(ThumbIn, 0)
        End If
    End Sub

    Private Sub ThumbIn_DragDelta(sender As Object, e As DragDeltaEventArgs) Handles ThumbIn.DragDelta
        Dim activeTrackWidth As Double = Me.ActualWidth - 12.0
        ' This guard prevents dividing by a zero or negative track width.
        If activeTrackWidth <= 0 Then Return

        ' ピクセル移動の数値を値に変換
        Dim valueChange As Double = (e.HorizontalChange / activeTrackWidth) * (Maximum - Minimum)

        ' Startの制約: Minimum と End の間に制限
        StartValue = Math.Max(Minimum, Math.Min(EndValue, StartValue + valueChange))
    End Sub

    ''' <summary>
    ''' Clamping between StartValue and Maximum keeps the ordering that UpdateUI checks. Without it,
    ''' UpdateUI would reject the values and leave the thumbs where they were.
    ''' </summary>
    Private Sub ThumbOut_DragDelta(sender As Object, e As DragDeltaEventArgs) Handles ThumbOut.DragDelta
        Dim activeTrackWidth As Double = Me.ActualWidth - 12.0
        ' Example: on a 400 px track with a span of 200, a 10 px horizontal change adds 5 to
        ' EndValue before clamping.
        If activeTrackWidth <= 0 Then Return

        ' ピクセル移動の数値を値に変換
        Dim valueChange As Double = (e.HorizontalChange / activeTrackWidth) * (Maximum - Minimum)

        ' Endの制約: Start と Maximum の間に制限
        EndValue = Math.Max(StartValue, Math.Min(Maximum, EndValue + valueChange))
    End Sub

    ' ==========================================
    ' Handlers for initial setup and resize
    ' ==========================================

    Private Sub AnimRangeSlider_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' ロード時にUIを初期化
        UpdateUI()
    End Sub

    ''' <summary>
    ''' Thumb positions depend on ActualWidth, so a resize must recompute them even though the
    ''' values are unchanged.
    ''' </summary>
    Private Sub AnimRangeSlider_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' サイズ変更時にThumbとGridの列幅を再計算
        UpdateUI()
    End Sub

End Class
End Namespace
