' Handles media assets dropped onto the timeline, and saves a full-resolution PNG of the
' composited frame. The drop handler turns the pointer X position into a frame-snapped time, then
' branches on the file extension. A video opens a native handle on a background thread and
' registers it in fileHandlePool and activeClipHandles. A video or a work-area image then repacks
' all VideoClips end to end from zero, while an image or audio file dropped on a matching track
' keeps its exact time. EnsureBuffer grows the shared unmanaged frame buffer to fit a handle's
' frame. The screenshot path swaps the clip's proxy handle for one opened on the source file,
' renders, copies the 1920x1080 BGRA result, and restores the handle in a Finally block.
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports NAudio.CoreAudioApi
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Effects.Effect
Imports System.Windows.Media.Media3D
Imports System.Windows.Threading
Imports System.Xml.Serialization
Imports System.IO

Namespace IxtaFen
Partial Public Class TimelineControl
    Inherits UserControl

    ''' <summary>
    ''' Acts only on the "VideoAsset" data format. The early Returns below leave e.Handled unset, so
    ''' only drops that reach the end are marked handled.
    ''' </summary>
    Private Async Sub Timeline_Drop(sender As Object, e As DragEventArgs)

        ' データがあり、動画クリップであることを確認
        If e.Data.GetDataPresent("VideoAsset") Then
            ' TryCast yields Nothing when the payload is not a MediaAsset, and the drop is then
            ' ignored.
            Dim droppedAsset = TryCast(e.Data.GetData("VideoAsset"), MediaAsset)
            If droppedAsset Is Nothing Then Return

            ' ドロップ位置のタイム計算
            Dim dropPosition = e.GetPosition(Me.timelineContentGrid)
            Dim width = Me.timelineContentGrid.ActualWidth
            ' ActualWidth is zero before layout, and dividing by it would give an infinite or NaN
            ' time.
            If width <= 0 Then Return

            ' Maps X linearly onto the visible time window. For example, a view from 10 s lasting
            ' 20 s with X=300 on a 600-pixel grid gives 10 + 0.5 × 20 = 20 s before SnapToFrame.
            Dim dropTime = SnapToFrame(Me.currentViewStartTime + (dropPosition.X / width) * Me.currentViewDuration)

            ' ドロップ位置にクリップがある場合、その「前」に配置する
            Dim existingClip = Me.projectData.Clips.OfType(Of VideoClip)().
                   FirstOrDefault(Function(c) dropTime >= c.StartTime AndAlso dropTime < c.GetEndTime())

            ' A drop inside a clip's [start, end) moves the time 0.01 s before that clip's start,
            ' so the later sort by StartTime places the new clip just before it. For example, with
            ' A at 0–5 and B at 5–8, a drop at 6 becomes 4.99, and the repack yields A at 0, the
            ' new clip at 5 and B pushed to 5 plus the new duration.
            If existingClip IsNot Nothing Then
                ' 既存のクリップにかぶっている場合、その開始時間の直前に設定
                ' (0.01秒引く、または厳密に prev.EndTime でも良いが、重なり判定がシビアになるためマージンを取る仕様を採用)
                dropTime = existingClip.StartTime - 0.01
                ' ※調整: "できればドロップ位置のすぐ左のクリップの最後に追加" 
                '  AddImageClipToTrack の内部ロジック(dropTime >= c.StartTime)により、
                '  既存クリップの開始位置を指定すれば「左隣の後ろ」に挿入され、後続が押し出される挙動になります。
            End If
            '----------------------------------------------------

            ' 拡張子チェック
            Dim ext = System.IO.Path.GetExtension(droppedAsset.FilePath).ToLower()
            ' The extension was lowercased, so matching ignores case. An extension in none of the
            ' three lists adds nothing but still marks the drop handled.
            Dim videoExts = {".mp4", ".mov", ".avi", ".mkv", ".wmv"}
            Dim imageExts = {".jpg", ".jpeg", ".png", ".bmp", ".gif", ".webp"}

            ' 1. 動画ファイルの場合
            Dim OrgWidth As Double = droppedAsset.OriginalWidth
            ' The asset's stored dimensions become the clip's Width/Height in every branch, rather
            ' than any size read back from the decoder.
            Dim OrgHeight As Double = droppedAsset.OriginalHeight


            ' The video branch must finish the waveform cache, open a handle and register it
            ' before the clip can be drawn.
            If videoExts.Contains(ext) Then

                '-------------------------------------------------------------------
                ' 【排他制御】 プロキシ生成中ならドロップをブロックする
                '-------------------------------------------------------------------
                If Not droppedAsset.IsProxyReady OrElse Not System.IO.File.Exists(droppedAsset.ProxyFilePath) Then
                    ' Blocks the drop until the proxy is flagged ready and exists on disk, so the
                    ' targetPath test at 83 normally picks the proxy.
                    MessageBox.Show("プロキシファイルの準備中です。完了してからドロップしてください。",
                                    "準備中", MessageBoxButton.OK, MessageBoxImage.Information)
                    Return ' クリップ追加をキャンセル
                End If
                '-------------------------------------------------------------------

                Dim WaveformFolder As String = System.IO.Path.Combine(projectFolderPath, "Temp")
                ' The file name alone could collide across folders, so the stable hash of the full
                ' path is appended. This keeps each source's waveform cache in its own file under
                ' the project's Temp folder.
                Dim uniqueHash As String = $"{System.IO.Path.GetFileNameWithoutExtension(droppedAsset.FilePath)}_{MediaEngine.GetStableHashCode(droppedAsset.FilePath)}"
                Dim waveformCacheFile As String = System.IO.Path.Combine(WaveformFolder, uniqueHash & ".waveform")

                ' Stays Zero until OpenMedia fills it in. The Catch uses this to decide whether a
                ' handle needs closing.
                Dim newHandle As IntPtr = IntPtr.Zero
                Try
                    ' Paired with ProgressFinished in the Finally, so the progress UI closes on
                    ' success, failure or a failed open.
                    RaiseEvent ProgressStarted("動画情報を解析中...")

                    ' キャッシュ生成完了を待機
                    Await Me.mediaEngine.CreateWaveformCacheAsync(droppedAsset.FilePath, waveformCacheFile, Nothing)

                    ' These are fallbacks kept if GetVideoInfo leaves them unchanged. With a 0
                    ' frame count, Duration becomes 0 at 30 fps.
                    Dim newFps As Double = 30.0
                    Dim newTotalFrames As Long = 0
                    Dim newWidth As Integer = 0
                    Dim targetPath As String = If(droppedAsset.IsProxyReady AndAlso IO.File.Exists(droppedAsset.ProxyFilePath),
                                                  droppedAsset.ProxyFilePath, droppedAsset.FilePath)

                    ' The native probe and open run on the thread pool to keep the UI responsive.
                    ' Info is read from the source file, but the handle opens targetPath.
                    Await Task.Run(Sub()
                                       Me.mediaEngine.GetVideoInfo(droppedAsset.FilePath, newFps, newTotalFrames, newWidth)
                                       Me.mediaEngine.OpenMedia(targetPath, newHandle, 0, 1, 0)
                                       Me.mediaEngine.InitializePlaybackOptimized(newHandle)
                                   End Sub)

                    ' A Zero handle means the open produced nothing, and the drop ends silently
                    ' with no clip and no message.
                    If newHandle <> IntPtr.Zero Then
                        ' Duration is frames ÷ fps, for example 300 / 30 = 10 s, with a 10 s
                        ' fallback when fps is not positive. Position 960,540 is the centre of the
                        ' 1920x1080 output used by the screenshot.
                        Dim newVideoClip As New VideoClip() With {
                                .StartTime = dropTime,
                                .TrackIndex = -1,
                                .FilePath = targetPath,
                                .OriginalFilePath = droppedAsset.FilePath,
                                .ThumbnailPath = droppedAsset.ThumbnailPath,
                                .FPS = newFps,
                                .TotalFrames = newTotalFrames,
                                .Duration = If(newFps > 0, CDbl(newTotalFrames) / newFps, 10.0),
                                .Width = OrgWidth,
                                .Height = OrgHeight,
                                .Position = New Point(960, 540), ' Default Center
                                .Scale = 1.0,
                                .Opacity = 1.0
                                    }

                        ' 新しいIDを発行して設定
                        newVideoClip.ClipID = GetNextAvailableClipID()

                        ' ★キャッシュからの高速読み込み
                        If System.IO.File.Exists(waveformCacheFile) Then
                            Dim wfBytes = System.IO.File.ReadAllBytes(waveformCacheFile)
                            ' The cache is read as raw 16-bit samples, so 2000 bytes yield 1000
                            ' Shorts via the BlockCopy.
                            Dim wfLen As Integer = wfBytes.Length \ 2
                            newVideoClip.WaveformData = New Short(wfLen - 1) {}
                            Buffer.BlockCopy(wfBytes, 0, newVideoClip.WaveformData, 0, wfBytes.Length)

                        End If

                        newVideoClip.ClipID = GetNextAvailableClipID()

                        ' The clip joins the project before the handle maps are filled, so a
                        ' failure after this line leaves the clip listed with its handle
                        ' unregistered.
                        Me.projectData.Clips.Add(newVideoClip)
                        'この動画ファイルに紐づくハンドルリストに追加
                        If Not Me.fileHandlePool.ContainsKey(newVideoClip.FilePath) Then
                            Me.fileHandlePool(newVideoClip.FilePath) = New List(Of IntPtr)()
                        End If
                        ' The pool keys on the clip's FilePath (the proxy path here). Each clip
                        ' that opens the same file adds its own handle to that list.
                        Me.fileHandlePool(newVideoClip.FilePath).Add(newHandle)
                        ' Once the handle is in activeClipHandles, the Catch no longer closes it,
                        ' because ownership has passed to the clip.
                        Me.activeClipHandles(newVideoClip) = newHandle 'このクリップは、このハンドルを使う

                        Dim videoClips = Me.projectData.Clips.OfType(Of VideoClip)().
                                OrderBy(Function(c) c.StartTime).ToList()

                        ' Repacking sorts every VideoClip, including stills, by StartTime and lays
                        ' them back to back from 0. This closes gaps and pushes later clips right
                        ' by the new clip's duration.
                        Dim currentTimeInsert As Double = 0.0
                        For Each c In videoClips
                            c.StartTime = currentTimeInsert
                            currentTimeInsert += c.Duration
                        Next

                        ' Read after the repack, so the playhead lands on the new clip's packed
                        ' start rather than the raw drop time.
                        Me.currentPlayheadTime = newVideoClip.StartTime
                        ' The shared frame buffer must be large enough for this handle's frame
                        ' before the render requested below.
                        EnsureBuffer(newHandle)
                        SelectClip(newVideoClip, False)
                        UpdatePlayheadVisualPosition()
                        btnSaveProject.IsEnabled = True
                        DrawAllClips(False)
                        RaiseEvent RenderRequested(Me, EventArgs.Empty)
                    End If

                Catch ex As Exception
                    ' クリップに渡る前に失敗したときは、開いたハンドルを閉じる
                    If newHandle <> IntPtr.Zero AndAlso Not Me.activeClipHandles.ContainsValue(newHandle) Then MediaEngine.CloseMedia(newHandle)
                    ' No handle is closed here once it reached activeClipHandles; the clip keeps
                    ' it.
                    MessageBox.Show($"動画追加エラー: {ex.Message}")
                Finally
                    RaiseEvent ProgressFinished()
                End Try

                ' 2. 画像ファイルの場合
            ElseIf imageExts.Contains(ext) Then

                ' ドロップ位置の Y 座標を取得
                Dim contentPosition = e.GetPosition(Me.waveformTrackGrid)

                ' 画像クリップの追加判定ロジックを修正
                If contentPosition.Y >= 0 AndAlso contentPosition.Y <= Me.waveformTrackGrid.ActualHeight Then

                    ' ★ワークエリア上への画像ドロップ処理

                    Dim newClip As New VideoClip() With {
        .IsStillImage = True,
        .TrackIndex = -1, ' -1はワークエリアを意味する
        .FilePath = droppedAsset.ThumbnailPath,
        .ThumbnailPath = droppedAsset.ThumbnailPath,
        .OriginalFilePath = droppedAsset.FilePath,
        .StartTime = dropTime,
        .Duration = AppSettings.DefaultClipDuration,
        .FPS = 30.0, ' デフォルト値など適切に設定
        .TotalFrames = 150,
        .Width = OrgWidth,
        .Height = OrgHeight,
        .Position = New Point(960, 540), ' 初期座標 (中央)
        .Scale = 1.0,
        .Opacity = 1.0
    }

                    ' 新しいIDを発行して設定
                    newClip.ClipID = GetNextAvailableClipID()

                    ' VideoTrack に追加
                    Me.projectData.Clips.Add(newClip)

                    ' 追加位置(左詰め)でビデオクリップ開始時間を再計算
                    ' 全ビデオクリップを取得
                    Dim videoClips = Me.projectData.Clips.OfType(Of VideoClip)().
      OrderBy(Function(c) c.StartTime).ToList()

                    ' 先頭から順に開始時間を詰める
                    Dim currentTimeInsert As Double = 0.0
                    ' Applies the same back-to-back repack as the video branch. A still dropped in
                    ' the waveform-track band joins the main VideoClip sequence with the default
                    ' clip duration.
                    For Each c In videoClips
                        c.StartTime = currentTimeInsert
                        currentTimeInsert += c.Duration
                    Next

                    ' 新しいプレイヘッド位置に移動
                    Me.currentPlayheadTime = newClip.StartTime

                    ' 新しいクリップを選択
                    SelectClip(newClip, False)

                    ' UI 更新と再描画をリクエスト
                    UpdatePlayheadVisualPosition()
                    ' Marks the project as changed, then redraws the timeline and asks the preview
                    ' to re-render.
                    btnSaveProject.IsEnabled = True
                    DrawAllClips(False)
                    RaiseEvent RenderRequested(Me, EventArgs.Empty)

                Else
                    ' 画像トラック上へのドロップ処理
                    Dim dropPos = e.GetPosition(Me.timelineContentGrid)
                    ' Recomputes the time from the raw pointer position, dropping the 0.01 s
                    ' adjustment, because image-track clips are not repacked.
                    Dim viewWidth = Me.timelineContentGrid.ActualWidth
                    If viewWidth > 0 Then

                        ' This is the same linear mapping and snap as at 31.
                        dropTime = SnapToFrame(Me.currentViewStartTime + (dropPos.X / viewWidth) * Me.currentViewDuration)

                        ' ドロップ先のトラックを判断
                        Dim targetTrack As TrackInfo = Nothing
                        ' The first Canvas tagged with a TrackInfo whose vertical extent contains
                        ' the pointer wins. If none matches, nothing is added.
                        For Each child As UIElement In Me.trackContentPanel.Children
                            Dim trackCanvas = TryCast(child, Canvas)
                            If trackCanvas Is Nothing OrElse trackCanvas.Tag Is Nothing Then Continue For
                            Dim posY = e.GetPosition(trackCanvas)
                            ' Allows 2 pixels beyond each edge, so drops on a track border still
                            ' count.
                            If posY.Y >= -2 AndAlso posY.Y <= trackCanvas.ActualHeight + 2 Then
                                targetTrack = CType(trackCanvas.Tag, TrackInfo)
                                Exit For
                            End If
                        Next

                        ' 画像トラック上のドロップか判定
                        If targetTrack IsNot Nothing AndAlso targetTrack.Type = TrackType.Image Then

                            ' The ImageClip keeps its exact drop time on the chosen track. Nothing
                            ' here checks for overlap with existing clips on that track.
                            Dim newImageClip As New ImageClip() With {
                                    .StartTime = dropTime,
                                    .Duration = AppSettings.DefaultClipDuration,
                                    .TrackIndex = Me.projectData.Tracks.IndexOf(targetTrack),
                                    .Position = New Point(960, 540),
                                    .Scale = 1.0,
                                    .Opacity = 1.0
                                    }

                            newImageClip.ClipID = GetNextAvailableClipID()
                            ' The drawn file is the asset's thumbnail path, while the source path
                            ' is kept separately in Content.
                            newImageClip.Content.FilePath = droppedAsset.ThumbnailPath
                            newImageClip.Content.OriginalFilePath = droppedAsset.FilePath
                            newImageClip.Content.Width = OrgWidth
                            newImageClip.Content.Height = OrgHeight

                            Me.projectData.Clips.Add(newImageClip)

                            ' The playhead goes to the unrepacked drop time, which is the clip's
                            ' actual start.
                            Me.currentPlayheadTime = dropTime
                            SelectClip(newImageClip, False)

                            UpdatePlayheadVisualPosition()
                            btnSaveProject.IsEnabled = True
                            DrawAllClips(False)
                            RaiseEvent RenderRequested(Me, EventArgs.Empty)
                        End If
                    End If
                End If

                ' -----------------------------------------------------------
                ' 3. オーディオファイルの場合
                ' -----------------------------------------------------------
            ElseIf {".mp3", ".wav", ".flac", ".m4a", ".aac"}.Contains(ext) Then

                ' 新しいオーディオクリップオブジェクトを作成
                ' ドロップ位置からタイムを計算
                ' e.GetPosition(Me.timelineContentGrid) でグリッド内の絶対座標を取得するのが安全です
                Dim dropPos = e.GetPosition(Me.timelineContentGrid)

                ' 幅で割って時間を求めるため、幅が0だと例外になる可能性があります（通常はありえませんが念のため）
                Dim viewWidth = Me.timelineContentGrid.ActualWidth
                ' Guards against the same zero-width division as at 29.
                If viewWidth > 0 Then

                    ' 時間計算と再生ヘッド補正
                    dropTime = SnapToFrame(Me.currentViewStartTime + (dropPos.X / viewWidth) * Me.currentViewDuration)


                    ' ドロップ先のサウンドトラックインデックスを判断する必要があります
                    Dim targetTrack As TrackInfo = Nothing
                    For Each child As UIElement In Me.trackContentPanel.Children 'サウンドトラックの方が高速
                        Dim trackCanvas = TryCast(child, Canvas)
                        If trackCanvas Is Nothing OrElse trackCanvas.Tag Is Nothing Then Continue For
                        Dim posY = e.GetPosition(trackCanvas)
                        ' Unlike the image branch, there is no edge tolerance: the pointer must
                        ' lie within 0..ActualHeight of the track canvas.
                        If posY.Y >= 0 AndAlso posY.Y <= trackCanvas.ActualHeight Then
                            targetTrack = CType(trackCanvas.Tag, TrackInfo)
                            Exit For
                        End If
                    Next

                    ' サウンドトラック上のドロップか判定
                    If targetTrack IsNot Nothing AndAlso targetTrack.Type = TrackType.Audio Then

                        ' Duration and waveform come from the asset. SourceStartTime 0 makes
                        ' playback start at the beginning of the file.
                        Dim newAudioClip As New AudioClip() With {
                                    .StartTime = dropTime,
                                    .Duration = droppedAsset.AudioDuration,
                                    .TrackIndex = Me.projectData.Tracks.IndexOf(targetTrack),
                                    .FilePath = droppedAsset.FilePath,
                                    .WaveformData = droppedAsset.WaveformData,
                                    .Volume = 1.0,
                                    .SourceStartTime = 0.0
                                    }

                        ' 新しいIDを発行して設定
                        newAudioClip.ClipID = GetNextAvailableClipID()

                        ' ※もし音量が小さい場合、データが正規化されていない可能性がありますが、
                        ' CreateWaveformAssetAsync で正規化しているので、大きな数値（1000台など）が入っているはずです。


                        ' クリップをサウンドリストに追加
                        Me.projectData.Clips.Add(newAudioClip)

                        ' 新しいプレイヘッド位置に移動
                        Me.currentPlayheadTime = dropTime
                        ' 新しいクリップを選択
                        SelectClip(newAudioClip, False)

                        ' UI 更新と再描画をリクエスト
                        UpdatePlayheadVisualPosition()
                        ' Unlike the video and image branches, no RenderRequested is raised after
                        ' an audio drop.
                        DrawAllClips(False)
                        ' 音声は UpdateClip を通らないので、ここで未保存状態にする
                        btnSaveProject.IsEnabled = True
                    End If

                End If
            End If
        End If
        ' Reached only when no early Return fired, including drops whose extension matched no
        ' list.
        e.Handled = True ' ドロップ処理を完了
    End Sub

    ''' <summary>
    ''' 動画フレームの受け取りバッファ (unmanagedBuffer) を、このハンドルの動画 1 フレーム (幅×高さ×bpp) が入る大きさに保つ
    ''' </summary>
    Private Sub EnsureBuffer(handle As IntPtr)
        ' The frame size is width × height × bytes per pixel, for example 1920 × 1080 × 4 =
        ' 8,294,400 bytes.
        Dim w As Integer, h As Integer, bpp As Integer
        MediaEngine.GetVideoInfo(handle, w, h, bpp, 0, 0)
        ' The buffer only grows. A smaller frame reuses the larger allocation, and
        ' bufferWidth/Height/Bpp then keep the values of the last reallocation.
        If w * h * bpp <= unmanagedBufferSize Then Return
        ' The old block is freed before the larger one is allocated, so the buffer is never held
        ' twice.
        If unmanagedBuffer <> IntPtr.Zero Then Marshal.FreeHGlobal(unmanagedBuffer)
        unmanagedBufferSize = w * h * bpp
        unmanagedBuffer = Marshal.AllocHGlobal(unmanagedBufferSize)
        bufferWidth = w : bufferHeight = h : bufferBpp = bpp
    End Sub

    ''' <summary>
    ''' Saves the PNG via TakeHighQualityScreenshotAsync. The button stays disabled for the whole
    ''' await.
    ''' </summary>
    Private Async Sub BtnScreenshot_Click(sender As Object, e As RoutedEventArgs)
        ' 1. 保存ダイアログ
        Dim sfd As New Microsoft.Win32.SaveFileDialog() With {
        .Filter = "PNG画像 (*.png)|*.png|すべてのファイル (*.*)|*.*",
        .Title = "高品質スクリーンショットを保存（オリジナル素材使用）"}

        Dim projectDirName As String = System.IO.Path.GetFileName(projectFolderPath)
        ' The default name is the project folder name plus the current time in yyyyMMdd_HHmmss
        ' form.
        sfd.FileName = $"{projectDirName}_{DateTime.Now:yyyyMMdd_HHmmss}.png"

        ' ShowDialog returns a nullable Boolean, so cancel (False or Nothing) skips everything.
        If sfd.ShowDialog() = True Then
            Try
                ' 対象のボタンを無効化（二重クリック防止）
                Me.btnScreenshot.IsEnabled = False

                ' 既存の画像メモリプーリングを全クリア
                MediaEngine.ClearCache()

                ' TakeHighQualityScreenshotAsync reports its own errors. The Catch here mainly
                ' covers ClearCache and anything thrown before the await.
                Await TakeHighQualityScreenshotAsync(sfd.FileName) ' 非同期実行

            Catch ex As Exception
                MessageBox.Show($"保存プロセスでエラーが発生しました: {ex.Message}", "エラー", MessageBoxButton.OK, MessageBoxImage.Error)
            Finally
                ' Re-enables the button on every path once the dialog was accepted.
                Me.btnScreenshot.IsEnabled = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Renders the current playhead frame at 1920x1080 with the topmost video clip drawn from its
    ''' source file, and writes it as a PNG.
    ''' </summary>
    Public Async Function TakeHighQualityScreenshotAsync(saveFilePath As String) As Task
        ' When playback is running, the playback button handler is invoked first, so the frame is
        ' captured from a still playhead.
        If isMediaPlaying Then btnPlayback_Click(Nothing, Nothing)
        RaiseEvent ProgressStarted("高品質スクリーンショットを生成中...")
        ' Lets the dispatcher process pending work so the progress UI appears before rendering
        ' begins.
        DoEventsWPF()

        Try
            ' 最上位クリップを取得
            ' VideoTrack が専用プロパティでなくなったため、Clipsリストから取得
            Dim capturedVideoClip = Me.projectData.Clips.OfType(Of VideoClip)().
            FirstOrDefault(Function(c) ClipMatchesTime(c, Me.currentPlayheadTime))

            ' キャッシュ破棄処理ループの後
            MediaEngine.SentImageIDs.Clear()

            Dim videoHandle As IntPtr = IntPtr.Zero
            Dim previewHandle As IntPtr = IntPtr.Zero
            ' This flag tells the inner Finally whether activeClipHandles was swapped and must be
            ' restored.
            Dim usesOriginal As Boolean = False
            Dim finalWidth As Integer = 1920
            Dim finalHeight As Integer = 1080
            ' 1920 × 1080 × 4 = 8,294,400 bytes of BGRA. The local buffer below shadows the field
            ' of the same name, so EnsureBuffer still manages the field separately.
            Dim bufferSize As Integer = finalWidth * finalHeight * 4

            ' ★アンマネージドメモリ（直接C++/Win32等とやり取りされるメモリ）を確保
            Dim unmanagedBuffer As IntPtr = Marshal.AllocHGlobal(bufferSize)

            Try
                ' オプションA (1): 映像フレーム抽出 (動画クリップの最上位のみ)
                If capturedVideoClip IsNot Nothing AndAlso Not capturedVideoClip.IsStillImage AndAlso Not capturedVideoClip.IsSolidColor Then
                    ' Uses the source file when one is recorded, and otherwise falls back to the
                    ' clip's own FilePath.
                    Dim filePath As String = If(String.IsNullOrEmpty(capturedVideoClip.OriginalFilePath),
                                               capturedVideoClip.FilePath,
                                               capturedVideoClip.OriginalFilePath)
                    ' A result of 0 means success. On any other result, the frame is rendered from
                    ' the existing proxy handle.
                    Dim openResult = MediaEngine.OpenMedia(filePath, videoHandle, 0, 1, 0)
                    If openResult = 0 Then
                        MediaEngine.InitializePlayback(videoHandle)
                        ' 動画レイヤーはこのハンドル (オリジナル素材) から描く。プレビュー用のハンドルは描いた後に戻す
                        usesOriginal = True
                        ' TryGetValue leaves previewHandle Zero when the clip had no handle, and
                        ' the Finally then removes the entry instead of restoring it.
                        activeClipHandles.TryGetValue(capturedVideoClip, previewHandle)
                        activeClipHandles(capturedVideoClip) = videoHandle
                        ' The source may be larger than the proxy, for example 3840 × 2160 × 4 =
                        ' 33,177,600 bytes, so the shared buffer may grow here.
                        EnsureBuffer(videoHandle)
                        _lastVideoClipID = 0 ' 大きさを読み直し、シークから描かせる
                    End If
                End If

                ' 全レイヤーを合成してフル解像度でレンダリング
                Await Me.Dispatcher.InvokeAsync(Sub()
                                                    ' Send priority runs the render ahead of other
                                                    ' queued UI work. The pixels are copied right after,
                                                    ' in the same dispatcher call, before anything else
                                                    ' can redraw.
                                                    RenderPreview()
                                                    ' 合成したメインバッファ (1920x1080 BGRA) を受け取る
                                                    MediaEngine.GetFramePixels(unmanagedBuffer, bufferSize)
                                                End Sub, DispatcherPriority.Send) ' レンダリング完了をUIスレッドで確保

                ' 合成結果 (BGRA) を PNG で保存
                Dim frameBmp = System.Windows.Media.Imaging.BitmapSource.Create(finalWidth, finalHeight, 96.0, 96.0, System.Windows.Media.PixelFormats.Bgra32, Nothing, unmanagedBuffer, bufferSize, finalWidth * 4)
                ' The stride is finalWidth × 4 = 7680 bytes per row, to match the 32-bit BGRA
                ' layout.
                Dim encoder As New System.Windows.Media.Imaging.PngBitmapEncoder()
                encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(frameBmp))
                ' FileMode.Create overwrites an existing file at the chosen path.
                Using fs As New FileStream(saveFilePath, FileMode.Create)
                    encoder.Save(fs)
                End Using
            Finally
                ' 失敗しても、再生用の状態を戻し、開いたハンドルとネイティブメモリを解放する
                ' 再生用の状態を戻す (次の描画はプロキシのハンドルで、大きさを読み直してシークから)
                If usesOriginal Then
                    ' Puts the proxy handle back, or removes the temporary entry, before closing
                    ' the source handle below.
                    If previewHandle <> IntPtr.Zero Then activeClipHandles(capturedVideoClip) = previewHandle Else activeClipHandles.Remove(capturedVideoClip)
                    ' Resetting again makes the next normal render re-read the proxy's size and
                    ' seek.
                    _lastVideoClipID = 0
                End If

                ' ファイルハンドルの解放
                If videoHandle <> IntPtr.Zero Then
                    ' Only the handle opened on the source file is closed; the proxy handle stays
                    ' owned by the clip.
                    MediaEngine.CloseMedia(videoHandle)
                End If

                ' ネイティブメモリの解放
                Marshal.FreeHGlobal(unmanagedBuffer)
            End Try

            ' Reached only when the inner block succeeded, so a failure skips this refresh and the
            ' success message.
            UpdateClip(False)

            MessageBox.Show("スクリーンショットを保存しました。" & vbCrLf & saveFilePath, "完了", MessageBoxButton.OK, MessageBoxImage.Information)

        Catch ex As Exception
            MessageBox.Show("スクリーンショット保存失敗: " & ex.Message, "エラー", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Runs even when saving fails, after the inner Finally has already restored handles
            ' and freed the buffer.
            ResetD2DConnection() ' ★D2DLayerCache と D2DTargetBitmap をリセット

            ' Pairs with the ProgressStarted at 379 on every path.
            RaiseEvent ProgressFinished()
        End Try
    End Function

End Class
End Namespace
