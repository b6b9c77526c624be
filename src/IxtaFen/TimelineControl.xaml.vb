' Hosts the timeline editor's preview, playback and audio mixing. Edits, seeks and timer ticks all
' funnel into RenderPreview, which composites the frame at currentPlayheadTime through MediaEngine
' into a shared D3DImage; that image must be set up by InitializeD2D before anything draws.
' Playback runs a stopwatch-driven timer that moves the playhead, switches native decoders between
' video clips through the per-clip handle cache, and adds or removes NAudio mixer inputs as audio
' clips start and end. The mixer output plays from construction on; the three ClipID-keyed
' dictionaries must change together so volume updates and removal find every live input.
Imports System.ComponentModel
Imports System.Diagnostics ' Stopwatchのために必要
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Namespace IxtaFen
Partial Public Class TimelineControl
    Inherits UserControl

    ''' <summary>
    ''' エクスポート用にクリップから読み込みハンドルを取得する (プレイヤー用とは完全に分離)
    ''' </summary>
    Private Function GetHandleForExport(vClip As VideoClip) As IntPtr
        ' The same clip-to-handle cache as preview and playback is used, but the dictionary lookup
        ' and any OpenMedia call happen while holding _handleLock. This serializes them with other
        ' callers that take that lock.
        SyncLock _handleLock
            Return GetHandleForClip(vClip)
        End SyncLock
    End Function

    ''' <summary>
    ''' WPFに渡すためのD3DImageソース
    ''' </summary>
    Public ReadOnly Property D2DImageSource As D3DImage
        Get
            ' Exposes the D3DImage that RenderPreview and RenderD2DTest draw into, so WPF can show
            ' it as an image source.
            Return _d2dSource
        End Get
    End Property

    ''' <summary>
    ''' Builds the control's event wiring. InitAudioEngine runs last, so the mixer exists before any
    ''' playback handler can add inputs to it.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        ' TrackID -1 marks the video track; UpdateLiveAudioVolumes and the audio track map rely on
        ' -1 to tell it apart from entries in projectData.Tracks.
        With projectData.VideoTrack
            .TrackID = -1
            .Type = TrackType.Video
            .Name = "動画トラック"
            .MasterVolume = 100
        End With

        ' Shift raises the step from 1 to 10, and the result is capped at 100; for example, 95
        ' plus Shift gives 100, not 105.
        AddHandler btnVideoVolUp.Click, Sub(s As Object, ev As RoutedEventArgs)
                                            Dim stepValue As Double = If(Keyboard.Modifiers.HasFlag(ModifierKeys.Shift), 10, 1)
                                            projectData.VideoTrack.MasterVolume = Math.Min(100, projectData.VideoTrack.MasterVolume + stepValue)
                                            txtVideoMasterVolume.Text = projectData.VideoTrack.MasterVolume.ToString("F0")
                                            ' Passing False sends the new volume to the decoder
                                            ' only if the computed value differs from the last one
                                            ' sent.
                                            SyncVideoVolume(False)
                                            btnSaveProject.IsEnabled = True
                                        End Sub

        ' Mirror of the up button, floored at 0; for example, 4 minus Shift gives 0.
        AddHandler btnVideoVolDown.Click, Sub(s As Object, ev As RoutedEventArgs)
                                              Dim stepValue As Double = If(Keyboard.Modifiers.HasFlag(ModifierKeys.Shift), 10, 1)
                                              projectData.VideoTrack.MasterVolume = Math.Max(0, projectData.VideoTrack.MasterVolume - stepValue)
                                              txtVideoMasterVolume.Text = projectData.VideoTrack.MasterVolume.ToString("F0")
                                              SyncVideoVolume(False)
                                              btnSaveProject.IsEnabled = True
                                          End Sub

        ' The text renderer keeps a reference back to this control.
        _textRenderer.SetTimelineControl(Me)
        Me.Focusable = True

        ' The waveform drawing host is added to the canvas once; later waveform drawing reuses
        ' this single visual.
        _waveformVisualHost = New VisualHost()
        waveformCanvas.Children.Add(_waveformVisualHost)

        ' Both the control and the track panel resize handlers are attached so layout changes
        ' trigger a redraw.
        AddHandler Me.SizeChanged, AddressOf OnSizeChanged
        AddHandler trackContentPanel.SizeChanged, AddressOf OnTrackPanelSizeChanged

        ' A 4 ms tick is far shorter than a frame, so MediaPlaybackTimer_Tick moves the playhead
        ' often but redraws the preview only when the snapped frame changes.
        mediaPlaybackTimer.Interval = TimeSpan.FromMilliseconds(4)
        AddHandler mediaPlaybackTimer.Tick, AddressOf MediaPlaybackTimer_Tick

        AddHandler trackContentScrollViewer.PreviewMouseLeftButtonDown, AddressOf ScrollViewer_PreviewMouseLeftButtonDown
        AddHandler trackContentScrollViewer.MouseLeftButtonUp, AddressOf ScrollViewer_MouseLeftButtonUp
        AddHandler videoTrackHeaderBorder.MouseLeftButtonDown, AddressOf VideoTrackHeader_MouseLeftButtonDown

        ' Ctrl + クリックで動画トラックのミュート切替
        AddHandler txtVideoMasterVolume.MouseLeftButtonDown, Sub(s As Object, ev As MouseButtonEventArgs)
                                                                 ' A plain click without Ctrl falls through
                                                                 ' unhandled, so other mouse handling on the text box
                                                                 ' still runs.
                                                                 If (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control Then
                                                                     Dim videoTrack = projectData.VideoTrack
                                                                     ' Muting is a flag separate from MasterVolume, so
                                                                     ' unmuting restores the previous level; red text
                                                                     ' shows the muted state.
                                                                     videoTrack.IsMuted = Not videoTrack.IsMuted
                                                                     txtVideoMasterVolume.Foreground = If(videoTrack.IsMuted, Brushes.Red, Brushes.White)
                                                                     ' Forced because the computed volume drops to 0 when
                                                                     ' muted, and the decoder must get it even if the
                                                                     ' cache says otherwise.
                                                                     SyncVideoVolume(True)
                                                                     btnSaveProject.IsEnabled = True
                                                                     ev.Handled = True
                                                                 End If
                                                             End Sub

        ' メディアプールへの取り込みも保存対象 ([MEDIAPOOL]) なので未保存状態にする (読込後は RefreshAfterProjectOpened が戻す)
        AddHandler projectData.MediaAssets.CollectionChanged, Sub() btnSaveProject.IsEnabled = True

        ' Output starts here and keeps running; playback later only adds and removes mixer inputs.
        InitAudioEngine()
    End Sub

    ''' <summary>
    ''' Stores the engine and the project folder; GetYomiageFilePath builds read-aloud file paths
    ''' under projectFolderPath.
    ''' </summary>
    Public Sub Initialize(engine As MediaEngine, projPath As String)
        mediaEngine = engine
        projectFolderPath = projPath
    End Sub

    ''' <summary>
    ''' The DPI is passed through to the text renderer for text layout.
    ''' </summary>
    Public Sub SetDpi(dpi As Double)
        _textRenderer.SetDpi(dpi)
    End Sub

    ''' <summary>
    ''' The initialized flag makes repeated calls no-ops. ResetD2DConnection clears the flag to
    ''' force a rebuild.
    ''' </summary>
    Public Sub InitializeD2D()
        If _isD2DInitialized Then Exit Sub

        Try

            ' 2. 合成用メイン画面を 1920x1080 で準備 (CPU読み込み用、不要まで格納)
            ' これが InitMainBuf であることを想定 (画角は常に 1080p 硬直させる例)
            MediaEngine.InitRenderEngine()
            ' The composition canvas is fixed at 1920x1080, matching the 1920x1080 canvas the text
            ' renderer lays out on and the full-frame dirty rect in RenderD2DTest.
            MediaEngine.InitMainBuf(1920, 1080)

            ' 3. SVP 用バックバッファ (INF の GetInteropSurface で使われるテクスチャ) を確保
            ' ここでは 1920x1080 に初期化 (サイズは接続時に SetGlobalVideoTargetPointer で更新)
            Dim bufCount = MediaEngine.InitBuf(1920, 1080, 2) ' 2重化推奨
            For i As Integer = 0 To bufCount - 1
                Dim pVram = MediaEngine.GetVramPtr(i)
                MediaEngine.SetGlobalVideoTargetPointer(i, pVram, 1920, 1080)
            Next


            ' DLL Interopを介してVRAM共有ハンドルを取得してWPFのD3DImageにセット
            UpdateD2DBackBuffer()

            ' The flag is set only after every step succeeds. If an exception occurs, it stays
            ' False and the next call retries the whole setup.
            _isD2DInitialized = True
        Catch ex As Exception
            MessageBox.Show("D2D初期化エラー: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the engine for its interop surface and attaches it as the D3DImage back buffer. A zero
    ''' pointer leaves whatever back buffer was attached before.
    ''' </summary>
    Private Sub UpdateD2DBackBuffer()
        Dim ptr As IntPtr = MediaEngine.GetInteropSurface()
        If ptr <> IntPtr.Zero Then
            ' The back buffer must be swapped under Lock/Unlock so WPF never reads the image while
            ' it is being replaced.
            _d2dSource.Lock()
            ' 既にセットされているか確認してからセットすると効率的（あるいは一度解除してから再セット）
            _d2dSource.SetBackBuffer(D3DResourceType.IDirect3DSurface9, ptr)
            _d2dSource.Unlock()
        End If
    End Sub

    ''' <summary>
    ''' 再生ヘッド位置のフレームを書き出しと同じ順 (背景、動画、トラック順のシェイプ・画像・テキスト・表) で合成し、D3DImage に出す
    ''' </summary>
    Private Sub RenderPreview()
        ' Nothing is drawn until InitializeD2D has succeeded; before that, calls return without
        ' touching the image.
        If Not _isD2DInitialized Then Exit Sub
        Dim t As Double = currentPlayheadTime
        Dim bg = AppSettings.BackgroundColor

        ' 描画中は WPF に半端な面を見せないようロックしておく
        _d2dSource.Lock()
        ' Colour bytes become 0–1 floats, and the frame index is the playhead at a fixed 30 fps;
        ' for example, t = 2.5 s gives frame 75.
        MediaEngine.BeginFrame(bg.R / 255.0F, bg.G / 255.0F, bg.B / 255.0F, 1.0F, CInt(t * 30.0), 0)

        ' 一番下は再生ヘッド位置の動画クリップ
        Dim v As VideoClip = GetVideoClipAtTime(t)
        ' The video clip is drawn on layer 0, and every other visual clip uses its TrackIndex + 1,
        ' keeping the video layer below them.
        If v IsNot Nothing Then
            Dim fade As Double = MediaEngine.GetFadeMultiplier(v, t, 30.0)
            If v.IsSolidColor Then
                ' A solid-colour clip becomes a full 1920x1080 shape of type 1 with an opaque fill
                ' in the clip colour and no border, placed, rotated and scaled like the clip.
                MediaEngine.DrawShapeFrame(0, 1, v.SolidColor.R / 255.0F, v.SolidColor.G / 255.0F, v.SolidColor.B / 255.0F, 1.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0, v.Position.X, v.Position.Y, 1920, 1080, v.Rotation, v.Scale, CSng(v.Opacity * fade), 0.0F, 0.0F, 0.0F, v.ClipID)
            ElseIf v.IsStillImage Then
                ' 静止画は画像クリップと同じ描き方 (サムネイルの画素を元素材の大きさで置く)
                RenderImageToD2D(0, New ImageClip With {.Position = v.Position, .Rotation = v.Rotation, .Scale = v.Scale, .Opacity = v.Opacity,
                                 .CropLeft = v.CropLeft, .CropTop = v.CropTop, .CropRight = v.CropRight, .CropBottom = v.CropBottom,
                                 .Content = New ImageObject With {.FilePath = v.FilePath, .OriginalFilePath = v.OriginalFilePath, .Width = v.Width, .Height = v.Height}}, fade)
            Else
                ' クリップが変わったら (分割した同じファイルでも) シークから始める
                Dim cID As Integer = v.GetHashCode()
                ' Clearing _lastClipPath makes the path comparison in GetD2DFrameProper fail, so
                ' the next decode seeks instead of reading the next frame sequentially.
                If cID <> _lastVideoClipID Then _lastClipPath = Nothing
                Dim status As String = ""
                ' A result other than 1 or 2 skips drawing the video layer entirely for this
                ' frame.
                Dim res As Integer = GetD2DFrameProper(v, t, status)
                ' 1 = 新しいフレーム、2 = 前のフレームのまま (書き出しの RenderMovieSub と同じ)
                If res = 1 OrElse res = 2 Then
                    If res = 1 Then
                        _lastClipPath = If(String.IsNullOrEmpty(v.OriginalFilePath), v.FilePath, v.OriginalFilePath)
                        ' Stored with the same formula GetD2DFrameProper uses. If the next render
                        ' asks for exactly this frame + 1 from the same file, it reads
                        ' sequentially; for example, start 10 s, source start 2 s, 30 fps and t =
                        ' 12.5 gives frame 135, so frame 136 next.
                        _lastTargetFrameNum = CLng(((t - v.StartTime) + v.SourceStartTime) * v.FPS)
                        If cID <> _lastVideoClipID Then
                            ' Decoded width, height and bytes per pixel are queried only when the
                            ' clip changes, then reused from the cached fields for every later
                            ' frame of that clip.
                            MediaEngine.GetVideoInfo(GetHandleForClip(v), _cachedVideoW, _cachedVideoH, _cachedVideoBpp, 0, 0)
                            _lastVideoClipID = cID
                        End If
                        MediaEngine.PrepareSlot(0)
                    End If
                    ' フレームは受け取りバッファ (EnsureBuffer で確保済みなら) に、なければスロットに入っているので、同じ所から描く
                    ' クロップは元素材の画素なので、画像 (RenderImageToD2D) と同じく受け取ったフレーム (プロキシなら縮小) の画素に直す
                    Dim asset As MediaAsset = GetMediaAsset(v)
                    ' Crop values are in original-asset pixels, so they are scaled by decoded size
                    ' over original size. Example: a 3840-wide source decoded at 1920 gives sx
                    ' 0.5, so CropLeft 200 and CropRight 400 become offset 100 and width 1920 −
                    ' 300 = 1620.
                    Dim sx As Double = If(asset IsNot Nothing AndAlso asset.OriginalWidth > 0, _cachedVideoW / asset.OriginalWidth, 1.0)
                    Dim sy As Double = If(asset IsNot Nothing AndAlso asset.OriginalHeight > 0, _cachedVideoH / asset.OriginalHeight, 1.0)
                    ' The source width and height are held at a minimum of 1 pixel, so crops that
                    ' meet or overlap still pass a positive region.
                    MediaEngine.DrawImageFrame(0, unmanagedBuffer, cID, 1, _cachedVideoW, _cachedVideoH, v.Width, v.Height, v.Position.X, v.Position.Y, v.Rotation, v.Scale, CSng(v.Opacity * fade), _cachedVideoBpp, CSng(v.CropLeft * sx), CSng(v.CropTop * sy), Math.Max(1.0F, CSng(_cachedVideoW - (v.CropLeft + v.CropRight) * sx)), Math.Max(1.0F, CSng(_cachedVideoH - (v.CropTop + v.CropBottom) * sy)))
                End If
            End If
        End If

        ' 次にシェイプ・画像・テキスト・表を、トラック番号の大きい順に重ねる
        For Each vc As VisualClip In projectData.Clips.OfType(Of VisualClip)().Where(Function(x) Not TypeOf x Is VideoClip AndAlso GetClipTrack(x).IsVisible).OrderBy(Function(x) x.TrackIndex).Reverse()
            ' The visible window is [start, start + duration), shifted by 0.0001 s, so a clip
            ' ending exactly where the next begins is not drawn on that shared frame.
            If t < vc.StartTime - 0.0001 OrElse t >= vc.StartTime + vc.Duration - 0.0001 Then Continue For
            Dim fade As Double = MediaEngine.GetFadeMultiplier(vc, t, 30.0)
            If TypeOf vc Is ShapeClip Then
                Dim s As ShapeObject = DirectCast(vc, ShapeClip).Content
                ' The fill alpha is (100 − FillOpacity) / 100, so FillOpacity acts as a
                ' transparency percentage; for example, 25 gives alpha 0.75 and 100 gives a fully
                ' transparent fill.
                MediaEngine.DrawShapeFrame(vc.TrackIndex + 1, CInt(s.ShapeType), s.FillColor.R / 255.0F, s.FillColor.G / 255.0F, s.FillColor.B / 255.0F, CSng((100.0 - s.FillOpacity) / 100.0), s.BorderColor.R / 255.0F, s.BorderColor.G / 255.0F, s.BorderColor.B / 255.0F, CSng(s.BorderThickness), CInt(s.LineJoin), vc.Position.X, vc.Position.Y, s.Width, s.Height, vc.Rotation, vc.Scale, CSng(vc.Opacity * fade), s.OptionValue1, s.OptionValue2, s.OptionValue3, CInt(t * 30.0) + vc.ClipID)
            ElseIf TypeOf vc Is ImageClip Then
                RenderImageToD2D(vc.TrackIndex + 1, DirectCast(vc, ImageClip), fade)
            ElseIf TypeOf vc Is TextClip Then
                Dim tc As TextClip = DirectCast(vc, TextClip)
                ' アニメーション中の状態は補間された複製なので、配置を計算し直してから描く
                Dim obj As TextObject = tc.GetInterpolatedState(t).Item1
                ' Layout is recomputed on the same 1920x1080 canvas as the frame, and only when
                ' the interpolated object reports that it needs it.
                If obj.NeedsLayout Then _textRenderer.Render(obj, 1920.0, 1080.0, tc.AllContents(100))
                MediaEngine.DrawTextToD2D(tc, obj, t, 30.0)
            ElseIf TypeOf vc Is TableClip Then
                _tableRenderer.DrawToD2D(DirectCast(vc, TableClip).Content, vc.Opacity * fade, TableHighlightEnabled)
            End If
        Next

        ' The new surface is fetched and attached while the image is still locked from the start
        ' of the frame.
        MediaEngine.EndFrame()
        ' 面が取れたときだけ差し替えて全体を更新する (0 = 表示するものなし)
        UpdateD2DBackBuffer()
        ' Without a dirty rect, WPF would keep showing the old frame; marking the whole surface
        ' works because each frame redraws everything. The rect is skipped when no back buffer has
        ' been attached yet.
        If _d2dSource.PixelWidth > 0 Then _d2dSource.AddDirtyRect(New Int32Rect(0, 0, _d2dSource.PixelWidth, _d2dSource.PixelHeight))
        _d2dSource.Unlock()
    End Sub

    ''' <summary>
    ''' 編集やシークの後に呼ぶ。プレビューと選択枠を描き直す (未保存の印は編集した側が付ける)
    ''' </summary>
    Public Sub UpdateClip(isDragging As Boolean)
        ' The preview is drawn before the selection frame, so the frame overlay matches the newly
        ' composited image.
        RenderPreview()
        UpdateWakuOnly()
    End Sub

    ''' <summary>
    ''' 書き出しやスクリーンショットで描画エンジンを作り直した後、プレビューを新しい面につなぎ直す
    ''' </summary>
    Public Sub ResetD2DConnection()
        ' The engine is released and the flag cleared so InitializeD2D does not exit early and
        ' rebuilds the buffers and interop surface; a fresh render follows so the new surface is
        ' not left empty.
        MediaEngine.ReleaseRenderEngine()
        _isD2DInitialized = False
        InitializeD2D()
        RenderPreview()
    End Sub

    ' テスト描画メソッド（画面をランダムな色で塗りつぶす）
    Public Sub RenderD2DTest()
        ' The test fill goes straight through the engine's draw calls, skipping BeginFrame, clips
        ' and back-buffer refresh.
        If Not _isD2DInitialized Then Exit Sub

        ' ランダムな色を塗りつぶすテスト
        Dim r = CSng(_rnd.NextDouble())
        Dim g = CSng(_rnd.NextDouble())
        Dim b = CSng(_rnd.NextDouble())

        _d2dSource.Lock()
        MediaEngine.BeginDraw()
        MediaEngine.ClearCanvas(r, g, b, 1.0F)
        MediaEngine.EndDraw()
        ' 部分更新ではなく常に全体更新
        _d2dSource.AddDirtyRect(New Int32Rect(0, 0, 1920, 1080))
        _d2dSource.Unlock()
    End Sub

    ''' <summary>
    ''' Returns the engine's decode result for the clip at time: 1 = new frame, 2 = previous frame
    ''' kept. It reads the next frame sequentially when the file matches and the target is one past
    ''' the last decoded frame; otherwise it seeks.
    ''' </summary>
    Friend Function GetD2DFrameProper(vClip As VideoClip, time As Double, ByRef status As String) As Integer
        ' The original path takes priority over FilePath, matching how RenderPreview records
        ' _lastClipPath, so both sides compare the same string.
        Dim path As String = If(String.IsNullOrEmpty(vClip.OriginalFilePath), vClip.FilePath, vClip.OriginalFilePath)
        ' The handle can be IntPtr.Zero if opening failed; it is passed on to the engine as is.
        Dim hMedia = GetHandleForClip(vClip)
        Dim targetFrame As Long = CLng(((time - vClip.StartTime) + vClip.SourceStartTime) * vClip.FPS)
        Dim pts As Double = 0

        ' 前回描画したフレームと異なる場合、またはシークが必要な場合
        If path <> _lastClipPath OrElse targetFrame <> (_lastTargetFrameNum + 1) Then
            status = "SEEK"
            Return MediaEngine.ExportSeek(hMedia, targetFrame, unmanagedBuffer, unmanagedBufferSize, pts)
        Else
            status = "NEXT"
            Dim res = MediaEngine.GetNextFrameSequential(hMedia, unmanagedBuffer, unmanagedBufferSize, pts)
            ' A negative result from the sequential read falls back to a seek to the same target
            ' frame, and status is set to RETRY so callers can tell which path produced the frame.
            If res < 0 Then
                status = "RETRY"
                Return MediaEngine.ExportSeek(hMedia, targetFrame, unmanagedBuffer, unmanagedBufferSize, pts)
            Else
                Return res
            End If
        End If
    End Function


    ''' <summary>
    ''' Ctrl plus the wheel scrolls the view sideways; the plain wheel zooms around the cursor.
    ''' Either way the event is marked handled so the scroll viewer does not also scroll.
    ''' </summary>
    Private Sub TimelineControl_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs) Handles Me.PreviewMouseWheel

        ' --- マウスカーソルが「時間軸エリア（テキスト名やトラックサイドバーを除く広域エリア）」の中にあるトラックパネル上にあるかをテスト ---
        Dim posOverPanel = e.GetPosition(waveformTrackGrid)
        ' Positions left of the track grid, such as over the headers, are ignored and the event is
        ' left for other handlers.
        If posOverPanel.X < 0 Then Exit Sub ' 範囲外 (サイドバー上など) なら無視

        ' Ctrl + ホイール
        If (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control Then
            ' ズームではなくパン（横スクロール）に流用
            Dim panStep As Double = currentViewDuration * 0.1
            ' Scrolling up moves the view 10% of its width earlier; for example, a 20 s view moves
            ' 2 s.
            If e.Delta > 0 Then
                currentViewStartTime -= panStep
            Else
                currentViewStartTime += panStep
            End If
            ' マイナスにならない
            If currentViewStartTime < 0 Then currentViewStartTime = 0
            DrawAllClips(False)
            e.Handled = True ' イベントを消費して親のスクロールを阻害
            Exit Sub
        End If

        ' ホイールズーム（Shift で倍率を大きくする）
        Dim zoomRate = If((Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift, _timelineZoomRateShift, _timelineZoomRateNormal)
        Dim oldDuration = currentViewDuration
        ' Zooming in divides and zooming out multiplies by the same factor, so one step in each
        ' direction restores the duration. The result is clamped between 0.01 s and one day.
        Dim newDuration = If(e.Delta > 0, oldDuration / (1 + zoomRate), oldDuration * (1 + zoomRate))
        If newDuration < 0.01 Then newDuration = 0.01
        If newDuration > 86400 Then newDuration = 86400

        Dim mousePos = e.GetPosition(timelineContentGrid)
        Dim mouseX = mousePos.X
        Dim totalWidth = timelineContentGrid.ActualWidth
        Dim mouseRelativeRatio As Double = 0
        If totalWidth > 0 Then mouseRelativeRatio = mouseX / totalWidth

        ' The time under the cursor stays fixed. Example: start 10 s, duration 20 → 16, cursor at
        ' half width: 10 + 0.5 × (20 − 16) = 12, and 12 + 0.5 × 16 = 20 = 10 + 0.5 × 20.
        Dim newStartTime = currentViewStartTime + (mouseRelativeRatio * oldDuration) - (newDuration * mouseRelativeRatio)
        currentViewDuration = newDuration
        currentViewStartTime = Math.Max(0, newStartTime)
        DrawAllClips(False)
        e.Handled = True
    End Sub

    ' 再生ヘッドのつまみをドラッグしてシークする
    Private Sub PlayheadHandle_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles playheadHandle.MouseLeftButtonDown
        ' Capturing the mouse keeps MouseMove and MouseLeftButtonUp coming to the handle even when
        ' the pointer leaves it during the drag.
        isPlayheadDragging = True
        playheadHandle.CaptureMouse()
        e.Handled = True
    End Sub

    Private Sub PlayheadHandle_MouseMove(sender As Object, e As MouseEventArgs) Handles playheadHandle.MouseMove
        If Not isPlayheadDragging OrElse timelineContentGrid.ActualWidth <= 0 Then Exit Sub
        ' 例: 表示開始 10 秒、表示幅 20 秒、幅 800px で X = 200 なら 15 秒
        Dim x As Double = e.GetPosition(timelineContentGrid).X
        ' The time is floored at 0 and snapped to a frame before rendering, so dragging left of
        ' the view start stops at zero.
        currentPlayheadTime = SnapToFrame(Math.Max(0.0, currentViewStartTime + (x / timelineContentGrid.ActualWidth) * currentViewDuration))
        UpdatePlayheadVisualPosition()
        RenderPreview()
    End Sub

    Private Sub PlayheadHandle_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles playheadHandle.MouseLeftButtonUp
        If Not isPlayheadDragging Then Exit Sub
        isPlayheadDragging = False
        playheadHandle.ReleaseMouseCapture()
        UpdatePlayheadVisualPosition()
        ' The volume and selection frame are refreshed only on release, not on every move during
        ' the drag.
        SyncVideoVolume(True)
        UpdateWakuOnly()
        e.Handled = True
    End Sub

#Region "再生関連"
    ''' <summary>
    ''' Toggles playback: if playing, it stops; otherwise it starts from the playhead. Starting
    ''' needs a video clip under the playhead, so playback can't begin over empty timeline.
    ''' </summary>
    Private Sub btnPlayback_Click(sender As Object, e As RoutedEventArgs)

        ' Alt を押しながらの再生開始は、先に選択クリップの先頭へ移ってから再生するクリップを決める
        If Not isMediaPlaying AndAlso (Keyboard.Modifiers And ModifierKeys.Alt) = ModifierKeys.Alt Then
            ' The last entry in the selection decides where playback jumps to.
            Dim clip = _selectedClips.LastOrDefault
            If clip IsNot Nothing Then
                currentPlayheadTime = clip.StartTime
                UpdateClip(False)
            End If
        End If

        ' --- 1. プレビューに描画すべきクリップを特定 (動画がない場合でも続行) ---
        Dim clipToDraw As VideoClip = Nothing
        For Each clip As TimelineClipBase In projectData.Clips
            Dim vClip = TryCast(clip, VideoClip)
            ' The first matching video clip in Clips order wins. A playhead up to 1 ms before a
            ' clip's start still counts as inside it.
            If vClip IsNot Nothing AndAlso currentPlayheadTime >= vClip.StartTime - 0.001 AndAlso currentPlayheadTime < vClip.StartTime + vClip.Duration Then
                clipToDraw = vClip
                Exit For
            End If
        Next

        ' 再生中でない場合のみチェック（停止処理は常に可能にする）
        If clipToDraw Is Nothing AndAlso Not isMediaPlaying Then
            MessageBox.Show("再生可能なクリップがカーソル位置にありません。")
            Exit Sub
        End If

        ' Resetting to -1 makes the first tick after start or stop apply audio volumes
        ' immediately.
        _lastVideoUpdateTime = -1

        ' --- 2. 再生中なら停止 ---
        If isMediaPlaying Then
            playbackStopwatch.Stop()

            Dim hMedia As IntPtr = IntPtr.Zero
            ' If no decodable clip is under the playhead, the latest-starting non-still video clip
            ' is paused instead. A still or solid-colour clip at the playhead also takes this
            ' fallback.
            If clipToDraw IsNot Nothing AndAlso Not clipToDraw.IsStillImage Then
                hMedia = GetHandleForClip(clipToDraw)
            Else
                ' 動画が止まっても裏で止まっている場合に備えて念のため
                Dim bgClip = projectData.Clips.OfType(Of VideoClip).
                Where(Function(v) Not v.IsStillImage).
                OrderByDescending(Function(v) v.StartTime).FirstOrDefault
                If bgClip IsNot Nothing Then hMedia = GetHandleForClip(bgClip)
            End If

            If hMedia <> IntPtr.Zero Then MediaEngine.Pause(hMedia)

            _fpsStopwatch.Stop() : _fpsFrameCount = 0
            Dim mainWin = TryCast(Window.GetWindow(Me), EditorWindow)
            If mainWin IsNot Nothing Then mainWin.txtStatusMessage.Text = ""

            ' Mixer inputs are removed and readers closed before the timer stops, so no tick can
            ' add audio after the stop.
            StopAudioPlayback()
            mediaPlaybackTimer.Stop()
            isMediaPlaying = False
            UpdateWakuOnly()
            btnPlayback_Timeline.Content = "▶ 再生"
            btnstartPlayback_Timeline.Content = "▶ 最初から再生"
            Exit Sub
        End If

        ' --- 3. 再生開始（共通のアンカー初期化） ---

        ' TimelineのTotalmsをリセット（クロックをゼロに戻す）
        playbackTimeOffset = currentPlayheadTime - currentViewStartTime
        _lastRenderedSnappedTime = -1 ' 次の描画を強制実施させるためリセット

        ' The playhead follows playbackBaseTime plus stopwatch time. Matching
        ' _lastTickPlayheadTime to the playhead keeps the first tick from mistaking the start for
        ' a seek.
        playbackBaseTime = currentPlayheadTime
        _lastTickPlayheadTime = currentPlayheadTime
        playbackStopwatch.Restart()
        _fpsFrameCount = 0


        ' clipToDraw is always set here, because the stop branch has already returned and the
        ' empty case was rejected. Stills and solid colours need no decoder, so only the audio and
        ' the timer start.
        If clipToDraw.IsStillImage OrElse clipToDraw.IsSolidColor Then
            StartAudioPlayback()
            mediaPlaybackTimer.Start()
            isMediaPlaying = True
            btnPlayback_Timeline.Content = "■ 停止"
            btnstartPlayback_Timeline.Content = "■ 停止"
            Exit Sub
        End If

        Dim h As IntPtr = GetHandleForClip(clipToDraw)
        ' A zero handle means OpenMedia failed; the stopwatch keeps running but the timer never
        ' starts, so the playhead does not move.
        If h = IntPtr.Zero Then MessageBox.Show("動画再生の準備ができていません。一度シークしてください。") : Exit Sub
        ' 再生を始めるたびに動画トラックの音量・ミュートを送る (ルーラーやキーで移動した後も)
        SyncVideoVolume(True)

        ' A return of 0 counts as success. Any other value stops the clock and is shown as the
        ' error code.
        Dim result = MediaEngine.Play(h)
        If result = 0 Then
            StartAudioPlayback()
            mediaPlaybackTimer.Start()
            isMediaPlaying = True
            btnPlayback_Timeline.Content = "■ 停止"
            btnstartPlayback_Timeline.Content = "■ 停止"
        Else
            ' 失敗した場合は時間加算を停止
            playbackStopwatch.Stop()
            MessageBox.Show($"再生開始に失敗しました。エラーコード: {result}")
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the mix from scratch for the current playhead. It adds every audio clip and
    ''' read-aloud track already playing at that time. Clips that begin later are added by the tick
    ''' handler.
    ''' </summary>
    Private Sub StartAudioPlayback()
        StopAudioPlayback() ' 念のため停止

        For Each audioClip In projectData.Clips.OfType(Of AudioClip)
            ' A clip is included on the half-open range [start, start + duration), so one that
            ' ends exactly at the playhead is left out.
            If currentPlayheadTime >= audioClip.StartTime AndAlso currentPlayheadTime < audioClip.StartTime + audioClip.Duration Then
                AddAudioClipToMixer(audioClip)
            End If
        Next
        ' 読み上げ (テキストクリップの内部オーディオ) も同じく再生ヘッドにかかるものを加える
        For Each tc As TextClip In projectData.Clips.OfType(Of TextClip)()
            If tc.InternalAudio IsNot Nothing AndAlso currentPlayheadTime >= tc.InternalAudio.StartTime AndAlso currentPlayheadTime < tc.InternalAudio.StartTime + tc.InternalAudio.Duration Then AddYomiageToMixer(tc, tc.InternalAudio.FilePath)
        Next
    End Sub

    ''' <summary>
    ''' Creates one mixer input for an audio clip, seeked to the playhead. Calling it again for a
    ''' clip already in the mix does nothing, because _activeAudioReaders is checked first.
    ''' </summary>
    Private Sub AddAudioClipToMixer(aClip As AudioClip)
        Dim reader As AudioFileReader = Nothing
        Dim volumeProvider As VolumeSampleProvider = Nothing
        Try
            If _activeAudioReaders.ContainsKey(aClip.ClipID) Then Return

            ' そのクリップの背後にテキストクリップがあるか（音量を 1.0 に上書きすべきか）を判定
            Dim hasText = projectData.Clips.OfType(Of TextClip).Any(Function(tc) tc.StartTime < aClip.StartTime AndAlso (tc.StartTime + tc.Duration) > (aClip.StartTime + aClip.Duration))

            reader = New AudioFileReader(aClip.FilePath)
            ' The source position is the offset into the clip plus its source trim. Example:
            ' playhead 12 s, clip start 10 s, SourceStartTime 3 s gives 5 s. Zero or negative
            ' positions leave the reader at its start.
            Dim relativeTime = (currentPlayheadTime - aClip.StartTime) + aClip.SourceStartTime
            If relativeTime > 0 Then reader.CurrentTime = TimeSpan.FromSeconds(relativeTime)

            ' NAudioの型ツリーを外側（Mixer入力口）から見て、
            ' WdlResampling -> VolumeSampleProvider で統一する。
            ' VolumeSampleProviderを最後に持つことでMixerからの動的コントロールが可能。

            Dim sourceProvider As ISampleProvider = reader
            ' Mono becomes stereo so every input matches the mixer's two-channel format;
            ' resampling then converts to the mixer's 48 kHz.
            If reader.WaveFormat.Channels = 1 Then
                sourceProvider = New MonoToStereoSampleProvider(reader)
            End If

            Dim resampled = New WdlResamplingSampleProvider(sourceProvider, _mixer.WaveFormat.SampleRate)
            volumeProvider = New VolumeSampleProvider(resampled)

            ' VolumeProviderの音量：
            ' 1. 背後にテキストクリップがある場合は 1.0 に固定 (ミュート中のトラックは 0)
            ' 2. それ以外は音量設定とトラックのマスター音量を掛ける
            If hasText Then
                ' A muted track still silences the clip even when it is held at 1.0.
                volumeProvider.Volume = If(GetClipTrack(aClip).IsMuted, 0.0F, 1.0F)
            Else
                Dim track = GetClipTrack(aClip)
                ' Gain is clip volume times track master as a fraction. For example, 0.8 with a
                ' master of 50 gives 0.4, and a muted track gives 0 (as UpdateLiveAudioVolumes does,
                ' with the audio fade at the playhead). TrackIndex -1 selects the video track.
                volumeProvider.Volume = CSng(aClip.Volume * (track.MasterVolume / 100.0F) * GetAudioFadeMultiplier(aClip, currentPlayheadTime) * If(track.IsMuted, 0, 1))
            End If

            _mixer.AddMixerInput(volumeProvider)

            ' The three dictionaries share ClipID keys and are filled only after AddMixerInput
            ' succeeds. Any exception earlier leaves the clip unregistered and silent, and is
            ' reported below.
            _activeAudioReaders.Add(aClip.ClipID, reader)
            _activeAudioProviders.Add(aClip.ClipID, volumeProvider)
            _activeAudioTrackMap.Add(aClip.ClipID, aClip.TrackIndex)
        Catch ex As Exception
            ' NAudio の AddMixerInput は形式の合わない入力も加えてから例外を出すので、外してからリーダーを閉じる
            If volumeProvider IsNot Nothing Then _mixer.RemoveMixerInput(volumeProvider)
            If reader IsNot Nothing Then reader.Dispose()
            MessageBox.Show($"音声の再生に失敗しました: {aClip.FilePath}{Environment.NewLine}{ex.Message}")
        End Try
    End Sub


    ''' <summary>
    ''' Read-only view of the current selection; the Alt start in btnPlayback_Click uses its last
    ''' element.
    ''' </summary>
    Public ReadOnly Property SelectedClips As IEnumerable(Of TimelineClipBase)
        Get
            Return _selectedClips
        End Get
    End Property


    ''' <summary>
    ''' 再生中のクリップボリュームを更新する
    ''' </summary>
    ''' <param name="targetTrack"></param>
    Public Sub UpdateLiveAudioVolumes(targetTrack As TrackInfo)
        ' 1. もし変更されたのが動画トラックなら、VideoFormの音も更新する
        If targetTrack.TrackID = -1 Then
            ' Changes to the video track also reach the native decoder. That call is made even
            ' when the mixer has no inputs.
            SyncVideoVolume(True)
        End If

        ' A) Mixer入力中のオーディオクリップのボリュームを更新
        If _activeAudioProviders Is Nothing OrElse _activeAudioProviders.Count = 0 Then Return

        ' Audio clips store their TrackIndex in _activeAudioTrackMap, so the track is turned into
        ' the same index. The video track maps to -1, and other tracks to their position in
        ' projectData.Tracks.
        Dim trackIdx As Integer = If(targetTrack.TrackID = -1, -1, projectData.Tracks.IndexOf(targetTrack))
        If trackIdx = -2 Then Return

        ' クリップIDをコピーして列挙（実行中の変更に対応）
        For Each kvp In _activeAudioProviders.ToList()
            Dim cId = kvp.Key
            Dim provider = TryCast(kvp.Value, VolumeSampleProvider)

            ' targetTrack に所属するクリップの場合のみ更新対象
            If _activeAudioTrackMap.ContainsKey(cId) AndAlso _activeAudioTrackMap(cId) = trackIdx Then
                ' ローカルスコープのID変換を避けるため、現在のレコードからクリップを検索
                Dim clip = projectData.Clips.FirstOrDefault(Function(c) c.ClipID = cId)
                If clip IsNot Nothing Then
                    Dim fadeMult = GetAudioFadeMultiplier(clip, currentPlayheadTime)
                    ' Only audio clips carry their own volume; any other clip found under this ID
                    ' uses 1.0.
                    Dim baseVol = If(TypeOf clip Is AudioClip, DirectCast(clip, AudioClip).Volume, 1.0)
                    provider.Volume = CSng(baseVol * (targetTrack.MasterVolume / 100.0F) * fadeMult * If(targetTrack.IsMuted, 0, 1))
                End If
            End If
        Next

    End Sub


    ''' <summary>
    ''' テキストクリップのよみあげオーディオファイルのパスを返す
    ''' </summary>
    Private Function GetYomiageFilePath(tClip As TextClip) As String
        ' The path is <project folder>/<track ID>/<clip ID>Yomiage.mp3; for example, clip 12 on a
        ' track with ID 3 gives "3\12Yomiage.mp3" under the project folder.
        Dim track = projectData.Tracks(tClip.TrackIndex)
        Return IO.Path.Combine(projectFolderPath, track.TrackID.ToString(), tClip.ClipID & "Yomiage.mp3")
    End Function

    ''' <summary>
    ''' よみあげMP3をミキサーに追加する
    ''' </summary>
    Private Sub AddYomiageToMixer(tClip As TextClip, mp3Path As String)
        ' Same pipeline as AddAudioClipToMixer, keyed by the text clip's ID. It writes only the
        ' reader and provider maps, leaving the read-aloud out of track-volume updates.
        Dim reader As AudioFileReader = Nothing
        Dim volumeProvider As VolumeSampleProvider = Nothing
        Try
            ' すでに追加済みならスキップ
            If _activeAudioReaders.ContainsKey(tClip.ClipID) Then Return

            Dim txtTrack = If(tClip.TrackIndex <> -1, projectData.Tracks(tClip.TrackIndex), projectData.VideoTrack)
            ' よみあげはマスター・ミュート等は一旦無視（初期値通り 1.0f）

            reader = New AudioFileReader(mp3Path)

            ' 再生位置の解決
            Dim relativeTime = (currentPlayheadTime - tClip.StartTime) + 0.0
            If relativeTime > 0 Then reader.CurrentTime = TimeSpan.FromSeconds(relativeTime)

            ' モノラルは AddAudioClipToMixer と同じく 2ch にしてからミキサーの周波数に合わせる
            Dim sourceProvider As ISampleProvider = reader
            If reader.WaveFormat.Channels = 1 Then sourceProvider = New MonoToStereoSampleProvider(reader)
            Dim resampled = New WdlResamplingSampleProvider(sourceProvider, _mixer.WaveFormat.SampleRate)
            volumeProvider = New VolumeSampleProvider(resampled)


            volumeProvider.Volume = 1.0F ' よみあげの初期値


            _mixer.AddMixerInput(volumeProvider)
            _activeAudioReaders.Add(tClip.ClipID, reader)
            _activeAudioProviders.Add(tClip.ClipID, volumeProvider)
        Catch ex As Exception
            ' Same cleanup as for audio clips, so a failed read-aloud leaves no mixer input or
            ' open reader behind.
            If volumeProvider IsNot Nothing Then _mixer.RemoveMixerInput(volumeProvider)
            If reader IsNot Nothing Then reader.Dispose()
            MessageBox.Show($"読み上げ音声の再生に失敗しました: {mp3Path}{Environment.NewLine}{ex.Message}")
        End Try
    End Sub

    ' オーディオ再生を停止する処理（クリーンアップ）
    Private Sub StopAudioPlayback()
        ' 1. ミキサーの入力をすべて削除する
        If _mixer IsNot Nothing Then
            ' Removing every input leaves the mixer producing silence, so the output device keeps
            ' running between plays.
            _mixer.RemoveAllMixerInputs() ' NAudioの機能を呼び出し
        End If

        ' 2. 追加した全てのオーディオリーダーを破棄
        For Each reader In _activeAudioReaders.Values
            reader.Dispose()
        Next

        ' All three maps are cleared together so later calls to AddAudioClipToMixer and
        ' AddYomiageToMixer can register the same ClipIDs again.
        _activeAudioReaders.Clear()
        _activeAudioProviders.Clear()
        _activeAudioTrackMap.Clear()

    End Sub


    ''' <summary>
    ''' While playing, this button only stops, exactly like the play button. When stopped, it
    ''' rewinds to 0 and then starts through btnPlayback_Click.
    ''' </summary>
    Private Sub btnstartPlayback_Click(sender As Object, e As RoutedEventArgs)
        If isMediaPlaying Then
            btnPlayback_Click(Nothing, Nothing)
            Exit Sub
        End If

        ' 最初から再生
        currentPlayheadTime = 0.0
        currentViewStartTime = 0.0
        ' -1 makes the cached volume different from any real one, so the next volume change is
        ' sent even without force.
        _lastSentVideoVolume = -1.0
        SyncVideoVolume(True)
        ' 再生開始時に MediaEngine.SeekVideo(0) を呼ばない。内部でデコーダーの再生状態をリセットしてしまうため。
        UpdatePlayheadVisualPosition()
        DrawAllClips(False)

        ' 再生の開始は既存の btnPlayback_Click を呼び出して行う
        ' ただし、btnPlayback_Click に渡す引数は Nothing でOK
        RaiseEvent RenderRequested(Me, EventArgs.Empty)

        btnPlayback_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' 再生中、ストップウォッチから再生ヘッドを進めて描き直す。動画クリップの切り替え、途中から始まる音声の追加、終端での停止もここで行う
    ''' </summary>
    Private Sub MediaPlaybackTimer_Tick(sender As Object, e As EventArgs)
        ' The playhead is read before the clock update. A seek shows up as a mismatch against
        ' _lastTickPlayheadTime, which is saved only at the end of each tick.
        Dim prevTime As Double = currentPlayheadTime
        Dim prevClip As VideoClip = GetVideoClipAtTime(prevTime)
        ' 再生中のシーク (ルーラー、スライダー、キー、クリップのクリック) なら、その時刻から時計と音声ミックスをやり直す
        If currentPlayheadTime <> _lastTickPlayheadTime Then
            ' 再生していたデコーダーを止め、移動先のクリップは下の切り替えで再生する (終端より先なら止まるだけ)
            Dim playingClip As VideoClip = GetVideoClipAtTime(_lastTickPlayheadTime)
            ' The decoder of the clip that was playing before the seek is paused, not the one at
            ' the new position.
            If playingClip IsNot Nothing AndAlso Not playingClip.IsStillImage AndAlso Not playingClip.IsSolidColor Then MediaEngine.Pause(GetHandleForClip(playingClip))
            ' Clearing prevClip makes the clip-switch check below start the decoder of the seek
            ' target even when it is the same clip.
            prevClip = Nothing
            playbackBaseTime = currentPlayheadTime
            playbackStopwatch.Restart()
            StartAudioPlayback()
            _lastVideoUpdateTime = -1
        End If
        ' The playhead is computed from the base time and stopwatch, not by adding up tick
        ' intervals, so late or skipped ticks don't cause drift.
        currentPlayheadTime = playbackBaseTime + playbackStopwatch.Elapsed.TotalSeconds
        _lastTickPlayheadTime = currentPlayheadTime

        ' 最後の動画クリップの終わりで止める
        Dim videoClips = projectData.Clips.OfType(Of VideoClip)()
        ' The end of playback is the latest end among video clips; audio or text clips running
        ' past it are cut off there.
        Dim endTime As Double = If(videoClips.Any(), videoClips.Max(Function(v) v.StartTime + v.Duration), 0.0)
        If currentPlayheadTime >= endTime Then
            currentPlayheadTime = endTime
            ' The clamped playhead is kept, and this call sees isMediaPlaying = True and runs the
            ' stop branch.
            btnPlayback_Click(Nothing, Nothing)
            UpdatePlayheadVisualPosition()
            Exit Sub
        End If

        ' 次の動画クリップに入ったら、前のデコーダーを止めて次を再生する
        Dim nowClip As VideoClip = GetVideoClipAtTime(currentPlayheadTime)
        If nowClip IsNot prevClip Then
            If prevClip IsNot Nothing AndAlso Not prevClip.IsStillImage AndAlso Not prevClip.IsSolidColor Then MediaEngine.Pause(GetHandleForClip(prevClip))
            ' Still and solid-colour clips have no decoder, so moving into or out of them only
            ' starts or pauses the video clip on the other side.
            If nowClip IsNot Nothing AndAlso Not nowClip.IsStillImage AndAlso Not nowClip.IsSolidColor Then MediaEngine.Play(GetHandleForClip(nowClip))
            SyncVideoVolume(True)
        End If

        ' 再生中に始まった音声クリップと読み上げを加え、終わった音声クリップを外す
        For Each ac As AudioClip In projectData.Clips.OfType(Of AudioClip)()
            ' Starts are tested on the range (prevTime, now], so each start is caught by exactly
            ' one tick. Clips that end are removed as soon as the playhead reaches their end.
            If ac.StartTime > prevTime AndAlso ac.StartTime <= currentPlayheadTime Then AddAudioClipToMixer(ac)
            If currentPlayheadTime >= ac.StartTime + ac.Duration Then RemoveAudioFromMixer(ac.ClipID)
        Next
        For Each tc As TextClip In projectData.Clips.OfType(Of TextClip)()
            If tc.InternalAudio IsNot Nothing AndAlso tc.InternalAudio.StartTime > prevTime AndAlso tc.InternalAudio.StartTime <= currentPlayheadTime Then AddYomiageToMixer(tc, tc.InternalAudio.FilePath)
        Next

        ' 音声フェードは 1 フレームごとに (_lastVideoUpdateTime で間引いて) 各入力と動画の音量に掛け直す
        If currentPlayheadTime - _lastVideoUpdateTime >= 1.0 / timelineFrameRate Then
            _lastVideoUpdateTime = currentPlayheadTime
            UpdateLiveAudioVolumes(projectData.VideoTrack)
            For Each track As TrackInfo In projectData.Tracks
                UpdateLiveAudioVolumes(track)
            Next
        End If

        FastUpdateIndicators()

        ' プレビューはフレームが変わったときだけ描く
        Dim snapped As Double = SnapToFrame(currentPlayheadTime)
        ' Ticks within the same snapped frame return here, skipping both the render and the fps
        ' count.
        If snapped = _lastRenderedSnappedTime Then Exit Sub
        _lastRenderedSnappedTime = snapped
        RenderPreview()

        ' 1 秒ごとに描画フレームレートをステータスに出す
        _fpsFrameCount += 1
        If Not _fpsStopwatch.IsRunning Then _fpsStopwatch.Restart()
        If _fpsStopwatch.ElapsedMilliseconds >= 1000 Then
            Dim mainWin = TryCast(Window.GetWindow(Me), EditorWindow)
            ' Frames per second is frames counted divided by elapsed time; for example, 57 frames
            ' over 1,900 ms shows 30.0 fps.
            If mainWin IsNot Nothing Then mainWin.txtStatusMessage.Text = $"再生中 {_fpsFrameCount * 1000.0 / _fpsStopwatch.ElapsedMilliseconds:F1} fps"
            _fpsFrameCount = 0
            _fpsStopwatch.Restart()
        End If
    End Sub

    ''' <summary>
    ''' 再生用の音声出力。ミキサーは無音でも鳴らし続け、再生・停止は入力の追加・削除で行う
    ''' </summary>
    Private Sub InitAudioEngine()
        ' AddAudioClipToMixer が作る形式 (IEEE float ステレオ) に合わせる
        _mixer = New MixingSampleProvider(WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)) With {.ReadFully = True}
        ' The output is started once here and plays for the control's lifetime; ReadFully keeps
        ' the mixer supplying silence when it has no inputs.
        _wasapiOut = New WasapiOut()
        _wasapiOut.Init(_mixer)
        _wasapiOut.Play()
    End Sub

    ''' <summary>
    ''' ミキサーから 1 つの入力を外してリーダーを閉じる
    ''' </summary>
    Private Sub RemoveAudioFromMixer(clipID As Integer)
        ' Unknown IDs are ignored, so removing a clip that was never added or was already removed
        ' is harmless.
        If Not _activeAudioReaders.ContainsKey(clipID) Then Return
        _mixer.RemoveMixerInput(_activeAudioProviders(clipID))
        _activeAudioReaders(clipID).Dispose()
        _activeAudioReaders.Remove(clipID)
        _activeAudioProviders.Remove(clipID)
        _activeAudioTrackMap.Remove(clipID)
    End Sub

    ''' <summary>
    ''' クリップ用のネイティブハンドルを返す。クリップごとに開き、同じファイルのハンドルが上限に達したらプールのものを共用する
    ''' </summary>
    Private Function GetHandleForClip(v As VideoClip) As IntPtr
        ' Handles are cached per clip object, so two clips split from one file each get their own
        ' decoder until the file's pool is full.
        If activeClipHandles.ContainsKey(v) Then Return activeClipHandles(v)
        If Not fileHandlePool.ContainsKey(v.FilePath) Then fileHandlePool(v.FilePath) = New List(Of IntPtr)()
        Dim pool As List(Of IntPtr) = fileHandlePool(v.FilePath)
        Dim h As IntPtr = IntPtr.Zero
        ' Once a file has MaxOpenHandles handles, further clips share the first handle in the pool
        ' instead of opening a new one.
        If pool.Count >= MaxOpenHandles Then
            h = pool(0)
        ElseIf MediaEngine.OpenMedia(v.FilePath, h, 0, 1, 0) = 0 Then
            MediaEngine.InitializePlayback(h)
            pool.Add(h)
        Else
            ' Failures are not cached, so the next call for this clip tries to open the file
            ' again.
            Return IntPtr.Zero
        End If
        activeClipHandles(v) = h
        Return h
    End Function

    ''' <summary>
    ''' 時刻 t にある動画クリップが c か (GetVideoClipAtTime と同じ判定)
    ''' </summary>
    Private Function ClipMatchesTime(c As VideoClip, t As Double) As Boolean
        ' Matches by object reference against GetVideoClipAtTime, so an equal but different clip
        ' object returns False.
        Return GetVideoClipAtTime(t) Is c
    End Function

    ''' <summary>
    ''' 再生ヘッド位置の動画クリップに、動画トラックの音量・ミュートとクリップの音量・音声フェードを送る (変わったときだけ。force で必ず送る)
    ''' </summary>
    Public Sub SyncVideoVolume(force As Boolean)
        ' Still images and solid colours have no decoder and are skipped, so the cached last-sent
        ' volume is left alone.
        Dim v As VideoClip = GetVideoClipAtTime(currentPlayheadTime)
        If v Is Nothing OrElse v.IsStillImage OrElse v.IsSolidColor Then Return
        Dim track As TrackInfo = projectData.VideoTrack
        ' 例: クリップ 0.8、マスター 50 で 0.4、フェードの途中で半分なら 0.2。ミュート中は 0
        Dim vol As Double = If(track.IsMuted, 0.0, v.Volume * track.MasterVolume / 100.0 * GetAudioFadeMultiplier(v, currentPlayheadTime))
        If Not force AndAlso vol = _lastSentVideoVolume Then Return
        Dim h As IntPtr = GetHandleForClip(v)
        ' If the handle can't be opened, _lastSentVideoVolume is not updated, so the next call
        ' tries to send again.
        If h = IntPtr.Zero Then Return
        MediaEngine.SetVolume(h, vol)
        _lastSentVideoVolume = vol
    End Sub

    ''' <summary>
    ''' 音声フェードの倍率 (0～1)。MediaEngine.GetFadeMultiplier の音声版で、フレーム数は書き出しと同じ 30fps で秒にする
    ''' </summary>
    Private Function GetAudioFadeMultiplier(c As TimelineClipBase, t As Double) As Double
        ' Only audio and video clips have audio fades; any other clip type gets multiplier 1
        ' inside its range.
        Dim fadeInFrames As Integer = 0
        Dim fadeOutFrames As Integer = 0
        If TypeOf c Is AudioClip Then
            fadeInFrames = DirectCast(c, AudioClip).AudioFadeInFrames
            fadeOutFrames = DirectCast(c, AudioClip).AudioFadeOutFrames
        ElseIf TypeOf c Is VideoClip Then
            fadeInFrames = DirectCast(c, VideoClip).AudioFadeInFrames
            fadeOutFrames = DirectCast(c, VideoClip).AudioFadeOutFrames
        End If

        Dim relTime As Double = t - c.StartTime
        Dim mult As Double = 1.0
        ' Fade-in rises linearly over fadeInFrames / 30 seconds; for example, 15 frames = 0.5 s,
        ' so 0.25 s into the clip gives 0.5.
        If fadeInFrames > 0 AndAlso relTime < fadeInFrames / 30.0 Then mult = Math.Min(mult, relTime / (fadeInFrames / 30.0))
        ' Fade-out is measured from the clip end: duration 10 s and 30 frames (1 s), 9.5 s in
        ' gives 0.5. When both fades overlap, the smaller value wins.
        If fadeOutFrames > 0 AndAlso c.Duration - relTime < fadeOutFrames / 30.0 Then mult = Math.Min(mult, (c.Duration - relTime) / (fadeOutFrames / 30.0))
        ' Times before the clip start give a negative ratio, which is clamped to 0.
        Return Math.Max(0.0, mult)
    End Function

    ''' <summary>
    ''' 読み上げが有効でファイルがあれば、テキストクリップに内部オーディオを持たせ (再生中で範囲内ならミックスにも加える)、そうでなければ外す
    ''' </summary>
    Public Sub SyncInternalAudio(tClip As TextClip)
        If tClip.IsYomiageEnabled AndAlso tClip.HasYomiageFile Then
            Dim mp3Path As String = GetYomiageFilePath(tClip)
            ' The MP3 is opened only to read its length; the reader is closed at once, and
            ' playback later opens its own.
            Using reader As New AudioFileReader(mp3Path)
                ' The internal audio clip reuses the text clip's ClipID, so the mixer maps and
                ' RemoveAudioFromMixer use the same key for both.
                tClip.InternalAudio = New AudioClip With {.ClipID = tClip.ClipID, .FilePath = mp3Path, .StartTime = tClip.StartTime, .Duration = reader.TotalTime.TotalSeconds, .TrackIndex = tClip.TrackIndex}
            End Using
            If isMediaPlaying AndAlso currentPlayheadTime >= tClip.StartTime AndAlso currentPlayheadTime < tClip.StartTime + tClip.InternalAudio.Duration Then AddYomiageToMixer(tClip, mp3Path)
        Else
            tClip.InternalAudio = Nothing
            ' Removing the read-aloud also stops it if it is currently in the mix; if it isn't,
            ' the call does nothing.
            RemoveAudioFromMixer(tClip.ClipID)
        End If
    End Sub
#End Region

#Region "クリップヘッダー更新と情報表示"
    Public Sub FastUpdateIndicators()
        ' 1. プレイヘッドの座標更新
        If timelineContentGrid.ActualWidth <= 0 OrElse currentViewDuration <= 0 Then Exit Sub
        ' Maps time to pixels; for example, view start 0 s, duration 60 s, width 1200 px, playhead
        ' 30 s gives X = 600.
        Dim playheadX = ((currentPlayheadTime - currentViewStartTime) / currentViewDuration) * timelineContentGrid.ActualWidth

        ' 画面内に入ったら表示する
        If playheadContainer.Visibility <> Visibility.Visible AndAlso playheadX >= 0 AndAlso playheadX <= timelineContentGrid.ActualWidth Then
            ' This only makes the playhead visible; it is never hidden here when it leaves the
            ' view.
            playheadContainer.Visibility = Visibility.Visible
        End If
        playheadTransform.X = playheadX

        ' 2. 時間テキストの更新
        Dim totalDuration As Double = 0
        Dim videoClips = projectData.Clips.OfType(Of VideoClip)()
        If videoClips.Any Then totalDuration = videoClips.Max(Function(v) v.StartTime + v.Duration)
        ' シークスライダーはつかまれていない間、再生ヘッドと全長に合わせる
        If Not isPlayheadDragging Then sldVideoSeek_Timeline.Maximum = totalDuration : sldVideoSeek_Timeline.Value = currentPlayheadTime

        Dim currentTs = TimeSpan.FromSeconds(currentPlayheadTime)
        Dim totalTs = TimeSpan.FromSeconds(totalDuration)
        txtTimelineTimeDisplay.Text = String.Format("{0:hh\:mm\:ss\.fff}", currentTs)
        ' The second assignment sets the final text as "current / total", both as hh:mm:ss.fff
        ' with total equal to the last video clip end.
        txtTimelineTimeDisplay.Text = $"{currentTs:hh\:mm\:ss\.fff} / {totalTs:hh\:mm\:ss\.fff}"
    End Sub
#End Region

    ''' <summary>
    ''' Playback clock: the playhead equals playbackBaseTime plus elapsed time, and both are reset
    ''' on start and on any seek during play.
    ''' </summary>
    Private ReadOnly playbackStopwatch As New Stopwatch()
    Private playbackBaseTime As Double = 0.0 ' Stopwatchの開始時刻
    ''' <summary>
    ''' Compared at the start of each tick to spot seeks made by other code while playing.
    ''' </summary>
    Private _lastTickPlayheadTime As Double ' 再生タイマーが最後に置いた時刻 (違っていればシークされた)
    Private _rnd As New Random()

    ''' <summary>
    ''' Sentinel set at playback start; a tick renders only when its snapped time differs from this
    ''' value.
    ''' </summary>
    Private _lastRenderedSnappedTime As Double = -1
    Private _fpsFrameCount As Integer = 0
    ''' <summary>
    ''' Measures one-second windows for the fps readout; it is stopped and the count cleared when
    ''' playback stops.
    ''' </summary>
    Private _fpsStopwatch As New System.Diagnostics.Stopwatch()

    ''' <summary>
    ''' Stores the hash of the clip last decoded by RenderPreview; a change triggers a seek and
    ''' refreshes the cached size and bytes per pixel below.
    ''' </summary>
    Private _lastVideoClipID As Integer = 0
    Private _cachedVideoW As Integer = 0
    Private _cachedVideoH As Integer = 0
    Private _cachedVideoBpp As Integer = 0

End Class
End Namespace
