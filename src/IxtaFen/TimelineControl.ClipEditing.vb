Imports System.Windows
Imports System.Windows.Controls

Imports System.Windows.Media
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes

Namespace IxtaFen
Partial Public Class TimelineControl
    Inherits UserControl


#Region "Fields"
#End Region


    ''' <summary>
    ''' Unlike IsPlayheadInClip, this counts a playhead a hair before a clip's start as inside that
    ''' clip. A playhead a hair before the clip's end already counts as outside it, and so falls to
    ''' the next clip.
    ''' </summary>
    Private Function IsPlayheadInClipWithTolerance(c As VideoClip) As Boolean
        ' Both bounds move 0.0001 earlier. With StartTime 2 and Duration 3, the playhead counts as
        ' inside from 1.9999 up to, but not including, 4.9999. A zero Duration never matches.
        Return currentPlayheadTime >= c.StartTime - 0.0001 AndAlso currentPlayheadTime < c.StartTime + c.Duration - 0.0001
    End Function

    ''' <summary>
    ''' "コピー"メニューが押されたときの処理
    ''' </summary>
    Private Sub CopyClipsFromMenu()
        ' CopySelectedClips fills the clip clipboard and returns an empty string when no selected
        ' clip could be cloned. The status message below is therefore only written after a real
        ' copy.
        Dim copiedClipName = CopySelectedClips()
        ' A null or empty name from the copy leaves the status text unchanged.
        If Not String.IsNullOrEmpty(copiedClipName) Then
            ' GetWindow gives Nothing when the control is not in a window, and TryCast gives
            ' Nothing for any other window type. In either case no status is shown.
            Dim ownerWindow = TryCast(Window.GetWindow(Me), EditorWindow)
            If ownerWindow IsNot Nothing Then
                ownerWindow.txtStatusMessage.Text = $"[{copiedClipName}] をコピーしました。"
            End If
        End If
    End Sub


    ''' <summary>
    ''' "貼り付け"メニューが押されたときの処理
    ''' </summary>
    Private Sub PasteClipsFromMenu()
        ' Pastes at the last right-clicked point, which is (0,0) until a right-click is recorded.
        PasteClips(rightClickedPoint)
    End Sub

    ''' <summary>
    ''' Menu and shortcut deletes both go through DeleteSelectedClips, which also clears the
    ''' selection afterwards.
    ''' </summary>
    Private Sub DeleteClipsFromMenu()
        DeleteSelectedClips()
    End Sub


    Private Sub PasteClipsFromContextMenu()
        PasteClips(rightClickedPoint)
    End Sub

    ''' <summary>
    ''' "貼り付け"メニューが押されたときの処理
    ''' </summary>
    Private Sub PasteClipsFromShortcut()
        ' Shortcuts also paste at the last right-clicked point, not at the current mouse position.
        PasteClips(rightClickedPoint)
    End Sub

    Private Sub CopyClipsFromShortcut()
        Dim copiedClipName = CopySelectedClips()
        ' The status rules are the same as for the menu copy.
        If Not String.IsNullOrEmpty(copiedClipName) Then
            Dim ownerWindow = TryCast(Window.GetWindow(Me), EditorWindow)
            If ownerWindow IsNot Nothing Then
                ownerWindow.txtStatusMessage.Text = $"[{copiedClipName}] をコピーしました。"
            End If
        End If
    End Sub
    Private Sub DeleteClipsFromShortcut()
        DeleteSelectedClips()
    End Sub

    ''' <summary>
    ''' This reads the shared currentPlayheadTime field on each call, so the answer changes whenever
    ''' the playhead moves.
    ''' </summary>
    Private Function IsPlayheadInClip(c As VideoClip) As Boolean
        ' The range is half-open, so a playhead exactly at StartTime + Duration is outside. Where
        ' one clip ends at another's start, only the later clip matches. A zero or negative
        ' Duration never matches.
        Return currentPlayheadTime >= c.StartTime AndAlso currentPlayheadTime < c.StartTime + c.Duration
    End Function

    ''' <summary>
    ''' Needs projectData and its VideoTrack to be set before this runs.
    ''' </summary>
    Private Sub UpdateVideoVolumeColor()
        ' ミュート中は赤色表示
        txtVideoMasterVolume.Foreground = If(projectData.VideoTrack.IsMuted, Brushes.Red, Brushes.White)
    End Sub

#Region "クリップの選択"
    ''' <summary>
    ''' クリップを選択する。Nothing で選択解除、addToSelection = True で追加選択
    ''' </summary>
    Public Sub SelectClip(clip As TimelineClipBase, Optional addToSelection As Boolean = False)
        ' ロックされたトラックのクリップは選択しない（選択を元に動く移動・伸縮・分割・削除も届かない）
        If clip IsNot Nothing AndAlso GetClipTrack(clip).IsLocked Then Return
        ' Without addToSelection, each previously selected clip has its IsSelected flag cleared
        ' before the list is emptied, so the flags and the list stay in step.
        If Not addToSelection Then
            For Each c As TimelineClipBase In _selectedClips
                c.IsSelected = False
            Next
            _selectedClips.Clear()
        End If
        If clip IsNot Nothing Then
            ' 最後に選択したクリップを末尾に置く（SelectedClip）
            _selectedClips.Remove(clip)
            ' The Remove just before keeps an already selected clip from being listed twice.
            ' Re-selecting it only moves it to the end, where SelectedClip reads it.
            _selectedClips.Add(clip)
            clip.IsSelected = True
        End If
        ' The event also fires when clip is Nothing, so a cleared selection is announced too. It
        ' does not fire when a locked clip was rejected at the top.
        RaiseEvent ClipSelected(clip)
        DrawAllClips(False)
        UpdateWakuOnly()
    End Sub

    ''' <summary>
    ''' クリップのトラック（TrackIndex -1 は動画トラック）
    ''' </summary>
    Private Function GetClipTrack(c As TimelineClipBase) As TrackInfo
        ' TrackIndex -1 maps to the video track. Any other value indexes projectData.Tracks
        ' directly and is not range-checked here.
        Return If(c.TrackIndex = -1, projectData.VideoTrack, projectData.Tracks(c.TrackIndex))
    End Function

    ''' <summary>
    ''' 最後に選択したクリップ
    ''' </summary>
    Public ReadOnly Property SelectedClip As TimelineClipBase
        Get
            ' This gives Nothing when no clip is selected.
            Return _selectedClips.LastOrDefault()
        End Get
    End Property

    Public ReadOnly Property SelectedVisualClips As IEnumerable(Of VisualClip)
        Get
            ' ToList returns a snapshot, so callers can enumerate it while the selection changes.
            Return _selectedClips.OfType(Of VisualClip)().ToList()
        End Get
    End Property

    Public ReadOnly Property SelectedAudioClips As IEnumerable(Of AudioClip)
        Get
            Return _selectedClips.OfType(Of AudioClip)().ToList()
        End Get
    End Property

    ''' <summary>
    ''' 複数のクリップをまとめて選択し直す（パネルには最後のクリップを表示）
    ''' </summary>
    Private Sub SelectClipRange(targets As List(Of TimelineClipBase))
        ' Clips on locked tracks are dropped first. If none remain, the current selection is left
        ' as it is rather than cleared.
        targets = targets.Where(Function(c) Not GetClipTrack(c).IsLocked).ToList()
        If targets.Count = 0 Then Return
        For Each c As TimelineClipBase In _selectedClips
            c.IsSelected = False
        Next
        _selectedClips.Clear()
        ' Clips are added in the given order, which callers in this file sort by StartTime, so the
        ' latest-starting clip becomes SelectedClip.
        For Each c As TimelineClipBase In targets
            c.IsSelected = True
            _selectedClips.Add(c)
        Next
        ' Passing addToSelection True keeps the list just built and moves the last target to the
        ' end. ClipSelected and the redraws then run once for the whole range.
        SelectClip(targets.Last(), True)
    End Sub

    ''' <summary>
    ''' 選択中クリップの最初の開始から最後の終了までにある、同じトラックのクリップをすべて選択する（Shift+S）
    ''' </summary>
    Public Sub SelectClipsBetween()
        ' Min and Max below would throw on an empty selection.
        If _selectedClips.Count = 0 Then Return
        ' Both the range and each candidate's bounds are snapped to frames, so tiny float
        ' differences do not leave a clip out. For example, at 30 fps an end of 4.99999 snaps to 5
        ' and fits a range ending at 5.
        Dim rangeStart As Double = SnapToFrame(_selectedClips.Min(Function(c) c.StartTime))
        Dim rangeEnd As Double = SnapToFrame(_selectedClips.Max(Function(c) c.StartTime + c.Duration))
        ' Only tracks that already hold a selected clip are searched. Tracks lying between them
        ' are not included.
        Dim trackIndexes As List(Of Integer) = _selectedClips.Select(Function(c) c.TrackIndex).Distinct().ToList()
        SelectClipRange(projectData.Clips.Where(Function(c) trackIndexes.Contains(c.TrackIndex) AndAlso
                                                    SnapToFrame(c.StartTime) >= rangeStart AndAlso
                                                    SnapToFrame(c.StartTime + c.Duration) <= rangeEnd).OrderBy(Function(c) c.StartTime).ToList())
    End Sub

    ''' <summary>
    ''' 指定時刻から後ろのクリップを全選択する（trackIndex = Nothing は全トラック、-1 は動画トラック）
    ''' </summary>
    Public Sub SelectClipsAfterTime(trackIndex As Integer?, startTime As Double)
        ' A Nothing trackIndex matches every track. The 0.001 margin lets a clip that starts a
        ' hair before startTime still be picked.
        SelectClipRange(projectData.Clips.Where(Function(c) (Not trackIndex.HasValue OrElse c.TrackIndex = trackIndex.Value) AndAlso
                                                    c.StartTime >= startTime - 0.001).OrderBy(Function(c) c.StartTime).ToList())
    End Sub

    ''' <summary>
    ''' プレビュー上の座標（1920x1080）にある、再生カーソル位置で表示中のクリップを返す
    ''' 上のトラックほど手前。Shift は未選択のクリップを優先、Alt はクロップ対象（動画・画像）だけ
    ''' </summary>
    Public Function GetVisualClipAtPoint(worldPos As Point, isShift As Boolean, isAltOnly As Boolean) As VisualClip
        ' The loop tests the lowest TrackIndex first and the video track last. FirstOrDefault on
        ' hits therefore returns the frontmost clip.
        Dim hits As New List(Of VisualClip)
        ' 動画（TrackIndex -1）は一番奥
        For Each vc As VisualClip In projectData.Clips.OfType(Of VisualClip)().OrderBy(Function(c) If(c.TrackIndex < 0, Integer.MaxValue, c.TrackIndex))
            ' This uses the same half-open rule as IsPlayheadInClip, so a clip that ends exactly
            ' at the playhead is not hit.
            If currentPlayheadTime < vc.StartTime OrElse currentPlayheadTime >= vc.StartTime + vc.Duration Then Continue For
            If isAltOnly AndAlso Not (TypeOf vc Is VideoClip OrElse TypeOf vc Is ImageClip) Then Continue For
            ' 非表示のトラック（描かれない）とロックされたトラックのクリップは掴めない
            If Not GetClipTrack(vc).IsVisible OrElse GetClipTrack(vc).IsLocked Then Continue For
            Dim cx As Double, cy As Double, hw As Double, hh As Double
            ' cx, cy, hw and hh are read after this call as the clip's centre and half-sizes, so
            ' GetClipMetrics must set them.
            GetClipMetrics(vc, cx, cy, hw, hh)
            ' 枠と同じく、テキストは表示中の状態の回転を使う
            Dim rot As Double = If(TypeOf vc Is TextClip, DirectCast(vc, TextClip).GetInterpolatedState(currentPlayheadTime).Item1.Rotation, vc.Rotation)
            ' Rotating the offset by minus the clip's rotation turns the test into a plain box
            ' check. For example, at rotation 90 a click 10 right of centre gives localX 0 and
            ' localY -10.
            Dim rad As Double = -rot * Math.PI / 180.0
            Dim dx As Double = worldPos.X - cx
            Dim dy As Double = worldPos.Y - cy
            Dim localX As Double = dx * Math.Cos(rad) - dy * Math.Sin(rad)
            Dim localY As Double = dx * Math.Sin(rad) + dy * Math.Cos(rad)
            If Math.Abs(localX) <= hw AndAlso Math.Abs(localY) <= hh Then hits.Add(vc)
        Next
        ' With Shift, the frontmost unselected hit wins, so repeated clicks can reach a clip
        ' behind a selected one. When every hit is selected, the frontmost is returned.
        If isShift Then
            Dim unselected As VisualClip = hits.FirstOrDefault(Function(c) Not c.IsSelected)
            If unselected IsNot Nothing Then Return unselected
        End If
        Return hits.FirstOrDefault()
    End Function
#End Region

#Region "クリップのマウス操作（選択・作成・移動・伸縮）"
    ''' <summary>
    ''' 時間をタイムラインのフレーム境界に吸着させる（フレームレート未設定ならそのまま）
    ''' </summary>
    Public Function SnapToFrame(t As Double) As Double
        ' A frame rate of zero or below returns t unchanged, which also avoids a division by zero.
        If timelineFrameRate <= 0 Then Return t
        ' For example, at 30 fps a time of 1.01 s is 30.3 frames and snaps to 1.0. Math.Round
        ' rounds exact halves to the even frame.
        Return Math.Round(t * timelineFrameRate) / timelineFrameRate
    End Function

    ''' <summary>
    ''' 指定要素の下から、クリップ（Tag）のバーを探す
    ''' </summary>
    Private Function FindClipBar(parent As DependencyObject, clip As TimelineClipBase) As Rectangle
        ' This is a depth-first search. Tag is compared by reference, so only the bar of that
        ' exact clip instance matches, and Nothing is returned when there is none.
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(parent, i)
            Dim r As Rectangle = TryCast(child, Rectangle)
            If r IsNot Nothing AndAlso r.Tag Is clip Then Return r
            Dim found As Rectangle = FindClipBar(child, clip)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' コントロール上の座標にあるトラック（動画の段は VideoTrack）を返す
    ''' </summary>
    Private Function GetTrackAtPoint(pos As Point) As TrackInfo
        ' Each Canvas with a Tag is treated as a track row. Only the point's Y against the canvas
        ' height is tested, and both edges count.
        For Each child As UIElement In trackContentPanel.Children
            Dim trackCanvas As Canvas = TryCast(child, Canvas)
            If trackCanvas Is Nothing OrElse trackCanvas.Tag Is Nothing Then Continue For
            Dim p As Point = Me.TranslatePoint(pos, trackCanvas)
            If p.Y >= 0 AndAlso p.Y <= trackCanvas.ActualHeight Then Return CType(trackCanvas.Tag, TrackInfo)
        Next
        ' The video row is tried only after no track canvas matched. Nothing means the point is
        ' over neither.
        Dim wp As Point = Me.TranslatePoint(pos, waveformTrackGrid)
        If wp.Y >= 0 AndAlso wp.Y <= waveformTrackGrid.ActualHeight Then Return projectData.VideoTrack
        Return Nothing
    End Function

    ''' <summary>
    ''' Only video and audio clips carry a source start. Other clip kinds report 0.
    ''' </summary>
    Private Function GetSourceStartTime(c As TimelineClipBase) As Double
        If TypeOf c Is VideoClip Then Return DirectCast(c, VideoClip).SourceStartTime
        If TypeOf c Is AudioClip Then Return DirectCast(c, AudioClip).SourceStartTime
        Return 0.0
    End Function

    ''' <summary>
    ''' クリップのバー上で押したら選択して移動・伸縮の準備をし、バーでマウスをキャプチャする
    ''' （確定は ClipBar_MouseLeftButtonUp）
    ''' </summary>
    Private Sub ScrollViewer_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        ' Only elements whose Tag is a clip start a selection or drag. Other presses pass through
        ' unhandled.
        Dim fe As FrameworkElement = TryCast(e.OriginalSource, FrameworkElement)
        Dim clip As TimelineClipBase = TryCast(fe?.Tag, TimelineClipBase)
        If clip Is Nothing Then Return
        ' 設定パネルの入力欄からフォーカスを外す（EditorWindow のショートカットキーを効かせる。プレビューのクリックと同じ）
        Input.Keyboard.Focus(Me)

        ' Shift は追加選択。選択済みのクリップを掴んだ場合は複数選択のまま（まとめて移動）
        Dim isShift As Boolean = (Input.Keyboard.Modifiers And Input.ModifierKeys.Shift) = Input.ModifierKeys.Shift
        ' Grabbing an already selected clip keeps the whole selection, so the clips move as a
        ' group.
        SelectClip(clip, isShift OrElse clip.IsSelected)
        ' ロックされたトラックのクリップは選択されないので、移動・伸縮もしない
        If Not clip.IsSelected Then Return
        ' 選択で再描画されたあとのバーを捕まえる
        Dim rect As Rectangle = FindClipBar(Me, clip)
        If rect Is Nothing Then Return

        ' 端から ResizeEdgeThreshold 以内なら伸縮（1 = 左端、2 = 右端）、それ以外は移動
        Dim localX As Double = e.GetPosition(rect).X
        ' If ResizeEdgeThreshold were 5, then on a 100 wide bar x 3 is a left resize, 97 a right
        ' resize and 50 a move. On a very narrow bar the left edge is checked first and wins.
        _resizeMode = If(localX <= ResizeEdgeThreshold, 1, If(localX >= rect.ActualWidth - ResizeEdgeThreshold, 2, 0))
        ' Moving or resizing starts only in TimelineControl_MouseMove, after the drag distance is
        ' passed, so a plain click only selects.
        _isDraggingClip = False
        _isResizingClip = False
        _draggedClip = clip
        _dragStartMousePoint = e.GetPosition(timelineContentGrid)
        _dragStartClipStartTime = clip.StartTime
        _dragThreshold = SystemParameters.MinimumHorizontalDragDistance
        ' Every selected clip's starting values are kept. Each mouse move applies the total offset
        ' to these snapshots, so rounding does not build up over the drag.
        _resizeStartStates.Clear()
        For Each c As TimelineClipBase In _selectedClips
            _resizeStartStates(c) = New ResizeState With {.StartTime = c.StartTime, .Duration = c.Duration, .SourceStartTime = GetSourceStartTime(c)}
        Next
        ' This is the grabbed clip when it is a video clip, otherwise the first selected video
        ' clip, or Nothing when neither exists.
        _moveAnchorVideoClip = If(TryCast(clip, VideoClip), _selectedClips.OfType(Of VideoClip)().FirstOrDefault())

        ' Capture keeps mouse events on the bar while the pointer leaves it. Handled stops the
        ' ScrollViewer from acting on this press.
        rect.CaptureMouse()
        e.Handled = True
    End Sub

    Private Sub WaveformTrackGrid_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles waveformTrackGrid.PreviewMouseLeftButtonDown
        ' 動画の段のクリップバーも同じ処理で選択・移動する
        ScrollViewer_PreviewMouseLeftButtonDown(sender, e)
    End Sub

    ''' <summary>
    ''' テキスト・図形・表トラックの空いている所をクリックしたら、その位置に新しいクリップを作る
    ''' </summary>
    Private Sub ScrollViewer_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        ' ドラッグ中（バーの外で離した）の確定は Me.MouseLeftButtonUp が行う
        If _draggedClip IsNot Nothing Then Return
        ' Only a click directly on a track canvas yields a TrackInfo, not a click on a bar or
        ' another child of it.
        Dim track As TrackInfo = TryCast(TryCast(e.OriginalSource, Canvas)?.Tag, TrackInfo)
        If track Is Nothing OrElse track.IsLocked Then Return
        Dim width As Double = timelineContentGrid.ActualWidth
        ' A zero width would turn the pixel-to-time conversion below into a division by zero.
        If width <= 0 Then Return

        Dim newClip As VisualClip
        Select Case track.Type
            Case TrackType.Text
                Dim tClip As New TextClip()
                ' トラックの既定テキスト設定があればその複製から始める
                If track.DefaultTextSetting IsNot Nothing Then tClip.Content = track.DefaultTextSetting.Clone()
                newClip = tClip
            Case TrackType.Shape
                newClip = New ShapeClip() With {.Position = New Point(960, 540)}
                DirectCast(newClip, ShapeClip).Content.CenterPosition = newClip.Position ' 中心座標をシンクロ
            Case TrackType.Table
                newClip = New TableClip() With {.Position = New Point(960, 540)}
                DirectCast(newClip, TableClip).Content.Position = newClip.Position ' 表の描画位置も同じ座標に
            Case Else
                Return
        End Select

        ' The X position maps linearly onto the visible time window. For example, a view from 10 s
        ' lasting 20 s with a click at x 250 of 1000 gives 15 s, which is then snapped.
        newClip.StartTime = SnapToFrame(currentViewStartTime + (e.GetPosition(timelineContentGrid).X / width) * currentViewDuration)
        newClip.Duration = AppSettings.DefaultClipDuration
        newClip.TrackIndex = projectData.Tracks.IndexOf(track)
        ' The ID is taken before the clip is added, so it is one above the current maximum.
        newClip.ClipID = GetNextAvailableClipID()
        projectData.Clips.Add(newClip)

        ' 新しいクリップの位置へ再生カーソルを移し、選択してパネルを表示する
        currentPlayheadTime = newClip.StartTime
        ' SelectClip replaces the selection with the new clip and redraws. The playhead field is
        ' set first, so the marker update that follows uses the new time.
        SelectClip(newClip, False)
        UpdatePlayheadVisualPosition()
        btnSaveProject.IsEnabled = True
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' クリップのドラッグ中：閾値を超えたら移動・伸縮を始め、選択中のクリップをフレーム単位で動かす
    ''' </summary>
    Private Sub TimelineControl_MouseMove(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseMove
        ' This acts only while a bar press is pending and the left button is still down.
        If _draggedClip Is Nothing OrElse e.LeftButton <> Input.MouseButtonState.Pressed Then Return
        Dim width As Double = timelineContentGrid.ActualWidth
        If width <= 0 Then Return
        Dim dx As Double = e.GetPosition(timelineContentGrid).X - _dragStartMousePoint.X
        If Not _isDraggingClip AndAlso Not _isResizingClip Then
            ' Below the system drag distance nothing changes. Past it, the mode chosen at press
            ' time holds for the rest of the drag.
            If Math.Abs(dx) < _dragThreshold Then Return
            If _resizeMode = 0 Then _isDraggingClip = True Else _isResizingClip = True
        End If
        ' For example, 50 pixels in a 1000 wide grid showing 20 seconds gives a delta of 1 second.
        Dim delta As Double = dx * currentViewDuration / width
        ' A resize may not leave a clip shorter than one frame, or 0.01 s when no frame rate is
        ' set.
        Dim minLength As Double = If(timelineFrameRate > 0, 1.0 / timelineFrameRate, 0.01)

        ' The grabbed clip's snapped shift is added to every selected clip, which keeps their
        ' spacing. The shift is floored at minus the earliest start, so for starts at 2 and 5 a
        ' drag of -3 becomes -2.
        If _isDraggingClip Then
            ' 掴んだクリップの移動量を選択クリップ全体に適用（一番前のクリップが0秒に着いたら止める）
            Dim shift As Double = Math.Max(-_resizeStartStates.Values.Min(Function(s) s.StartTime), SnapToFrame(_dragStartClipStartTime + delta) - _dragStartClipStartTime)
            For Each kv As KeyValuePair(Of TimelineClipBase, ResizeState) In _resizeStartStates
                kv.Key.StartTime = kv.Value.StartTime + shift
            Next
        Else
            ' Each selected clip is resized from its own snapshot by the same delta.
            For Each kv As KeyValuePair(Of TimelineClipBase, ResizeState) In _resizeStartStates
                Dim s As ResizeState = kv.Value
                ' For example, with start 4, duration 3, 30 fps and a delta of 5, d clamps to 3 -
                ' 1/30. This leaves a one-frame clip that still ends at 7.
                If _resizeMode = 1 Then
                    ' 左端：終了位置はそのままで、開始位置と素材の読み出し位置を動かす
                    Dim d As Double = SnapToFrame(Math.Max(-s.StartTime, Math.Min(delta, s.Duration - minLength)))
                    ' For video and audio clips, d is also limited so that the source read point
                    ' never moves before 0.
                    If TypeOf kv.Key Is VideoClip OrElse TypeOf kv.Key Is AudioClip Then d = Math.Max(d, -s.SourceStartTime)
                    kv.Key.StartTime = s.StartTime + d
                    kv.Key.Duration = s.Duration - d
                    If TypeOf kv.Key Is VideoClip Then DirectCast(kv.Key, VideoClip).SourceStartTime = s.SourceStartTime + d
                    If TypeOf kv.Key Is AudioClip Then DirectCast(kv.Key, AudioClip).SourceStartTime = s.SourceStartTime + d
                Else
                    ' 右端：長さだけを変える
                    kv.Key.Duration = SnapToFrame(Math.Max(minLength, s.Duration + delta))
                End If
            Next
        End If

        ' The bars are redrawn on every move, not only when the drag ends.
        DrawAllClips(False)
        UpdateClip(True)
    End Sub

    ''' <summary>
    ''' バーのキャプチャが外れたまま離された移動・伸縮を、そのクリップのバーを通して確定する
    ''' </summary>
    Private Sub TimelineControl_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonUp
        If _draggedClip Is Nothing Then Return
        Dim rect As Rectangle = FindClipBar(Me, _draggedClip)
        ' Recapturing the bar lets ClipBar_MouseLeftButtonUp finish the edit. If the bar is gone
        ' or capture fails, the drag state is simply dropped and the clips keep their values from
        ' the last move.
        If rect IsNot Nothing AndAlso rect.CaptureMouse() Then
            ClipBar_MouseLeftButtonUp(rect, e)
        Else
            _draggedClip = Nothing
            _isDraggingClip = False
            _isResizingClip = False
        End If
    End Sub
#End Region

#Region "クリップの編集"
    ''' <summary>
    ''' 未使用の次のクリップIDを返す
    ''' </summary>
    Function GetNextAvailableClipID() As Integer
        ' IDs freed by deletion are not reused. For example, with IDs 1, 2 and 7 the next ID is 8.
        If projectData.Clips.Count = 0 Then Return 1
        Return projectData.Clips.Max(Function(c) c.ClipID) + 1
    End Function

    ''' <summary>
    ''' 動画・画像クリップの元になったメディアプールの素材
    ''' </summary>
    Public Function GetMediaAsset(c As VisualClip) As MediaAsset
        ' OriginalFilePath is preferred when set. The asset is matched by exact string equality on
        ' FilePath, and Nothing is returned for other clip kinds or when no asset matches.
        Dim path As String
        If TypeOf c Is VideoClip Then
            Dim v As VideoClip = DirectCast(c, VideoClip)
            path = If(String.IsNullOrEmpty(v.OriginalFilePath), v.FilePath, v.OriginalFilePath)
        ElseIf TypeOf c Is ImageClip Then
            Dim img As ImageObject = DirectCast(c, ImageClip).Content
            path = If(String.IsNullOrEmpty(img.OriginalFilePath), img.FilePath, img.OriginalFilePath)
        Else
            Return Nothing
        End If
        Return projectData.MediaAssets.FirstOrDefault(Function(a) a.FilePath = path)
    End Function

    ''' <summary>
    ''' 選択中のクリップをクリップボードへ複製し、表示用の名前を返す（何もなければ空文字）
    ''' </summary>
    Public Function CopySelectedClips() As String
        ' Clones are made now, so later edits to the originals do not change what gets pasted.
        ' Clips for which CloneClip returns Nothing are skipped.
        Dim copied As New List(Of TimelineClipBase)
        For Each c As TimelineClipBase In _selectedClips
            Dim cloned As TimelineClipBase = CloneClip(c)
            If cloned IsNot Nothing Then copied.Add(cloned)
        Next
        If copied.Count = 0 Then Return ""
        ' The clipboard is replaced only when at least one clone succeeded, so a failed copy keeps
        ' the earlier contents.
        _clipClipboard = copied

        Dim last As TimelineClipBase = _selectedClips.Last()
        Dim name As String
        If TypeOf last Is TextClip Then
            name = DirectCast(last, TextClip).Content.Text
        ElseIf TypeOf last Is VideoClip Then
            name = IO.Path.GetFileName(DirectCast(last, VideoClip).OriginalFilePath)
        ElseIf TypeOf last Is ImageClip Then
            name = IO.Path.GetFileName(DirectCast(last, ImageClip).Content.OriginalFilePath)
        ElseIf TypeOf last Is AudioClip Then
            name = IO.Path.GetFileName(DirectCast(last, AudioClip).FilePath)
        Else
            name = If(TypeOf last Is ShapeClip, "図形", "表")
        End If
        ' For example, three clips with the last named a.mp4 give "a.mp4 ほか2件". A single clip with
        ' an empty name returns "", which suppresses the status message.
        Return If(copied.Count > 1, $"{name} ほか{copied.Count - 1}件", name)
    End Function

    ''' <summary>
    ''' クリップボードのクリップを、マウス位置の時刻（先頭のクリップの開始位置）とトラックに貼り付ける
    ''' 種類の合わないトラックの上では、元のトラックに貼り付ける
    ''' </summary>
    Public Sub PasteClips(pos As Point)
        If _clipClipboard.Count = 0 Then Return
        Dim width As Double = timelineContentGrid.ActualWidth
        If width <= 0 Then Return
        ' pos is in this control's coordinates and is translated into the content grid before it
        ' is mapped to a time. The time is clamped at 0.
        Dim pasteTime As Double = SnapToFrame(Math.Max(0.0, currentViewStartTime + (Me.TranslatePoint(pos, timelineContentGrid).X / width) * currentViewDuration))
        Dim targetTrack As TrackInfo = GetTrackAtPoint(pos)
        ' Clips keep their spacing relative to the earliest copied clip, which lands at pasteTime.
        ' For example, clips at 3 and 5 pasted at 10 land at 10 and 12.
        Dim baseTime As Double = _clipClipboard.Min(Function(c) c.StartTime)

        Dim pasted As New List(Of TimelineClipBase)
        For Each src As TimelineClipBase In _clipClipboard
            ' Each paste clones the clipboard again, so one copy can be pasted many times into
            ' independent clips.
            Dim newClip As TimelineClipBase = CloneClip(src)
            newClip.StartTime = SnapToFrame(pasteTime + (src.StartTime - baseTime))
            ' A clip moves to the target track only when the track type matches its kind.
            ' Otherwise, video clips included, it keeps the TrackIndex copied from its source.
            If targetTrack IsNot Nothing AndAlso
               ((targetTrack.Type = TrackType.Text AndAlso TypeOf newClip Is TextClip) OrElse
                (targetTrack.Type = TrackType.Shape AndAlso TypeOf newClip Is ShapeClip) OrElse
                (targetTrack.Type = TrackType.Table AndAlso TypeOf newClip Is TableClip) OrElse
                (targetTrack.Type = TrackType.Image AndAlso TypeOf newClip Is ImageClip) OrElse
                (targetTrack.Type = TrackType.Audio AndAlso TypeOf newClip Is AudioClip)) Then
                newClip.TrackIndex = projectData.Tracks.IndexOf(targetTrack)
            End If
            ' Each clip is added right after its ID is taken, so the pasted clips get consecutive
            ' new IDs.
            newClip.ClipID = GetNextAvailableClipID()
            projectData.Clips.Add(newClip)
            pasted.Add(newClip)
        Next

        ' 動画クリップは Timeline_Drop と同じく先頭から隙間なく詰め直す
        If _clipClipboard.OfType(Of VideoClip)().Any() Then
            ' All video clips in the project are laid end to end from 0 in StartTime order, which
            ' overrides the pasted time for video. For example, clips of 4 and 6 s end up at 0 and
            ' 4.
            Dim currentTimeInsert As Double = 0.0
            For Each v As VideoClip In projectData.Clips.OfType(Of VideoClip)().OrderBy(Function(c) c.StartTime).ToList()
                v.StartTime = currentTimeInsert
                currentTimeInsert += v.Duration
            Next
        End If

        ' Pasted clips on locked tracks are left unselected.
        SelectClipRange(pasted)
        btnSaveProject.IsEnabled = True
        UpdateClip(False)
    End Sub

    ''' <summary>
    ''' 選択中のクリップをすべて削除する
    ''' </summary>
    Public Sub DeleteSelectedClips()
        If _selectedClips.Count = 0 Then Return
        ' The loop walks a copy of the selection, so changes to _selectedClips during deletion
        ' cannot disturb it.
        For Each c As TimelineClipBase In _selectedClips.ToList()
            DeleteClipDirect(c)
        Next
        SelectClip(Nothing)
    End Sub

    ''' <summary>
    ''' マウスの下のトラック（動画の段を含む）で、再生カーソル位置にあるクリップを分割する（Alt+C）
    ''' </summary>
    Public Sub SplitClipAtMouseTrack(pos As Point)
        Dim track As TrackInfo = GetTrackAtPoint(pos)
        If track Is Nothing Then Return
        Dim trackIndex As Integer = If(track Is projectData.VideoTrack, -1, projectData.Tracks.IndexOf(track))
        ' The playhead must lie more than 0.001 s inside both ends of the clip. The first matching
        ' clip in project order is taken, and Nothing is passed on when none matches.
        Dim target As TimelineClipBase = projectData.Clips.FirstOrDefault(Function(c) c.TrackIndex = trackIndex AndAlso
                                                                              currentPlayheadTime > c.StartTime + 0.001 AndAlso
                                                                              currentPlayheadTime < c.StartTime + c.Duration - 0.001)
        If PerformSplit(target) Then
            DrawAllClips(False)
        End If
    End Sub

    ''' <summary>
    ''' 選択中のテキストクリップ（最初のクリップと同じトラック）を、最初のクリップの内容で1つに統合する（D）
    ''' </summary>
    Public Sub MergeSelectedTextClips()
        ' Only text clips in the selection take part, ordered by start. The earliest one is kept.
        Dim textClips As List(Of TextClip) = _selectedClips.OfType(Of TextClip)().OrderBy(Function(c) c.StartTime).ToList()
        If textClips.Count < 2 Then Return
        Dim first As TextClip = textClips.First()
        Dim others As List(Of TextClip) = textClips.Where(Function(c) c IsNot first AndAlso c.TrackIndex = first.TrackIndex).ToList()
        If others.Count = 0 Then Return

        ' The kept clip is stretched to the latest end and never shortened. For example, a start
        ' of 2 with duration 1 and another clip ending at 6 give a duration of 4.
        first.Duration = SnapToFrame(Math.Max(first.StartTime + first.Duration, others.Max(Function(c) c.StartTime + c.Duration)) - first.StartTime)
        For Each c As TextClip In others
            DeleteClipDirect(c)
        Next
        SelectClip(first, False)
        btnSaveProject.IsEnabled = True
        UpdateClip(False)
    End Sub

    ''' <summary>
    ''' 選択中の画像クリップを動画の全長（先頭から最後の動画の終わりまで）にする
    ''' </summary>
    Public Sub ChangeClipLengthToAllLength()
        Dim videoClips As IEnumerable(Of VideoClip) = projectData.Clips.OfType(Of VideoClip)()
        If Not videoClips.Any() Then Return
        ' The end of the latest-ending video clip counts as the full length, so the image spans
        ' from 0 to that end.
        Dim totalLength As Double = videoClips.Max(Function(v) v.StartTime + v.Duration)
        For Each img As ImageClip In _selectedClips.OfType(Of ImageClip)()
            img.StartTime = 0
            img.Duration = totalLength
        Next
        btnSaveProject.IsEnabled = True
        DrawAllClips(False)
        UpdateClip(False)
    End Sub

    ''' <summary>
    ''' フェードイン・フェードアウト設定ダイアログ（FadeInOut）を開く。
    ''' isAudioMode = True は音声（AudioFadeIn/OutFrames）、False は映像（FadeIn/OutFrames）。
    ''' OK はこのクリップへ、「トラックに適用」はこのクリップのトラックの全クリップへ書き込む
    ''' </summary>
    Private Sub ShowFadeDialog(target As TimelineClipBase, isAudioMode As Boolean)
        ' The dialog starts from the target's current frames, or from 0 and 0 when the clip type
        ' does not fit the mode.
        Dim currentIn As Integer = 0
        Dim currentOut As Integer = 0
        If isAudioMode AndAlso TypeOf target Is AudioClip Then
            currentIn = DirectCast(target, AudioClip).AudioFadeInFrames : currentOut = DirectCast(target, AudioClip).AudioFadeOutFrames
        ElseIf isAudioMode AndAlso TypeOf target Is VideoClip Then
            currentIn = DirectCast(target, VideoClip).AudioFadeInFrames : currentOut = DirectCast(target, VideoClip).AudioFadeOutFrames
        ElseIf Not isAudioMode AndAlso TypeOf target Is VisualClip Then
            currentIn = DirectCast(target, VisualClip).FadeInFrames : currentOut = DirectCast(target, VisualClip).FadeOutFrames
        End If

        Dim fadeWin As New FadeInOut(currentIn, currentOut, isAudioMode) With {.Owner = Window.GetWindow(Me)}
        ' Anything but an explicit OK leaves every clip unchanged.
        If fadeWin.ShowDialog() <> True Then Return

        ' Applying to the track takes every clip with the target's TrackIndex. The type checks
        ' below then skip the clips that do not fit the mode.
        Dim targets As List(Of TimelineClipBase) = If(fadeWin.ApplyToTrackResult,
                                                      projectData.Clips.Where(Function(c) c.TrackIndex = target.TrackIndex).ToList(),
                                                      New List(Of TimelineClipBase) From {target})
        For Each c As TimelineClipBase In targets
            If isAudioMode AndAlso TypeOf c Is AudioClip Then
                DirectCast(c, AudioClip).AudioFadeInFrames = fadeWin.FadeInResult : DirectCast(c, AudioClip).AudioFadeOutFrames = fadeWin.FadeOutResult
            ElseIf isAudioMode AndAlso TypeOf c Is VideoClip Then
                DirectCast(c, VideoClip).AudioFadeInFrames = fadeWin.FadeInResult : DirectCast(c, VideoClip).AudioFadeOutFrames = fadeWin.FadeOutResult
            ElseIf Not isAudioMode AndAlso TypeOf c Is VisualClip Then
                DirectCast(c, VisualClip).FadeInFrames = fadeWin.FadeInResult : DirectCast(c, VisualClip).FadeOutFrames = fadeWin.FadeOutResult
            End If
        Next
        btnSaveProject.IsEnabled = True
        UpdateClip(False)
    End Sub
#End Region


End Class
End Namespace
