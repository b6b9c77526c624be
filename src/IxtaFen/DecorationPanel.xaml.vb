' Edits the five decoration layers and the shadow of one TextObject. SetTextObject or a
' DataContext change loads the object, and UpdateUI copies its values into the combo boxes, color
' swatches and sliders. The handlers write user edits back to the object, and each accepted edit
' goes through FireRender, which marks the object for relayout and raises RenderRequested so the
' host redraws. _isInternalChange makes the combo and slider handlers ignore the value changes
' that loading causes, so loading does not come back as edits.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Namespace IxtaFen
Partial Public Class DecorationPanel
    Inherits UserControl

    ' --- イベント ---
    ' 枠や影が変更されたときに MainWindow に通知する
    Public Event RenderRequested As EventHandler

    ' --- 内部データ ---
    Private _textObject As TextObject ' 現在選択中のテキストオブジェクト
    ''' <summary>
    ''' Only SetTextObject sets this. The combo and slider handlers return early while it is True,
    ''' but the color click handlers do not check it.
    ''' </summary>
    Private _isInternalChange As Boolean = False ' プログラムがUIを操作中かどうかのフラグ

    Public Sub New()
        InitializeComponent()
    End Sub

    ' --- 初期化 ---
    Private Sub UserControl_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' ここで安全にキャストを試み、結果をメンバー変数に保存する
        _textObject = TryCast(e.NewValue, TextObject)
        ' This also runs when the new value is not a TextObject. UpdateUI then does nothing and
        ' the controls keep their old values.
        UpdateUI()
    End Sub

    ' UIにデータを反映する処理
    Private Sub UpdateUI()
        ' Control suffix n maps to Decorations(n - 1), which is the same mapping
        ' GetIndexFromControlName recovers in the handlers.
        If _textObject IsNot Nothing Then
            ' スライド枠
            SetLayerUI(0, CmbType1, RectColor1, SldSize1)
            SetLayerUI(1, CmbType2, RectColor2, SldSize2)
            SetLayerUI(2, CmbType3, RectColor3, SldSize3)
            SetLayerUI(3, CmbType4, RectColor4, SldSize4)
            SetLayerUI(4, CmbType5, RectColor5, SldSize5)

            ' 影
            CmbTypeShadow.SelectedIndex = If(_textObject.IsShadowEnabled, 1, 0)
            ' Combo index 0 means shadow off and 1 means on, matching
            ' CmbTypeShadow_SelectionChanged.
            RectColorShadow.Fill = New SolidColorBrush(_textObject.ShadowColor)
            SldSizeShadow.Value = _textObject.ShadowSize
            SldBlurShadow.Value = _textObject.ShadowBlur
            SldAngleShadow.Value = _textObject.ShadowAngle
        End If
    End Sub


    ' UI反映用ヘルパー
    Private Sub SetLayerUI(index As Integer, cmb As ComboBox, rect As Rectangle, slider As Slider)
        ' Layers past the list end are skipped. With three decorations, rows 4 and 5 keep whatever
        ' they showed before.
        If index < _textObject.Decorations.Count Then
            Dim layer = _textObject.Decorations(index)
            ' The combo index is the enum's integer value, and CmbType_SelectionChanged casts it
            ' back the same way, so the combo item order must follow DecorationType.
            cmb.SelectedIndex = CInt(layer.Type)
            rect.Fill = New SolidColorBrush(layer.Color)
            slider.Value = layer.Size
        End If
    End Sub

    ' 再描画イベント発火
    Private Sub FireRender()
        ' 枠の太さは配置の基準枠に入るので、配置を計算し直させる
        _textObject.NeedsLayout = True
        ' Listeners run synchronously, before the handler that called this returns.
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    ' --- イベントハンドラ (枠) ---
    Private Sub CmbType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CmbType1.SelectionChanged, CmbType2.SelectionChanged, CmbType3.SelectionChanged, CmbType4.SelectionChanged, CmbType5.SelectionChanged
        If _isInternalChange OrElse _textObject Is Nothing Then Return
        Dim cmb = CType(sender, ComboBox)
        Dim index = GetIndexFromControlName(cmb.Name)
        If index >= 0 AndAlso index < _textObject.Decorations.Count Then
            ' The row is found from the control name, so one handler serves all five combos.
            _textObject.Decorations(index).Type = CType(cmb.SelectedIndex, DecorationType)
            FireRender()
        End If
    End Sub

    Private Sub SldSize_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SldSize1.ValueChanged, SldSize2.ValueChanged, SldSize3.ValueChanged, SldSize4.ValueChanged, SldSize5.ValueChanged
        If _isInternalChange OrElse _textObject Is Nothing Then Return
        Dim slider = CType(sender, Slider)
        Dim index = GetIndexFromControlName(slider.Name)
        If index >= 0 AndAlso index < _textObject.Decorations.Count Then
            _textObject.Decorations(index).Size = slider.Value
            FireRender()
        End If
    End Sub

    ''' <summary>
    ''' Opens a WinForms ColorDialog seeded with the swatch color, converting channel by channel
    ''' between WPF and System.Drawing colors.
    ''' </summary>
    Private Sub RectColor_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles RectColor1.MouseLeftButtonDown, RectColor2.MouseLeftButtonDown, RectColor3.MouseLeftButtonDown, RectColor4.MouseLeftButtonDown, RectColor5.MouseLeftButtonDown
        If _textObject Is Nothing Then Return
        Dim rect = CType(sender, Rectangle)
        Dim index = GetIndexFromControlName(rect.Name)

        If index >= 0 AndAlso index < _textObject.Decorations.Count Then
            Using cd As New System.Windows.Forms.ColorDialog()
                ' 現在色をセット
                Dim curColor As Color = CType(rect.Fill, SolidColorBrush).Color
                ' This assumes Fill is a SolidColorBrush, which is what SetLayerUI assigns.
                cd.Color = System.Drawing.Color.FromArgb(curColor.A, curColor.R, curColor.G, curColor.B)

                If cd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    Dim newColor = System.Windows.Media.Color.FromArgb(cd.Color.A, cd.Color.R, cd.Color.G, cd.Color.B)
                    _textObject.Decorations(index).Color = newColor
                    ' The swatch is repainted here because UpdateUI is not run again after an
                    ' edit.
                    rect.Fill = New SolidColorBrush(newColor)
                    FireRender()
                End If
            End Using
        End If
    End Sub

    ' --- イベントハンドラ (影) ---
    Private Sub CmbTypeShadow_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CmbTypeShadow.SelectionChanged
        If _isInternalChange OrElse _textObject Is Nothing Then Return
        _textObject.IsShadowEnabled = (CmbTypeShadow.SelectedIndex = 1)
        FireRender()
    End Sub

    Private Sub RectColorShadow_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles RectColorShadow.MouseLeftButtonDown
        If _textObject Is Nothing Then Return
        Using cd As New System.Windows.Forms.ColorDialog()
            ' The shadow dialog is seeded from the model, while the layer dialogs read the swatch.
            Dim curColor = _textObject.ShadowColor
            cd.Color = System.Drawing.Color.FromArgb(curColor.A, curColor.R, curColor.G, curColor.B)

            If cd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Dim newColor = System.Windows.Media.Color.FromArgb(cd.Color.A, cd.Color.R, cd.Color.G, cd.Color.B)
                _textObject.ShadowColor = newColor
                RectColorShadow.Fill = New SolidColorBrush(newColor)
                FireRender()
            End If
        End Using
    End Sub

    Private Sub SldSizeShadow_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SldSizeShadow.ValueChanged
        If _isInternalChange OrElse _textObject Is Nothing Then Return
        ' e.NewValue is the slider's new value, written to the model unchanged.
        _textObject.ShadowSize = e.NewValue
        FireRender()
    End Sub

    Private Sub SldBlurShadow_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SldBlurShadow.ValueChanged
        If _isInternalChange OrElse _textObject Is Nothing Then Return
        _textObject.ShadowBlur = e.NewValue
        FireRender()
    End Sub

    Private Sub SldAngleShadow_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SldAngleShadow.ValueChanged
        If _isInternalChange OrElse _textObject Is Nothing Then Return
        _textObject.ShadowAngle = e.NewValue
        FireRender()
    End Sub

    ' --- 公開メソッド ---
    Public Sub SetTextObject(newObj As TextObject)
        ' The flag is raised before the DataContext assignment. DataContextChanged then runs its
        ' UpdateUI with the handlers suppressed as well.
        _isInternalChange = True
        Me.DataContext = newObj
        ' If newObj is already the DataContext, DataContextChanged does not fire, so this direct
        ' call is what refreshes the controls.
        UpdateUI() ' DataContextChanged を待たずに直接UI更新を呼ぶ
        _isInternalChange = False
    End Sub

    ''' <summary>
    ''' Reads only the last character of the name. "SldSize3" gives "3" and so index 2.
    ''' "SldSizeShadow" fails to parse and gives -1, and a trailing "0" gives -1, which the callers
    ''' reject.
    ''' </summary>
    Private Function GetIndexFromControlName(name As String) As Integer
        If String.IsNullOrEmpty(name) Then Return -1
        Dim lastChar = name.Substring(name.Length - 1)
        Dim index As Integer
        If Integer.TryParse(lastChar, index) Then
            Return index - 1
        End If
        Return -1
    End Function

End Class
End Namespace
