' Binds a set of sliders, four radio buttons and two tab borders to the deform properties of one
' VisualClip. SetClip stores the clip, and UpdateUI copies its values into the controls while a
' flag keeps the change handlers quiet, so loading a clip neither writes back nor requests a
' redraw. User edits flow the other way: the slider and radio handlers, wired in the constructor,
' pick the clip property by control name, write it, then raise RenderRequested so the host
' redraws. Tab clicks switch DeformEditMode, re-sync the UI to show the matching grid, and request
' a redraw.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Namespace IxtaFen
Public Class Deform3DSettingsPanel
    ' パラメータが変わったとき、Editor にプレビューの再描画を通知する
    Public Event RenderRequested As EventHandler

    ' 関連付けられたデータソース
    Private _targetClip As VisualClip

    ' UI の初期化中にイベントが誤って発火しないためのフラグ
    Private _isInternalChange As Boolean = False

    Public Sub New()
        InitializeComponent()
        ' Handlers are attached in code after InitializeComponent because the controls exist only
        ' once it has run; until SetClip supplies a clip, every handler returns early.
        RegisterSliderEvents()
    End Sub

    ''' <summary>
    ''' Sets the associated clip and refreshes the UI.
    ''' </summary>
    Public Sub SetClip(clip As VisualClip)
        _targetClip = clip
        UpdateUI()
    End Sub

    ''' <summary>
    ''' Copies the clip's values into the UI controls without raising events.
    ''' </summary>
    Public Sub UpdateUI()
        ' With no clip, nothing is touched and the controls keep whatever values they showed
        ' before.
        If _targetClip Is Nothing Then Return

        ' Setting Slider.Value raises ValueChanged and setting IsChecked raises Checked at once,
        ' so the flag must be on before the first assignment or each one would write back into the
        ' clip and raise RenderRequested.
        _isInternalChange = True

        ' 1. 3D パラメータの同期
        sldRotX.Value = _targetClip.RotX
        sldRotY.Value = _targetClip.RotY
        sldRotZ.Value = _targetClip.Rotation
        sldScale.Value = _targetClip.DeformScale

        ' オイラー順序 RadioButton
        Select Case _targetClip.EulerOrder
            ' EulerOrder codes 0 to 3 map to the four buttons; any other value leaves the current
            ' selection as it was.
            Case 0 : rbZYX.IsChecked = True
            Case 1 : rbZXY.IsChecked = True
            Case 2 : rbYXZ.IsChecked = True
            Case 3 : rbXYZ.IsChecked = True
        End Select

        ' 位置の同期 (通常の動画とテキストを区別)
        If TypeOf _targetClip Is TextClip Then
            ' For a text clip the sliders show Content.AdjustPosition instead of Position; the
            ' slider handler writes both, so they match after an edit.
            Dim tc = DirectCast(_targetClip, TextClip)
            sldPosX.Value = tc.Content.AdjustPosition.X
            sldPosY.Value = tc.Content.AdjustPosition.Y
        Else
            ' 通常の動画
            sldPosX.Value = _targetClip.Position.X
            sldPosY.Value = _targetClip.Position.Y
        End If

        ' 2. 手動四隅補正の同期
        sldTLX.Value = _targetClip.PointTL.X : sldTLY.Value = _targetClip.PointTL.Y
        sldTRX.Value = _targetClip.PointTR.X : sldTRY.Value = _targetClip.PointTR.Y
        sldBLX.Value = _targetClip.PointBL.X : sldBLY.Value = _targetClip.PointBL.Y
        sldBRX.Value = _targetClip.PointBR.X : sldBRY.Value = _targetClip.PointBR.Y

        ' 3. 手動微調整の同期
        sldManualOffsetX.Value = _targetClip.ManualOffsetX
        sldManualOffsetY.Value = _targetClip.ManualOffsetY
        sldManualScale.Value = _targetClip.ManualScale

        ' 4. モード切替パネルの同期
        If _targetClip.DeformEditMode = 0 Then
            Grid3D.Visibility = Visibility.Visible
            GridManual.Visibility = Visibility.Collapsed
            ' The active tab gets the lighter gray (64,64,64) and the inactive one the darker gray
            ' (16,16,16).
            BtnTab3D.Background = New SolidColorBrush(Color.FromRgb(64, 64, 64))
            BtnTabManual.Background = New SolidColorBrush(Color.FromRgb(16, 16, 16))
        Else
            Grid3D.Visibility = Visibility.Collapsed
            GridManual.Visibility = Visibility.Visible
            BtnTab3D.Background = New SolidColorBrush(Color.FromRgb(16, 16, 16))
            BtnTabManual.Background = New SolidColorBrush(Color.FromRgb(64, 64, 64))
        End If

        ' Nothing wraps the assignments above in Try/Finally, so an exception there leaves the
        ' flag set and every handler returns early.
        _isInternalChange = False
    End Sub

    ' ==========================================
    ' イベント処理 (共通)
    ' ==========================================

    Private Sub OnSliderValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        If _isInternalChange OrElse _targetClip Is Nothing Then Return

        ' Routing is by the control's Name string, which must equal the XAML name; a slider not
        ' listed below changes nothing but still raises RenderRequested.
        Dim slider = DirectCast(sender, Slider)

        ' コントロール名で振り分けて代入
        Select Case slider.Name
            ' 3D パラメータ
            Case "sldRotX" : _targetClip.RotX = slider.Value
            Case "sldRotY" : _targetClip.RotY = slider.Value
            Case "sldRotZ" : _targetClip.Rotation = slider.Value
            Case "sldScale" : _targetClip.DeformScale = slider.Value

            ' 位置 (テキストの Clip にも対応)
            Case "sldPosX"
                ' Point is a structure, so one axis is changed by building a new Point that keeps
                ' the other, e.g. slider 120 with Y 40 gives (120, 40).
                _targetClip.Position = New Point(slider.Value, _targetClip.Position.Y)
                If TypeOf _targetClip Is TextClip Then DirectCast(_targetClip, TextClip).Content.AdjustPosition = _targetClip.Position
            Case "sldPosY"
                _targetClip.Position = New Point(_targetClip.Position.X, slider.Value)
                If TypeOf _targetClip Is TextClip Then DirectCast(_targetClip, TextClip).Content.AdjustPosition = _targetClip.Position

            ' 手動四隅補正
            Case "sldTLX" : _targetClip.PointTL = New Point(slider.Value, _targetClip.PointTL.Y)
            Case "sldTLY" : _targetClip.PointTL = New Point(_targetClip.PointTL.X, slider.Value)
            Case "sldTRX" : _targetClip.PointTR = New Point(slider.Value, _targetClip.PointTR.Y)
            Case "sldTRY" : _targetClip.PointTR = New Point(_targetClip.PointTR.X, slider.Value)
            Case "sldBLX" : _targetClip.PointBL = New Point(slider.Value, _targetClip.PointBL.Y)
            Case "sldBLY" : _targetClip.PointBL = New Point(_targetClip.PointBL.X, slider.Value)
            Case "sldBRX" : _targetClip.PointBR = New Point(slider.Value, _targetClip.PointBR.Y)
            Case "sldBRY" : _targetClip.PointBR = New Point(_targetClip.PointBR.X, slider.Value)

            ' 手動微調整
            Case "sldManualOffsetX" : _targetClip.ManualOffsetX = slider.Value
            Case "sldManualOffsetY" : _targetClip.ManualOffsetY = slider.Value
            Case "sldManualScale" : _targetClip.ManualScale = slider.Value
        End Select

        ' 親に画面の再描画を通知
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    Private Sub OnEulerOrderChanged(sender As Object, e As RoutedEventArgs)
        If _isInternalChange OrElse _targetClip Is Nothing Then Return
        Dim rb = DirectCast(sender, RadioButton)
        ' Checked fires only when a button becomes checked, and this guard also drops any call
        ' where the button is not checked.
        If Not rb.IsChecked Then Return
        ' These names map to the same 0 to 3 codes that UpdateUI reads back.
        Select Case rb.Name
            Case "rbZYX" : _targetClip.EulerOrder = 0
            Case "rbZXY" : _targetClip.EulerOrder = 1
            Case "rbYXZ" : _targetClip.EulerOrder = 2
            Case "rbXYZ" : _targetClip.EulerOrder = 3
        End Select
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    ' モード切替タブ
    Private Sub Tab_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim borderSender = TryCast(sender, Border)
        If borderSender IsNot Nothing AndAlso _targetClip IsNot Nothing Then
            ' Any Border other than BtnTab3D selects mode 1, the manual grid.
            If borderSender.Name = "BtnTab3D" Then
                _targetClip.DeformEditMode = 0
            Else
                _targetClip.DeformEditMode = 1
            End If
            ' UpdateUI swaps grid visibility and tab colours; it also re-sets every control under
            ' the flag, so no slider handler fires here.
            UpdateUI()
            RaiseEvent RenderRequested(Me, EventArgs.Empty)
        End If
    End Sub

    Private Sub RegisterSliderEvents()
        ' 含まれるすべての Slider にループでハンドラを付ける (AddHandler を長々と並べないため)
        Dim allSliders = {sldRotX, sldRotY, sldRotZ, sldPosX, sldPosY, sldScale, sldTLX, sldTLY, sldTRX, sldTRY, sldBLX, sldBLY, sldBRX, sldBRY, sldManualOffsetX, sldManualOffsetY, sldManualScale}
        ' Only sliders in this array ever write to the clip.
        For Each s In allSliders
            AddHandler s.ValueChanged, AddressOf OnSliderValueChanged
        Next

        Dim allRadios = {rbZYX, rbZXY, rbYXZ, rbXYZ}
        For Each rb In allRadios
            ' Only Checked is handled, so unchecking a button never changes EulerOrder.
            AddHandler rb.Checked, AddressOf OnEulerOrderChanged
        Next
    End Sub

    Private Sub BtnReset_Click(sender As Object, e As RoutedEventArgs)
        ' リセットボタンから外へ再描画を要求
        If _targetClip IsNot Nothing Then
            ' Here it only raises RenderRequested; no clip value is changed in this handler.
            RaiseEvent RenderRequested(Me, EventArgs.Empty)
        End If
    End Sub
End Class
End Namespace
