' Shows the details of one AudioClip and lets its volume be edited. SetClip stores the clip and
' fills the fields. Moving the volume slider writes the clip's Volume and raises RenderRequested.
' A flag set during UpdateUI keeps its own slider assignment from counting as a user edit. Assets,
' when set, supplies the source file's total length and a format label taken from the file
' extension.
Imports System.Windows
Imports System.Windows.Controls

Namespace IxtaFen
Partial Public Class AudioSettingsPanel
    Inherits UserControl

    ' プレビュー更新要求イベント
    Public Event RenderRequested As EventHandler

    ' 操作対象の音声クリップ
    Private _targetClip As AudioClip
    ''' <summary>
    ''' This is true only while UpdateUI fills the controls. It stops the slider assignment from
    ''' writing back to the clip or requesting a render.
    ''' </summary>
    Private _isInternalChange As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub SetClip(clip As AudioClip)
        _targetClip = clip
        UpdateUI()
    End Sub

    Public Property Assets As IEnumerable(Of MediaAsset)

    Public Sub UpdateUI()
        ' With no clip, every field keeps whatever text it already had.
        If _targetClip Is Nothing Then Return

        _isInternalChange = True

        ' 基本情報
        TxtFilePath.Text = _targetClip.FilePath
        
        ' 音量
        SldVolume.Value = _targetClip.Volume

        ' 占有時間 (Timeline Range)
        Dim endTime = _targetClip.StartTime + _targetClip.Duration
        txtTimelineRange.Text = $"{FormatTime(_targetClip.StartTime)} ～ {FormatTime(endTime)}"
        
        ' クリップのデュレーション
        txtClipDuration.Text = $"{_targetClip.Duration:F2}s"

        ' ソース内範囲 (Source Range)
        txtSourceStart.Text = FormatTime(_targetClip.SourceStartTime)
        Dim endSource = _targetClip.SourceStartTime + _targetClip.Duration
        txtSourceEnd.Text = FormatTime(endSource)

        ' Asset コンテキスト (Assetsプロパティが設定されていると仮定)
        If Assets IsNot Nothing Then
            ' Assets are matched by exact file path, and the first match wins. If nothing matches,
            ' the total-duration and format fields keep their previous text.
            Dim asset = Assets.FirstOrDefault(Function(a) a.FilePath = _targetClip.FilePath)
            If asset IsNot Nothing Then
                ' 源泉の全長
                txtTotalDuration.Text = FormatTime(asset.AudioDuration)
                
                ' フォーマット情報
                ' Assumption: 48,000 Hz / Stereo / WAV (Hardcoded as per current WAV only rule)
                Dim format = System.IO.Path.GetExtension(asset.FilePath).ToUpper().Replace(".", "")
                txtAudioFormat.Text = $"48,000 Hz / Stereo ({format})"
            End If
        End If

        _isInternalChange = False
    End Sub

    Private Sub SldVolume_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SldVolume.ValueChanged
        If _isInternalChange Then Return
        If _targetClip Is Nothing Then Return

        _targetClip.Volume = e.NewValue
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    Private Function FormatTime(seconds As Double) As String
        Dim ts = TimeSpan.FromSeconds(seconds)
        ' Example: 3725.456 seconds formats as 01:02:05.45. Hundredths come from integer division
        ' of milliseconds by 10, so they truncate, and TotalHours keeps durations over a day from
        ' wrapping.
        Return $"{CInt(Math.Floor(ts.TotalHours)):D2}:{ts.Minutes:D2}:{ts.Seconds:D2}.{ts.Milliseconds \ 10:D2}"
    End Function
End Class
End Namespace
