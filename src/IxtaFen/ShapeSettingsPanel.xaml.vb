' Binds one shape clip to a WPF settings panel. SetClip stores the clip and its shape content, and
' UpdateUI copies their values into the sliders, combos, text boxes and color swatches. Each edit
' handler writes the changed value back, to the shape for shape properties and to the clip for
' rotation and position, then raises RenderRequested so the host can redraw. One flag,
' _isInternalChange, is set while code itself moves controls, so the change handlers return early
' and no edit loops back. Right-clicking a color swatch raises EyedropperRequested with a property
' name instead of editing the color here.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows
Imports System.Windows.Media

Namespace IxtaFen
Public Class ShapeSettingsPanel
    Inherits UserControl

    ' --- 描画更新要求イベント ---
    Public Event RenderRequested As EventHandler

    ' イベント定義
    Public Event EyedropperRequested(sender As Object, targetProperty As String)

    ''' <summary>
    ''' The shape being edited. Every edit handler reads or writes it, and it is replaced both by
    ''' SetClip and whenever DataContext changes.
    ''' </summary>
    Private _shapeObject As ShapeObject
    ''' <summary>
    ''' Reentrancy guard: while True, the change handlers return at once and FireRender stays
    ''' silent, so values that code pushes into controls are neither written back nor rendered.
    ''' </summary>
    Private _isInternalChange As Boolean = False
    ''' <summary>
    ''' Clip that holds rotation and position. UpdateUI, the rotation text box and the common slider
    ''' handler do nothing until SetClip has set it.
    ''' </summary>
    Private _targetClip As VisualClip

    Public Sub New()
        InitializeComponent()
        ' DataContextが変わったらUIを同期する
    End Sub

    ' DataContext（ShapeObject自身）が渡されることを想定
    Private Sub UserControl_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' A DataContext that is not a ShapeObject leaves the field Nothing, which makes the
        ' guarded handlers return.
        _shapeObject = TryCast(e.NewValue, ShapeObject)
        ' Before SetClip has run, _targetClip is still Nothing, so this call returns without
        ' touching the controls.
        UpdateUI()
    End Sub


    ' --- UIの更新 ---
    ' ShapeObjectのプロパティをUIコントロールに反映
    Public Sub UpdateUI()
        ' Both objects are required, since rotation and position come from the clip and everything
        ' else comes from the shape.
        If Me._shapeObject Is Nothing OrElse Me._targetClip Is Nothing Then Return

        ' Every slider, combo and check box assigned below raises its change event, and the flag
        ' makes those handlers return.
        Me._isInternalChange = True

        ' The combo's item order must match the ShapeType values, because the index and the enum
        ' are cast into each other here and in CmbShapeType_SelectionChanged.
        Me.CmbShapeType.SelectedIndex = CInt(_shapeObject.ShapeType)

        Me.RectFillColor.Fill = New SolidColorBrush(Me._shapeObject.FillColor)
        Me.SldFillOpacity.Value = Me._shapeObject.FillOpacity

        Me.RectBorderColor.Fill = New SolidColorBrush(Me._shapeObject.BorderColor)
        Me.SldThickness.Value = Me._shapeObject.BorderThickness

        ' 回転
        Me.SldRotation.Value = Me._targetClip.Rotation
        Me.TxtRotation.Text = Me._targetClip.Rotation.ToString("F0")

        ' 表示位置とサイズ
        Me.SldX.Value = Me._targetClip.Position.X
        Me.SldY.Value = Me._targetClip.Position.Y
        Me.SldWidth.Value = Me._shapeObject.Width
        Me.SldHeight.Value = Me._shapeObject.Height

        ' A LineJoin other than these three leaves the combo on its previous selection.
        Select Case Me._shapeObject.LineJoin
            Case PenLineJoin.Miter
                Me.CmbLineJoin.SelectedIndex = 0
            Case PenLineJoin.Round
                Me.CmbLineJoin.SelectedIndex = 1
            Case PenLineJoin.Bevel
                Me.CmbLineJoin.SelectedIndex = 2
        End Select

        Me.SldOption1.Value = Me._shapeObject.OptionValue1
        Me.SldOption2.Value = Me._shapeObject.OptionValue2
        Me.SldOption3.Value = Me._shapeObject.OptionValue3

        Me.ChkSyncSize.IsChecked = Me._shapeObject.IsSizeSynced

        ' チェックボックスの状態によってX/Y欄の表示を切り替える
        Dim widthVisibility = If(Me._shapeObject.IsSizeSynced, Visibility.Hidden, Visibility.Visible)
        Me.SldWidth.Visibility = widthVisibility
        Me.SldWidth.IsEnabled = Not Me._shapeObject.IsSizeSynced
        Me.TxtWidth.IsEnabled = Not Me._shapeObject.IsSizeSynced

        ' This runs after the values above are set. Any slider value that WPF clamps to a new
        ' Minimum or Maximum raises ValueChanged while the flag is still set, so the clamped value
        ' is not written back to the shape.
        Me.UpdateOptionVisibility()

        Me.UpdateLeftTopDisplay()

        ' Cleared last. SetClip also sets and clears the flag around its own call to this method.
        Me._isInternalChange = False
    End Sub

    ' --- 回転の数値入力（Enterキー・フォーカス喪失でロジック反映） ---
    Private Sub TxtRotation_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtRotation.KeyDown
        ' Enter applies the text and then drops keyboard focus. The LostFocus that may follow
        ' applies the same, already rounded, value again without changing it.
        If e.Key = Key.Enter Then
            ApplyNumericRotation()
            e.Handled = True
            Keyboard.ClearFocus()
        End If
    End Sub

    Private Sub TxtRotation_LostFocus(sender As Object, e As RoutedEventArgs) Handles TxtRotation.LostFocus
        ApplyNumericRotation()
    End Sub

    ''' <summary>
    ''' Parses the typed angle, rounds it to a whole degree and stores it on both the clip and the
    ''' shape. For example, "12.6" becomes 13 in both, and the text is rewritten as "13". Text that
    ''' does not parse as a double under the current culture is replaced with the clip's current
    ''' rotation, so nothing changes.
    ''' </summary>
    Private Sub ApplyNumericRotation()
        If Me._isInternalChange OrElse Me._targetClip Is Nothing Then Return

        Dim value As Double
        If Double.TryParse(Me.TxtRotation.Text, value) Then
            ' Set so that moving SldRotation below does not reenter CommonSlider_ValueChanged.
            Me._isInternalChange = True

            Dim roundedValue = Math.Round(value)
            Me._targetClip.Rotation = roundedValue
            Me._shapeObject.Rotation = roundedValue

            Me.SldRotation.Value = roundedValue
            Me.TxtRotation.Text = roundedValue.ToString("F0")

            ' Cleared before FireRender, which stays silent while the flag is set.
            Me._isInternalChange = False
            FireRender()
        Else
            Me.TxtRotation.Text = Me._targetClip.Rotation.ToString("F0")
        End If
    End Sub

    ' --- プロパティ変更 ---
    ' UIの変更をShapeObjectに反映
    Private Sub CommonSlider_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SldFillOpacity.ValueChanged, SldThickness.ValueChanged, SldRotation.ValueChanged, SldX.ValueChanged, SldY.ValueChanged
        ' Any of the five sliders sends all five values back, not only the one that moved: fill
        ' opacity and thickness go to the shape, rotation goes to both the clip and the shape, and
        ' X and Y go to the clip position.
        If Me._isInternalChange OrElse Me._targetClip Is Nothing Then Return

        Me._shapeObject.FillOpacity = Me.SldFillOpacity.Value
        Me._shapeObject.BorderThickness = Me.SldThickness.Value

        ' 角度
        Dim roundedValue = Math.Round(Me.SldRotation.Value)
        ' Math.Round rounds halves to even, so a slider at 44.5 stores 44 and one at 45.5 stores
        ' 46.
        Me._targetClip.Rotation = roundedValue
        Me._shapeObject.Rotation = roundedValue

        ' 座標
        Me._targetClip.Position = New Point(Me.SldX.Value, Me.SldY.Value)

        ' The X and Y text is refreshed from the sliders, not from the clip.
        Me.UpdateLeftTopDisplay()

        FireRender()
    End Sub

    Private Sub SldHeight_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SldHeight.ValueChanged
        If Me._isInternalChange OrElse Me._shapeObject Is Nothing Then Return

        Me._shapeObject.Height = Me.SldHeight.Value
        ' With sync on, width follows height. The width slider is moved under the flag so that
        ' SldWidth_ValueChanged does not run, and the shape's width is set directly.
        If Me.ChkSyncSize.IsChecked = True Then
            Me._isInternalChange = True

            Me.SldWidth.Value = Me.SldHeight.Value
            Me._shapeObject.Width = Me.SldHeight.Value

            Me._isInternalChange = False
        End If

        Me.UpdateLeftTopDisplay()

        FireRender()
    End Sub

    Private Sub SldWidth_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SldWidth.ValueChanged
        If Me._isInternalChange OrElse Me._shapeObject Is Nothing Then Return

        ' Width never pushes to height, even with sync on, because the width slider is disabled
        ' while synced.
        Me._shapeObject.Width = Me.SldWidth.Value

        Me.UpdateLeftTopDisplay()

        FireRender()
    End Sub

    ''' <summary>
    ''' Shows X and Y rounded to whole numbers, for example 959.6 as "960".
    ''' </summary>
    Private Sub UpdateLeftTopDisplay()
        Me.TxtX.Text = Me.SldX.Value.ToString("F0")
        Me.TxtY.Text = Me.SldY.Value.ToString("F0")
    End Sub

    ' ヘルパー: 画面更新イベントを発火
    Private Sub FireRender()
        ' Every edit path ends here, so renders requested during code-driven updates are dropped.
        If Not Me._isInternalChange Then RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Resets labels and ranges to defaults and hides both option rows, then adjusts them per type.
    ''' Types with no Case, such as the triangle and the circle, show no option row.
    ''' </summary>
    Private Sub UpdateOptionVisibility()
        ' Size-based ranges use the shape's width and height at the moment this runs. They are
        ' recomputed only from UpdateUI or a shape type change, not when the size sliders move.
        If Me._shapeObject Is Nothing Then Return

        ' 一旦すべてのオプションを隠すかリセット
        ' 必要に応じて各タイプ設定時に表示する
        Me.LblFillColor.Visibility = Visibility.Visible
        Me.RectFillColor.Visibility = Visibility.Visible
        Me.LblLineJoin.Visibility = Visibility.Visible
        Me.CmbLineJoin.Visibility = Visibility.Visible
        Me.LblOption3.Visibility = Visibility.Collapsed
        Me.SldOption3.Visibility = Visibility.Collapsed
        Me.TxtOption3.Visibility = Visibility.Collapsed
        Me.GridOption1.Visibility = Visibility.Collapsed
        Me.GridOption2.Visibility = Visibility.Collapsed

        ' 基本パラメータの設定
        Me.LblOption1.Text = "オプション1"
        Me.SldOption1.Minimum = 0
        Me.SldOption1.Maximum = 500
        Me.LblOption2.Text = "オプション2"
        Me.SldOption2.Minimum = 0.0
        Me.SldOption2.Maximum = 500.0
        ' The rotation label and range are restored on every call because the concentrated-lines
        ' case repurposes the rotation slider.
        Me.LblRotation.Text = "角度"
        Me.SldRotation.Minimum = 0
        Me.SldRotation.Maximum = 360

        ' オプションの上限値設定
        Dim w = Me._shapeObject.Width
        Dim h = Me._shapeObject.Height
        ' For example, w=300 and h=200 give minSize 200. The rectangle and ring sliders then top
        ' out at 100, and the cross slider at 200.
        Dim minSize = Math.Min(w, h)

        ' 図形種別に応じて表示とラベルを切り替え
        Select Case Me._shapeObject.ShapeType
            Case ShapeType.Rectangle
                Me.GridOption1.Visibility = Visibility.Visible
                Me.LblOption1.Text = "角丸"
                Me.SldOption1.Minimum = 0.0
                Me.SldOption1.Maximum = minSize / 2
            Case ShapeType.Arrow
                Me.GridOption1.Visibility = Visibility.Visible
                Me.LblOption1.Text = "先端"
                Me.SldOption1.Minimum = 0.0
                ' The arrow's first option is capped by the width and its second option by the
                ' height.
                Me.SldOption1.Maximum = w
                Me.GridOption2.Visibility = Visibility.Visible
                Me.LblOption2.Text = "太さ"
                Me.SldOption2.Minimum = 0.0
                Me.SldOption2.Maximum = h
            Case ShapeType.SpeechBubble
                Me.GridOption1.Visibility = Visibility.Visible
                Me.LblOption1.Text = "位置"
                Me.SldOption1.Minimum = 0.0
                Me.SldOption1.Maximum = 360
                Me.GridOption2.Visibility = Visibility.Visible
                Me.LblOption2.Text = "角度"
                Me.SldOption2.Minimum = -22
                Me.SldOption2.Maximum = 22
            Case ShapeType.Star
                Me.GridOption1.Visibility = Visibility.Visible
                Me.LblOption1.Text = "頂点数"
                Me.SldOption1.Minimum = 3
                Me.SldOption1.Maximum = 30
                Me.GridOption2.Visibility = Visibility.Visible
                Me.LblOption2.Text = "太さ"
                Me.SldOption2.Minimum = 0.0
                Me.SldOption2.Maximum = 100
            Case ShapeType.Ring
                Me.GridOption1.Visibility = Visibility.Visible
                Me.LblOption1.Text = "太さ"
                Me.SldOption1.Minimum = 0.0
                Me.SldOption1.Maximum = minSize / 2
            Case ShapeType.Cross
                Me.GridOption1.Visibility = Visibility.Visible
                Me.LblOption1.Text = "太さ"
                Me.SldOption1.Minimum = 0.0
                Me.SldOption1.Maximum = minSize
            Case ShapeType.ConcentratedLines
                ' This type hides the fill swatch but keeps its space, and it collapses the line
                ' join row. It also shows the third option row and reuses the rotation slider with
                ' its own label and a 0 to 1000 range.
                Me.LblFillColor.Visibility = Visibility.Hidden
                Me.RectFillColor.Visibility = Visibility.Hidden
                Me.LblLineJoin.Visibility = Visibility.Collapsed
                Me.CmbLineJoin.Visibility = Visibility.Collapsed

                Me.GridOption1.Visibility = Visibility.Visible
                Me.LblOption1.Text = "中心 X"
                Me.SldOption1.Minimum = -1000
                Me.SldOption1.Maximum = 1000
                Me.GridOption2.Visibility = Visibility.Visible
                Me.LblOption2.Text = "中心 Y"
                Me.SldOption2.Minimum = -1000
                Me.SldOption2.Maximum = 1000

                Me.LblOption3.Visibility = Visibility.Visible
                Me.SldOption3.Visibility = Visibility.Visible
                Me.TxtOption3.Visibility = Visibility.Visible
                Me.SldOption3.Minimum = 0.0
                Me.SldOption3.Maximum = 1000

                Me.LblRotation.Text = "線の密度"
                Me.SldRotation.Minimum = 0
                Me.SldRotation.Maximum = 1000
        End Select
    End Sub

    Private Sub CmbShapeType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CmbShapeType.SelectionChanged
        If Me._isInternalChange OrElse Me._shapeObject Is Nothing Then Return

        Me._shapeObject.ShapeType = CType(CmbShapeType.SelectedIndex, ShapeType)

        ' The new type changes which option rows and ranges apply, so this must run before the
        ' render.
        UpdateOptionVisibility()

        FireRender()
    End Sub

    Private Sub RectColor_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles RectFillColor.MouseLeftButtonDown, RectBorderColor.MouseLeftButtonDown
        If Me._isInternalChange OrElse Me._shapeObject Is Nothing Then Return

        ' Fill and border are told apart by the element's Name, so renaming RectFillColor in the
        ' markup would send every pick to the border color.
        Dim rect = DirectCast(sender, System.Windows.Shapes.Rectangle)
        Dim isFill = rect.Name = "RectFillColor"

        ' The Windows Forms color dialog works in System.Drawing.Color, so colors are converted
        ' channel by channel in both directions.
        Using cd As New System.Windows.Forms.ColorDialog()

            ' 現在の色をダイアログにセット
            Dim currentBrush = TryCast(rect.Fill, SolidColorBrush)
            If currentBrush IsNot Nothing Then
                cd.Color = System.Drawing.Color.FromArgb(currentBrush.Color.A, currentBrush.Color.R, currentBrush.Color.G, currentBrush.Color.B)
            End If

            If cd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Dim newColor = Color.FromArgb(cd.Color.A, cd.Color.R, cd.Color.G, cd.Color.B)
                Dim newBrush = New SolidColorBrush(newColor)
                newBrush.Freeze()

                ' The swatch is updated directly because UpdateUI is not called after a pick.
                rect.Fill = newBrush

                If isFill Then
                    Me._shapeObject.FillColor = newColor
                Else
                    Me._shapeObject.BorderColor = newColor
                End If

                FireRender()
            End If
        End Using
    End Sub

    Private Sub CmbLineJoin_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CmbLineJoin.SelectionChanged
        If Me._isInternalChange OrElse Me._shapeObject Is Nothing Then Return

        ' The indices follow the same order as in UpdateUI, and any other index leaves LineJoin
        ' unchanged.
        Select Case Me.CmbLineJoin.SelectedIndex
            Case 0 : Me._shapeObject.LineJoin = PenLineJoin.Miter
            Case 1 : Me._shapeObject.LineJoin = PenLineJoin.Round
            Case 2 : Me._shapeObject.LineJoin = PenLineJoin.Bevel
        End Select

        FireRender()
    End Sub

    Private Sub SldOption_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SldOption1.ValueChanged, SldOption2.ValueChanged, SldOption3.ValueChanged
        If Me._isInternalChange OrElse Me._shapeObject Is Nothing Then Return

        ' The sender picks the shape property, and anything other than the first two sliders is
        ' treated as the third.
        If sender Is Me.SldOption1 Then
            Me._shapeObject.OptionValue1 = Me.SldOption1.Value
        ElseIf sender Is Me.SldOption2 Then
            Me._shapeObject.OptionValue2 = Me.SldOption2.Value
        Else
            Me._shapeObject.OptionValue3 = Me.SldOption3.Value
        End If

        FireRender()
    End Sub

    Private Sub ChkSyncSize_Checked(sender As Object, e As RoutedEventArgs) Handles ChkSyncSize.Checked
        ' UpdateUI sets IsChecked under the flag, so this runs only for a user click. UpdateUI
        ' applies the matching width visibility itself.
        If Me._isInternalChange OrElse Me._shapeObject Is Nothing Then Return

        Me._shapeObject.IsSizeSynced = True

        ' Widthスライダーを隠し、Heightの値をWidthにも適用する
        Me.SldWidth.Visibility = Visibility.Collapsed
        Me.SldWidth.IsEnabled = False
        Me.TxtWidth.IsEnabled = False

        ' The width slider is moved under the flag so that SldWidth_ValueChanged does not write
        ' the width a second time. For example, a height of 200 makes both the slider and the
        ' shape width 200.
        Me._isInternalChange = True
        Me.SldWidth.Value = Me.SldHeight.Value
        Me._shapeObject.Width = Me._shapeObject.Height
        Me._isInternalChange = False

        FireRender()
    End Sub

    Private Sub ChkSyncSize_Unchecked(sender As Object, e As RoutedEventArgs) Handles ChkSyncSize.Unchecked
        If Me._isInternalChange OrElse Me._shapeObject Is Nothing Then Return

        ' Width keeps the value it had while synced, and no render is raised because the shape's
        ' size does not change here.
        Me._shapeObject.IsSizeSynced = False

        ' Widthスライダーを再表示する
        Me.SldWidth.Visibility = Visibility.Visible
        Me.SldWidth.IsEnabled = True
        Me.TxtWidth.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Wired from the X label in the XAML. A Ctrl+click sets 960, the canvas centre, and the slider
    ''' handler then updates the clip and renders.
    ''' </summary>
    Private Sub X_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If Keyboard.Modifiers.HasFlag(ModifierKeys.Control) Then
            Me.SldX.Value = 960
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Ctrl+click sets 540, the canvas centre.
    ''' </summary>
    Private Sub Y_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' As with X, setting the slider goes through CommonSlider_ValueChanged. This method has no
        ' Handles clause.
        If Keyboard.Modifiers.HasFlag(ModifierKeys.Control) Then
            Me.SldY.Value = 540
            e.Handled = True
        End If
    End Sub

    Private Sub Rotate_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' The reset to 0 goes through SldRotation's change handler, which stores it on both clip
        ' and shape. For concentrated lines this slider carries the relabelled value, which is
        ' reset to 0 the same way.
        If Keyboard.Modifiers.HasFlag(ModifierKeys.Control) Then
            Me.SldRotation.Value = 0
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Takes a ShapeClip, stores it in the VisualClip field and edits its Content. Setting
    ''' DataContext raises DataContextChanged, which reassigns the same shape and runs UpdateUI, and
    ''' UpdateUI is then called again here.
    ''' </summary>
    Public Sub SetClip(clip As ShapeClip)
        ' UpdateUI clears the flag at its end, so this outer setting covers only the assignments
        ' before that call.
        Me._isInternalChange = True
        Me._targetClip = clip
        Me._shapeObject = clip.Content
        Me.DataContext = Me._shapeObject

        UpdateUI()

        Me._isInternalChange = False
    End Sub

    ' --- 色変更エリア 右クリック ---
    Private Sub RectColor_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' There is no null guard here, so the event is raised even before SetClip has run.
        Dim rect = DirectCast(sender, System.Windows.Shapes.Rectangle)
        Dim isFill = (rect.Name = "RectFillColor")

        ' The property is passed as a string, so receivers must match "FillColor" and
        ' "BorderColor" exactly.
        Dim prop = If(isFill, "FillColor", "BorderColor")

        ' イベントを発火
        RaiseEvent EyedropperRequested(Me, prop)

        e.Handled = True
    End Sub

End Class
End Namespace
