' Keeps a clip's effect settings and this panel's controls in sync. SetClip stores the clip, and
' UpdateUI copies its effect type, strength and rectangle into a combo box and five sliders. Each
' user change writes back to the clip and raises RenderRequested.
Imports System.Windows
Imports System.Windows.Controls

Namespace IxtaFen
''' <summary>
''' Settings panel for Blur Box Effect
''' </summary>
Partial Public Class BokaMozaSettingsPanel
    Inherits UserControl

    Public Event RenderRequested As EventHandler

    Private _targetClip As VisualClip
    ''' <summary>
    ''' Set only while UpdateUI fills the controls, so the change events this fires neither write
    ''' back to the clip nor request a render.
    ''' </summary>
    Private _isInternalChange As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub SetClip(clip As VisualClip)
        _targetClip = clip
        UpdateUI()
    End Sub

    Public Sub UpdateUI()
        If _targetClip IsNot Nothing Then
            _isInternalChange = True
            ' The combo box index and EffectType are used interchangeably, so the item order in
            ' the list must match the effect type numbering.
            CmbType.SelectedIndex = _targetClip.EffectType
            SldStrength.Value = _targetClip.EffectStrength
            SldX.Value = _targetClip.EffectX
            SldY.Value = _targetClip.EffectY
            SldW.Value = _targetClip.EffectWidth
            SldH.Value = _targetClip.EffectHeight
            _isInternalChange = False
        End If
    End Sub

    Private Sub CmbType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CmbType.SelectionChanged
        If _isInternalChange OrElse _targetClip Is Nothing Then Return
        _targetClip.EffectType = CmbType.SelectedIndex
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    Private Sub Slider_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SldStrength.ValueChanged, SldX.ValueChanged, SldY.ValueChanged, SldW.ValueChanged, SldH.ValueChanged
        If _isInternalChange OrElse _targetClip Is Nothing Then Return
        Dim slider = DirectCast(sender, Slider)
        ' Sliders are told apart by their Name string. A renamed slider falls through every case
        ' but still raises RenderRequested.
        Select Case slider.Name
            Case "SldStrength" : _targetClip.EffectStrength = slider.Value
            Case "SldX" : _targetClip.EffectX = slider.Value
            Case "SldY" : _targetClip.EffectY = slider.Value
            Case "SldW" : _targetClip.EffectWidth = slider.Value
            Case "SldH" : _targetClip.EffectHeight = slider.Value
        End Select
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub
End Class
End Namespace
