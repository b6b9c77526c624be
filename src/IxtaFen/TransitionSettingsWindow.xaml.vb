Imports System.Windows
Imports System.Windows.Controls

Namespace IxtaFen
Partial Public Class TransitionSettingsWindow
    ''' <summary>
    ''' The clip being edited; its neighbours by StartTime are held below, or Nothing when the clip
    ''' is first or last in the order.
    ''' </summary>
    Private _target As VideoClip
    Private _prevClip As VideoClip
    Private _nextClip As VideoClip

    Public Sub New(target As VideoClip, allClips As IEnumerable(Of VideoClip))
        InitializeComponent()
        _target = target

        ' 前後のクリップを特定
        Dim list = allClips.OrderBy(Function(v) v.StartTime).ToList()
        ' Target must be in allClips. Equal StartTimes keep input order, since OrderBy is stable.
        Dim idx = list.IndexOf(target)
        _prevClip = If(idx > 0, list(idx - 1), Nothing)
        ' The last clip in StartTime order gets no next neighbour, so its outro panel is disabled
        ' further down.
        _nextClip = If(idx < list.Count - 1, list(idx + 1), Nothing)

        ' 現在の設定をセット
        CmbTypeIn.SelectedIndex = CInt(_target.TransInType)
        SldDurationIn.Value = _target.TransInDuration

        CmbTypeOut.SelectedIndex = CInt(_target.TransOutType)
        SldDurationOut.Value = _target.TransOutDuration

        ' Runs after the saved durations are loaded, so a stored duration longer than the
        ' neighbours now allow is clamped to the new Maximum.
        CalculateLimits()

        ' 接続先がない場合は入力無効
        If _prevClip Is Nothing Then PanelIn.IsEnabled = False
        If _nextClip Is Nothing Then PanelOut.IsEnabled = False
    End Sub

    Private Sub CalculateLimits()
        ' Intro Limit (前のクリップ)
        If _prevClip IsNot Nothing Then
            ' Limit check: Duration fit
            Dim maxFrames = CInt(Math.Floor(Math.Min(_prevClip.Duration, _target.Duration) * 30))
            ' Lowering Maximum coerces a larger slider Value down to it.
            SldDurationIn.Maximum = maxFrames
            LblMaxIn.Text = $"最大: {maxFrames} (計{maxFrames * 2})フレーム"
        Else
            PanelIn.IsEnabled = False
            LblMaxIn.Text = "接続先がありません"
        End If

        ' Outro Limit (次のクリップ)
        If _nextClip IsNot Nothing Then
            Dim maxFrames = CInt(Math.Floor(Math.Min(_target.Duration, _nextClip.Duration) * 30))
            SldDurationOut.Maximum = maxFrames
            LblMaxOut.Text = $"最大: {maxFrames} (計{maxFrames * 2})フレーム"
        Else
            PanelOut.IsEnabled = False
            LblMaxOut.Text = "接続先がありません"
        End If
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs)
        ' 自分の設定を保存
        _target.TransInType = CType(CmbTypeIn.SelectedIndex, TransitionType)
        ' CInt rounds to the nearest integer, with ties going to even, so a slider at 12.5 saves
        ' 12.
        _target.TransInDuration = CInt(SldDurationIn.Value)

        _target.TransOutType = CType(CmbTypeOut.SelectedIndex, TransitionType)
        _target.TransOutDuration = CInt(SldDurationOut.Value)

        ' --- 重要：隣接クリップへの連動処理 ---
        ' 自分のイン設定は、前のクリップのアウト設定と同じものを使う
        If _prevClip IsNot Nothing Then
            ' Mirroring keeps each boundary's settings identical on both clips, since the intro
            ' here and the previous clip's outro describe one boundary.
            _prevClip.TransOutType = _target.TransInType
            _prevClip.TransOutDuration = _target.TransInDuration
        End If

        ' 自分のアウト設定は、次のクリップのイン設定と同じものを使う
        If _nextClip IsNot Nothing Then
            _nextClip.TransInType = _target.TransOutType
            _nextClip.TransInDuration = _target.TransOutDuration
        End If

        ' Setting DialogResult closes a window opened with ShowDialog; the edits above are already
        ' written to the clips.
        Me.DialogResult = True
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs)
        ' Closes without writing anything, so the clips keep their earlier settings.
        Me.DialogResult = False
    End Sub

    ''' <summary>
    ''' WindowStyle is None, so this text is the only drag handle.
    ''' </summary>
    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        Me.DragMove()
    End Sub
End Class
End Namespace
