' Exports the project timeline in stages, either as an MP4 or as a FLAC audio file, using
' ffmpeg.exe child processes and the native MediaEngine renderer. For the MP4, the steps run in
' this order: ExportAudioOnlyAsync joins the video-track audio and generated silence into one
' FLAC, then MixAudioTracksAsync consolidates each audio track and amixes the result over that
' base. ExportVideoOnlyAsync then renders every frame on a worker thread, drawing on the timeline
' control's dispatcher and feeding raw frames to an encoder, and MergeVideoAndAudioAsync joins the
' two files. _stopRequested and _ffmpegProcess connect the stop button to whichever step is
' running. _originalHandles caches decode handles per file path until CloseAllOriginalHandles
' runs. The render engine is rebuilt for the export size and then restored to 1920x1080, so the
' preview has to be reconnected afterwards.
Imports Microsoft.Win32
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading

Namespace IxtaFen
Partial Public Class ExportWindow
    Private _projectData As TimelineProjectData
    Private _projectFolderPath As String
    Private _timelineControl As TimelineControl
    ''' <summary>
    ''' The ffmpeg process being awaited right now by RunFFmpegWithLoggingAsync or
    ''' MergeVideoAndAudioAsync, so the stop button can kill it. It is reset to Nothing as soon as
    ''' that process exits.
    ''' </summary>
    Private _ffmpegProcess As Process = Nothing
    ''' <summary>
    ''' Guards both Async Sub start handlers and the cancel button against re-entry while an export
    ''' is still in flight. Each handler's Finally block clears it.
    ''' </summary>
    Private _isExporting As Boolean = False
    ' 中止ボタンで立てるフラグ（フレームループと各工程が見る）
    Private _stopRequested As Boolean = False

    ' 分割した各レンダラーのインスタンス
    Private _textRenderer As New TextRenderer()
    Private _shapeRenderer As New ShapeRenderer()
    Private _tableRenderer As New TableRenderer()
    Private _imageRenderer As New ImageRenderer()

    ' 書き出し用のネイティブハンドル（OpenMediaで生成）
    Private _originalHandles As New Dictionary(Of String, IntPtr)()

    ' ログ出力用
    Private _exportLog As New StringBuilder()

    ' タイムラインと「シーケンス」を成立させるための状態変数
    Private _activeVClip As VideoClip = Nothing
    Private _lastClipPath As String = ""
    ''' <summary>
    ''' The -2 start value guarantees that the first request in GetOriginalFrameProper always seeks,
    ''' because frame 0 is not -2 + 1.
    ''' </summary>
    Private _lastTargetFrameNum As Long = -2
    Private _isCurrentClipEOF As Boolean = False
    Private _lastSuccessBmp As System.Windows.Media.Imaging.BitmapSource = Nothing

    Private _currentClipFrameCount As Long = 0

    ''' <summary>
    ''' Serialises calls to GetHandle made from inside the frame loop, because GetHandle reads and
    ''' writes the _originalHandles dictionary.
    ''' </summary>
    Private ReadOnly _handleLock As Object = New Object()
    Private _overlayCache As New Dictionary(Of String, Visual)()

    ''' <summary>
    ''' dbufferSize is maxW x maxH x 4 bytes. decPtr is the buffer of that size, allocated in
    ''' ExportVideoOnlyAsync and freed in that method's Finally block.
    ''' </summary>
    Private dbufferSize As Integer
    Private decPtr As IntPtr

    ''' <summary>
    ''' Cache of the current movie's width, height and bytes per pixel. RenderMovieSub refreshes it
    ''' only when lastCID, the clip object's hash, changes. btnStartExport_Click zeroes all four
    ''' before each video export, so the first movie clip always queries MediaEngine for its size.
    ''' </summary>
    Private lastCID As Integer = 0
    Private cW As Integer = 0
    Private cH As Integer = 0
    Private cBpp As Integer = 0
    ''' <summary>
    ''' Freed by the start handlers after export when it is not IntPtr.Zero, and then zeroed so it
    ''' cannot be freed twice.
    ''' </summary>
    Private unmanagedBufferPtr As IntPtr = IntPtr.Zero
    Private unmanagedBufferSize As Integer = 0

    ''' <summary>
    ''' Output frame size. It starts as landscape and is overwritten by ExportVideoOnlyAsync from
    ''' the orientation radio buttons. RenderSolidSub uses it as the size of the solid rectangle.
    ''' </summary>
    Private _targetW As Integer = 1920
    Private _targetH As Integer = 1080


    ''' <summary>
    ''' Keeps references to the project, its folder and the live timeline control; the text renderer
    ''' and the image path reuse that control's preview drawing. Buttons are wired in Loaded, after
    ''' the XAML elements exist.
    ''' </summary>
    Public Sub New(projectData As TimelineProjectData, projectPath As String, timelineControl As TimelineControl)
        InitializeComponent()
        _projectData = projectData
        _projectFolderPath = projectPath
        _timelineControl = timelineControl
        _textRenderer.SetTimelineControl(timelineControl)
        ' Add Loaded Event to set initial state
        AddHandler Loaded, AddressOf ExportWindow_Loaded
    End Sub

    ''' <summary>
    ''' Enables each hardware encoder option only when MainWindow detected it, greys out the
    ''' unavailable ones, preselects the encoder MainWindow judged best and fills in a default
    ''' output path.
    ''' </summary>
    Private Sub ExportWindow_Loaded(sender As Object, e As RoutedEventArgs)
        ' --- Initialize Hardware UI State ---
        rbNVENC.IsEnabled = MainWindow.HasNVENC
        rbNVENC.Foreground = If(MainWindow.HasNVENC, Brushes.White, Brushes.Gray)

        rbAMF.IsEnabled = MainWindow.HasAMF
        rbAMF.Foreground = If(MainWindow.HasAMF, Brushes.White, Brushes.Gray)

        rbQSV.IsEnabled = MainWindow.HasQSV
        rbQSV.Foreground = If(MainWindow.HasQSV, Brushes.White, Brushes.Gray)

        ' Select CPU by default if hardware is not detected, or auto-select best available
        rbCPU.IsEnabled = True

        ' For example, "h264_amf" checks rbAMF. Any other name, including an empty one, falls back
        ' to the CPU option, which later means libx264.
        Select Case MainWindow.OptimalEncoderName
            Case "h264_nvenc" : rbNVENC.IsChecked = True
            Case "h264_amf" : rbAMF.IsChecked = True
            Case "h264_qsv" : rbQSV.IsChecked = True
            Case Else : rbCPU.IsChecked = True
        End Select
        ' ------------------------------------

        ' --- Initialize Output Path from Settings
        Dim defaultOutDir As String = TimelineControl.AppSettings.DefaultExportPath
        ' Falls back to the project folder when the saved export folder is blank or no longer
        ' exists. A project folder named Demo therefore gives Demo.mp4 inside the chosen folder.
        If String.IsNullOrWhiteSpace(defaultOutDir) OrElse Not IO.Directory.Exists(defaultOutDir) Then
            defaultOutDir = _projectFolderPath
        End If

        ' 初期出力先をプロジェクト名.mp4にする
        Dim projectName = IO.Path.GetFileName(_projectFolderPath)
        txtOutputPath.Text = System.IO.Path.Combine(defaultOutDir, projectName & ".mp4")


        ' These three buttons are wired here by AddHandler, while the two start buttons use
        ' Handles clauses. A second Loaded event would attach these handlers a second time.
        AddHandler btnBrowse.Click, AddressOf btnBrowse_Click
        AddHandler btnCancel.Click, AddressOf btnCancel_Click
        AddHandler btnStopEncoding.Click, AddressOf btnStopEncoding_Click


    End Sub

    ''' <summary>
    ''' Seeds the dialog with the folder and file name currently in the text box. The text box
    ''' changes only when the user confirms the dialog.
    ''' </summary>
    Private Sub btnBrowse_Click(sender As Object, e As RoutedEventArgs)
        Dim sfd As New SaveFileDialog()
        sfd.Filter = "MP4 Video (*.mp4)|*.mp4"
        sfd.FileName = System.IO.Path.GetFileName(txtOutputPath.Text)
        sfd.InitialDirectory = IO.Path.GetDirectoryName(txtOutputPath.Text)
        If sfd.ShowDialog() Then
            txtOutputPath.Text = sfd.FileName
        End If
    End Sub
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        ' Closing is refused while an export runs, because the export still holds native handles
        ' and ffmpeg processes.
        If _isExporting Then Return
        Close()
    End Sub

    Private Sub btnStopEncoding_Click(sender As Object, e As RoutedEventArgs)
        ' The flag is set first so that the frame loop and RunFFmpegWithLoggingAsync both see it.
        ' The running ffmpeg is then killed, and any exception from Kill is swallowed because the
        ' process can exit between the HasExited check and the Kill call.
        _stopRequested = True
        If _ffmpegProcess IsNot Nothing AndAlso Not _ffmpegProcess.HasExited Then
            Try
                _ffmpegProcess.Kill()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Pushes a nested dispatcher frame that ends when a Background-priority callback runs. Work
    ''' already queued at higher priority is therefore processed before this returns.
    ''' </summary>
    Friend Shared Sub DoEventsWPF()
        Dim frame = New DispatcherFrame()
        System.Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, Sub(f As DispatcherFrame) f.Continue = False, frame)
        System.Windows.Threading.Dispatcher.PushFrame(frame)
    End Sub

#Region "Renderers adapted for Export (Using VideoClip)"

    ''' <summary>
    ''' Draws a solid-colour clip as shape type 0 on layer 0, covering the whole target size. Colour
    ''' bytes are scaled to the 0–1 range (R 255 becomes 1.0), and the clip opacity is multiplied by
    ''' the fade factor.
    ''' </summary>
    Private Sub RenderSolidSub(vClip As VideoClip, time_global As Double)
        Dim totalFade = GetFadeMultiplier(vClip, time_global)
        MediaEngine.DrawShapeFrame(0, 1, vClip.SolidColor.R / 255.0F, vClip.SolidColor.G / 255.0F, vClip.SolidColor.B / 255.0F, 1.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0, vClip.Position.X, vClip.Position.Y, _targetW, _targetH, vClip.Rotation, vClip.Scale, CSng(vClip.Opacity * totalFade), 0.0F, 0.0F, 0.0F, vClip.ClipID)
    End Sub

    ''' <summary>
    ''' Decodes the source frame for the current time and draws it on layer 0. lastNum is the last
    ''' frame number decoded on this handle; the caller keeps it per handle and passes it back in,
    ''' and the choice of decode call depends on it.
    ''' </summary>
    Private Sub RenderMovieSub(vClip As VideoClip, f_local As Long, time_global As Double, handle As IntPtr, ByRef lastNum As Long)

        If handle = IntPtr.Zero Then Exit Sub

        Dim res As Integer = 0
        Dim dummyTime As Double = 0
        ' Source frame index from the timeline time at the source's own FPS. With StartTime 10 s,
        ' SourceStartTime 2 s, time 12 s and FPS 60 it is (12 - 10 + 2) x 60 = 240.
        Dim targetFrame As Long = CLng((time_global - vClip.StartTime + vClip.SourceStartTime) * vClip.FPS)

        ' プレビュー描画と同じシーケンス制御
        Do
            ' Decode calls by distance: lastNum 239 and target 240 uses the sequential read,
            ' target 300 uses the fast-forward call, and target 100 (backwards) uses a seek.
            If targetFrame = lastNum + 1 Then
                res = MediaEngine.GetNextFrameSequential(handle, IntPtr.Zero, 0, dummyTime)
            ElseIf targetFrame > lastNum + 1 Then
                res = MediaEngine.GetFrameFastForward(handle, targetFrame, IntPtr.Zero, 0, dummyTime)
            Else
                res = MediaEngine.ExportSeek(handle, targetFrame, IntPtr.Zero, 0, dummyTime)
            End If

            ' Result 1 or 2 ends the loop. A negative result is answered with one seek, whose
            ' result is then final. Any other result makes the thread yield and retry the same
            ' call.
            If res = 1 OrElse res = 2 Then Exit Do
            If res < 0 Then
                res = MediaEngine.ExportSeek(handle, targetFrame, IntPtr.Zero, 0, dummyTime)
                Exit Do
            End If
            System.Threading.Thread.Yield()
        Loop

        ' Only result 1 records the new frame number, refreshes the cached size when the clip
        ' object changes, and prepares slot 0. Result 2 draws using the cached values without
        ' those steps.
        If res = 1 OrElse res = 2 Then
            Dim cID As Integer = vClip.GetHashCode()
            If res = 1 Then
                lastNum = targetFrame
                If cID <> lastCID Then
                    MediaEngine.GetVideoInfo(handle, cW, cH, cBpp, 0, 0)
                    lastCID = cID
                End If
                MediaEngine.PrepareSlot(0)
            End If

            Dim totalOp As Single = CSng(vClip.Opacity * GetFadeMultiplier(vClip, time_global))

            ' The source rectangle is the crop-adjusted size, never less than 1. For example, cW
            ' 1920 with CropLeft 100 and CropRight 20 gives a width of 1800.
            MediaEngine.DrawImageFrame(0, IntPtr.Zero, cID, 1, cW, cH, vClip.Width, vClip.Height, vClip.Position.X, vClip.Position.Y, vClip.Rotation, vClip.Scale, totalOp, cBpp, vClip.CropLeft, vClip.CropTop, Math.Max(1.0F, CSng(cW - vClip.CropLeft - vClip.CropRight)), Math.Max(1.0F, CSng(cH - vClip.CropTop - vClip.CropBottom)))
        End If
    End Sub

    ''' <summary>
    ''' Copies the whole image into a managed array on every frame, pins it for the native draw, and
    ''' releases the pin afterwards. The image ID is the path's hash, and bpp is bytes per pixel: a
    ''' 32-bit format gives 4, so the stride is w x 4.
    ''' </summary>
    Private Sub RenderStillSub(vClip As VideoClip, f_local As Long, time_global As Double)
        ' 静止画はプレビューの RenderImageToD2D と同じく、元画像のピクセルを固定して DrawImageFrame に渡す
        Dim imgPath As String = If(String.IsNullOrEmpty(vClip.OriginalFilePath), vClip.FilePath, vClip.OriginalFilePath)
        Dim bmp As System.Windows.Media.Imaging.BitmapSource = ImageRenderer.GetImageSource(imgPath)
        If bmp Is Nothing Then Exit Sub

        Dim bpp As Integer = bmp.Format.BitsPerPixel \ 8
        Dim w As Integer = bmp.PixelWidth
        Dim h As Integer = bmp.PixelHeight
        ' Sized for the whole image: 1920 x 1080 x 4 = 8,294,400 bytes for a 32-bit picture.
        Dim pixelBytes(h * w * bpp - 1) As Byte
        bmp.CopyPixels(pixelBytes, w * bpp, 0)
        Dim handle As GCHandle = GCHandle.Alloc(pixelBytes, GCHandleType.Pinned)

        ' クロップは元画像のピクセル単位（RenderMovieSub と同じ形）
        Dim totalOp As Single = CSng(vClip.Opacity * GetFadeMultiplier(vClip, time_global))
        MediaEngine.DrawImageFrame(0, handle.AddrOfPinnedObject(), imgPath.GetHashCode(), 0, w, h, vClip.Width, vClip.Height, vClip.Position.X, vClip.Position.Y, vClip.Rotation, vClip.Scale, totalOp, bpp, vClip.CropLeft, vClip.CropTop, Math.Max(1.0F, CSng(w - vClip.CropLeft - vClip.CropRight)), Math.Max(1.0F, CSng(h - vClip.CropTop - vClip.CropBottom)))

        handle.Free()
    End Sub

    ''' <summary>
    ''' Image clips go through the timeline control's own preview routine, with only the fade factor
    ''' worked out here.
    ''' </summary>
    Private Sub RenderImageSub(c As ImageClip, f_local As Long, time_global As Double, trackIdx As Integer)
        ' 画像クリップはプレビューと同じ描画処理を共用する
        _timelineControl.RenderImageToD2D(trackIdx, c, GetFadeMultiplier(c, time_global))
    End Sub


    ''' <summary>
    ''' The frame index is time at 30 fps plus ClipID; time 2.0 s with ClipID 5 gives 65.
    ''' FillOpacity is a transparency percentage, so 25 becomes an alpha of (100 - 25) / 100 = 0.75.
    ''' </summary>
    Private Sub RenderShapeSub(clip As ShapeClip, time As Double, trackIdx As Integer)
        Dim shape As ShapeObject = clip.Content
        Dim totalFade = GetFadeMultiplier(clip, time)

        Dim shapeFrameIdx As Integer = CInt(time * 30.0) + clip.ClipID

        MediaEngine.DrawShapeFrame(trackIdx, CInt(shape.ShapeType), shape.FillColor.R / 255.0F, shape.FillColor.G / 255.0F, shape.FillColor.B / 255.0F, CSng((100.0 - shape.FillOpacity) / 100.0), shape.BorderColor.R / 255.0F, shape.BorderColor.G / 255.0F, shape.BorderColor.B / 255.0F, CSng(shape.BorderThickness), CInt(shape.LineJoin), clip.Position.X, clip.Position.Y, shape.Width, shape.Height, clip.Rotation, clip.Scale, CSng(clip.Opacity * totalFade), shape.OptionValue1, shape.OptionValue2, shape.OptionValue3, shapeFrameIdx)
    End Sub

    ''' <summary>
    ''' The table renderer draws the table content straight to the D2D target, using clip opacity
    ''' times the fade factor.
    ''' </summary>
    Private Sub RenderTableSub(clip As TableClip, time_global As Double)
        Dim totalFade = GetFadeMultiplier(clip, time_global)
        _tableRenderer.DrawToD2D(clip.Content, clip.Opacity * totalFade, False)
    End Sub

    ''' <summary>
    ''' Builds one native text draw: it re-runs layout when needed, then fills the header, shadow
    ''' and base-shape structures and writes an unmanaged array with one entry per character. The
    ''' layout step supplies the absolute Export* coordinates that are read below.
    ''' </summary>
    Private Sub RenderTextSub(clip As TextClip, f_local As Long, time_global As Double)

        ' --- 再描画判定ロジック ---
        ' 1. アニメーション区間かどうか
        Dim f_current As Double = Math.Round((time_global - clip.StartTime) * 30.0)
        Dim f_total_frames = Math.Round(clip.Duration * 30.0)
        ' Positions are counted in 30 fps frames. With Duration 4 s (120 frames), AnimInDuration
        ' 15 and AnimOutDuration 15, frames 0–14 and 105–119 count as animation and are laid out
        ' again on every frame.
        Dim isInAnimation As Boolean = (f_current < clip.AnimInDuration) Or (f_current >= f_total_frames - clip.AnimOutDuration)

        Dim info = clip.GetInterpolatedState(time_global)
        Dim pBase As TextObject = info.Item1

        ' An empty text draws nothing, and this also avoids allocating a zero-length character
        ' array.
        If pBase.Characters.Count = 0 Then Return

        ' 描画コマンドはいかなる場合でも必ず発行する（テロップを消さないため）
        If isInAnimation OrElse pBase.NeedsLayout Then


            ' プロジェクト基準解像度 1920x1080 での配置計算を行い、絶対座標を確定させる
            _textRenderer.Render(pBase,
                                    1920.0, 1080.0,
                                    clip.AllContents(100))
        End If

        ' --- 【A】D2D描画用のテキストヘッダ(全体)の設定 ---
        ' DWriteのwrite_factory->CreateTextFormat用fontString、fontWeight値
        Dim font = GetResolvedFontInfo(pBase.DefaultFontFamily, FontWeight.FromOpenTypeWeight(pBase.DefaultFontWeight))

        Dim totalFade = GetFadeMultiplier(clip, time_global)
        Dim telopGloOpac As Single = CSng(clip.Opacity * totalFade)

        Dim headerInfo As New MediaEngine.D2D_TextHeader With {
           .CharCount = pBase.Characters.Count,
           .FontFamily = font.Item1,
           .FontSize = CSng(pBase.DefaultFontSize),
           .FontWeight = font.Item2,
           .FontStyle = 0,
           .Dpi = 96.0F,
           .GlobalPosX = 0.0F,
           .GlobalPosY = 0.0F,
           .GlobalRotation = CSng(pBase.Rotation),
           .GlobalPivotX = pBase.ExportGlobalPivotX,
           .GlobalPivotY = pBase.ExportGlobalPivotY,
           .GlobalOpacity = telopGloOpac,
            .GlobalKerning = CSng(pBase.GlobalKerning),
           .LineSpacing = CSng(pBase.LineSpacing),
           .LineHeight = CSng(pBase.LineHeight),
           .hAlign = CInt(pBase.HorizontalAlignment),
           .vAlign = CInt(pBase.VerticalAlignment),
           .txtAlign = CInt(pBase.TextAlignment),
           .IsLayoutIncludingDecoration = If(pBase.IsLayoutIncludingDecoration, 1, 0),
           .Dec1 = ConvertToD2DLayer(pBase.Decorations(0)),
           .Dec2 = ConvertToD2DLayer(pBase.Decorations(1)),
           .Dec3 = ConvertToD2DLayer(pBase.Decorations(2)),
           .Dec4 = ConvertToD2DLayer(pBase.Decorations(3)),
           .Dec5 = ConvertToD2DLayer(pBase.Decorations(4))}

        Dim shadowInfo As New MediaEngine.D2D_TextShadow With {
            .Enabled = If(pBase.IsShadowEnabled, 1, 0),
            .r = pBase.ShadowColor.R / 255.0F, .g = pBase.ShadowColor.G / 255.0F, .b = pBase.ShadowColor.B / 255.0F, .a = pBase.ShadowColor.A / 255.0F,
            .size = CSng(pBase.ShadowSize),
            .angle = CSng(pBase.ShadowAngle),
            .blur = CSng(pBase.ShadowBlur)
        }
        ' テキスト構造体にシャドウ構造体を格納し、ヘッダを完成
        headerInfo.Shadow = shadowInfo

        ' --- 【B】デコレーション・シェイプのベース設定（D2D_BaseSettings）を定義 ---
        Dim baseOption As AppClipboard.TelopBaseSettings = pBase.BaseSettings

        ' Opacity settings are stored as transparency percentages and inverted here; GlobalOpacity
        ' 20 becomes 0.8. Border alpha is always 1.
        Dim d2dBaseSettings As New MediaEngine.D2D_BaseSettings With {
            .IsVisible = If(baseOption.IsVisible, 1, 0),
            .GlobalOpacity = CSng((100.0 - baseOption.GlobalOpacity) / 100.0),
            .FillR = baseOption.FillColor.R / 255.0F, .FillG = baseOption.FillColor.G / 255.0F, .FillB = baseOption.FillColor.B / 255.0F,
            .FillA = CSng((100.0 - baseOption.FillOpacity) / 100.0),
            .BorderR = baseOption.BorderColor.R / 255.0F, .BorderG = baseOption.BorderColor.G / 255.0F, .BorderB = baseOption.BorderColor.B / 255.0F,
            .BorderA = 1.0F,
            .BorderThickness = CSng(baseOption.BorderThickness),
            .Shape = CInt(baseOption.Shape),
            .ShapeOption = CSng(baseOption.ShapeOption),
            .PadT = CSng(baseOption.PaddingTop),
            .PadB = CSng(baseOption.PaddingBottom),
            .PadL = CSng(baseOption.PaddingLeft),
            .PadR = CSng(baseOption.PaddingRight),
            .ExportBaseAbsX = baseOption.ExportBaseAbsX,
            .ExportBaseAbsY = baseOption.ExportBaseAbsY,
            .ExportBaseAbsW = baseOption.ExportBaseAbsW,
            .ExportBaseAbsH = baseOption.ExportBaseAbsH
        }
        ' 完成したテキストヘッダにベース設定値を付与する
        headerInfo.Base = d2dBaseSettings

        ' --- 3. 文字データ配列を組み立て、まとめてC++へ渡す ---
        Dim charSize As Integer = System.Runtime.InteropServices.Marshal.SizeOf(GetType(MediaEngine.D2D_CharData))
        ' Count x charSize bytes of unmanaged memory, released in Finally even when marshalling or
        ' drawing throws.
        Dim arrayPtr = Runtime.InteropServices.Marshal.AllocHGlobal(charSize * pBase.Characters.Count)

        Try
            For i As Integer = 0 To pBase.Characters.Count - 1
                Dim ch = pBase.Characters(i)
                Dim vChFont = GetResolvedFontInfo(ch.FontFamily, FontWeight.FromOpenTypeWeight(ch.FontWeight))
                Dim charInfo As New MediaEngine.D2D_CharData With {
                    .UnicodeChar = AscW(ch.Character),
                        .FontFamily = vChFont.Item1,
                        .FontSize = CSng(ch.FontSize),
                        .FontWeight = vChFont.Item2,
                        .FontStyle = 0,
                        .r = ch.ExportAbsR, .g = ch.ExportAbsG, .b = ch.ExportAbsB, .a = ch.ExportAbsA * telopGloOpac, ' 最後に全体透過度を掛ける
                        .posX = ch.ExportAbsPosX,
                        .posY = ch.ExportAbsPosY,
                        .centerX = ch.ExportAbsCenterX, .centerY = ch.ExportAbsCenterY,
                        .rotate = ch.ExportAbsRotation, .skew = CSng(ch.SkewAngle), .scaleX = ch.ExportAbsScaleX, .scaleY = ch.ExportAbsScaleY,
                        .kerning = CSng(ch.Kerning),
                        .offsetX = CSng(ch.Offset.X), .offsetY = CSng(ch.Offset.Y)}

                ' Each struct goes to its own offset: character i starts i x charSize bytes into
                ' the block. fDeleteOld is False because the memory is newly allocated.
                Runtime.InteropServices.Marshal.StructureToPtr(charInfo, New IntPtr(arrayPtr.ToInt64() + (i * charSize)), False)
            Next

            ' 全体ヘッダ、配列データ全体をC++レイヤーへ発行
            MediaEngine.DrawTextLayer(headerInfo, arrayPtr)
        Finally
            Runtime.InteropServices.Marshal.FreeHGlobal(arrayPtr)
        End Try

    End Sub

#End Region

    ' --- ユーティリティ ---
    Private Function GetResolvedFontInfo(family As System.Windows.Media.FontFamily, weight As System.Windows.FontWeight) As (String, Integer)
        ' Works out the family name passed to DirectWrite. It prefers the Japanese Win32 family
        ' name, then the English one, then the first name available, and then strips a trailing
        ' weight word, so "Example Bold" becomes "Example". The weight is returned as an OpenType
        ' value. On any exception a message box is shown and the name reached so far is returned.
        Dim faceName As String = family.Source
        Dim weightVal As Integer = weight.ToOpenTypeWeight()
        Try
            Dim tf As New Typeface(family, FontStyles.Normal, weight, FontStretches.Normal)
            Dim gtf As GlyphTypeface = Nothing
            If tf.TryGetGlyphTypeface(gtf) Then
                Dim names = gtf.Win32FamilyNames
                Dim jp = System.Globalization.CultureInfo.GetCultureInfo("ja-jp")
                Dim en = System.Globalization.CultureInfo.GetCultureInfo("en-us")
                If names.ContainsKey(jp) Then
                    faceName = names(jp)
                ElseIf names.ContainsKey(en) Then
                    faceName = names(en)
                ElseIf names.Count > 0 Then
                    faceName = names.Values.ElementAtOrDefault(0)
                End If
            End If
            ' Suffixes are checked in this order, and each match shortens the name before the next
            ' check. The leading space stops " Bold" from matching the end of "SemiBold".
            Dim suffixes = New String() {" Ultra", " Black", " Heavy", " Bold", " SemiBold", " Light", " Thin", " Regular", " Medium"}
            For Each suffix In suffixes
                If faceName.EndsWith(suffix, StringComparison.OrdinalIgnoreCase) Then
                    faceName = faceName.Substring(0, faceName.Length - suffix.Length).Trim()
                End If
            Next
        Catch ex As Exception
            MessageBox.Show("""GetResolvedFontInfo failed: " & ex.Message)
        End Try
        Return (faceName, weightVal)
    End Function

    ''' <summary>
    ''' Returns a zeroed 128-byte UTF-16LE buffer. At most 126 bytes are copied, so the last two
    ''' bytes always stay zero as a terminator. A 70-character string (140 bytes) is cut to 63
    ''' characters. Null or empty input returns the zeroed buffer.
    ''' </summary>
    Private Function StringToUtf16Buffer128(ByVal src As String) As Byte()
        Dim tmp(127) As Byte
        If String.IsNullOrEmpty(src) Then Return tmp
        Dim d = System.Text.Encoding.Unicode.GetBytes(src)
        Dim len = Math.Min(d.Length, 126) ' 文字数制限（終端 \0 のため 2byte 分空ける）
        Array.Copy(d, 0, tmp, 0, len)
        Return tmp
    End Function

    ''' <summary>
    ''' Outline decorations map to 1 and every other type maps to 0. Alpha is fixed at 1, and the
    ''' colour bytes are scaled to 0–1.
    ''' </summary>
    Private Function ConvertToD2DLayer(layer As DecorationLayer) As MediaEngine.D2D_DecorationLayer
        Return New MediaEngine.D2D_DecorationLayer() With {
            .Type = If(layer.Type = DecorationType.Outline, 1, 0), ' 0:Filled, 1:Outline
            .r = layer.Color.R / 255.0F, .g = layer.Color.G / 255.0F, .b = layer.Color.B / 255.0F, .a = 1.0F,
            .size = CSng(layer.Size)
        }
    End Function

    ''' <summary>
    ''' Decodes into the caller's buffer. It seeks when the path changed or the frame does not
    ''' directly follow the last one, and otherwise reads sequentially, falling back to a seek on a
    ''' negative result. status reports which of the three paths ran.
    ''' </summary>
    Private Function GetOriginalFrameProper(vClip As VideoClip, time As Double, bufferPtr As IntPtr, bufferSize As Integer, ByRef status As String) As Integer
        Dim currentPath = If(String.IsNullOrEmpty(vClip.OriginalFilePath), vClip.FilePath, vClip.OriginalFilePath)
        Dim handle = GetHandle(currentPath)
        Dim frameNum As Long = CLng((time - vClip.StartTime + vClip.SourceStartTime) * vClip.FPS)
        Dim dummy As Double = 0

        If currentPath <> _lastClipPath OrElse frameNum <> _lastTargetFrameNum + 1 Then
            status = "SEEK"
            Return MediaEngine.ExportSeek(handle, frameNum, bufferPtr, bufferSize, dummy)
        Else
            status = "NEXT"
            Dim res = MediaEngine.GetNextFrameSequential(handle, bufferPtr, bufferSize, dummy)
            If res < 0 Then
                status = "RETRY"
                Return MediaEngine.ExportSeek(handle, frameNum, bufferPtr, bufferSize, dummy)
            End If
            Return res
        End If
    End Function

    ''' <summary>
    ''' Opens each path once, starts playback on it and caches the handle. A path whose OpenMedia
    ''' call returns nonzero is not stored, so the lookup below throws KeyNotFoundException for it.
    ''' </summary>
    Private Function GetHandle(path As String) As IntPtr
        If Not _originalHandles.ContainsKey(path) Then
            Dim h As IntPtr
            If MediaEngine.OpenMedia(path, h, 32, 1, 0) = 0 Then
                MediaEngine.InitializePlayback(h)
                _originalHandles(path) = h
            End If
        End If
        Return _originalHandles(path)
    End Function

    ''' <summary>
    ''' Posts to the dispatcher at Background priority, so worker threads and ffmpeg output
    ''' callbacks can call it. Progress is (f + 1) / total x 100; f 29 with total 300 gives 10%. A
    ''' total of 0 shows 0.
    ''' </summary>
    Private Sub UpdateStatusUI(f As Integer, total As Integer, status As String)
        Me.Dispatcher.BeginInvoke(Sub()
                                      pbExportProgress.Value = If(total > 0, ((f + 1) / total) * 100, 0)
                                      txtProgressStatus.Text = status
                                      txtProgressDetail.Text = $"Step Progress: {f + 1} / {total}"
                                  End Sub, DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' Fade frames are converted to seconds at 30 fps, and the lower of the fade-in and fade-out
    ''' ramps wins. With FadeInFrames 15 (0.5 s) and relTime 0.25 the result is 0.5. With
    ''' FadeOutFrames 30, Duration 5 and relTime 4.5, the remaining 0.5 s also gives 0.5. Negative
    ''' values are clamped to 0.
    ''' </summary>
    Private Function GetFadeMultiplier(vClip As VisualClip, currentTime As Double) As Double
        Dim relTime = currentTime - vClip.StartTime
        Dim fadeMult As Double = 1.0
        Dim fps As Double = 30.0

        ' フェードイン
        If vClip.FadeInFrames > 0 Then
            Dim fadeInDur = vClip.FadeInFrames / fps
            If relTime < fadeInDur AndAlso fadeInDur > 0 Then
                fadeMult = Math.Min(fadeMult, relTime / fadeInDur)
            End If
        End If

        ' フェードアウト
        If vClip.FadeOutFrames > 0 Then
            Dim fadeOutDur = vClip.FadeOutFrames / fps
            Dim remTime = vClip.Duration - relTime
            If remTime < fadeOutDur AndAlso fadeOutDur > 0 Then
                fadeMult = Math.Min(fadeMult, remTime / fadeOutDur)
            End If
        End If

        Return Math.Max(0.0, fadeMult)
    End Function

    ''' <summary>
    ''' Closes every cached decode handle and empties the cache, so the next GetHandle call reopens
    ''' the file.
    ''' </summary>
    Private Sub CloseAllOriginalHandles()
        For Each h In _originalHandles.Values
            MediaEngine.CloseMedia(h)
        Next
        _originalHandles.Clear()
    End Sub

    Private Class PreparedClip
        Public Property Handle As IntPtr
        Public Property Buffer As IntPtr
        Public Property IsReady As Boolean = False
    End Class

    ''' <summary>
    ''' Full MP4 export, run in order: base audio, audio mix, silent video render, then merge. A
    ''' cancellation is reported separately from other errors, and Finally restores the UI whatever
    ''' happens.
    ''' </summary>
    Private Async Sub btnStartExport_Click(sender As Object, e As RoutedEventArgs) Handles btnStartExport.Click
        If _isExporting Then Return
        'D2Dキャッシュクリア
        MediaEngine.SentImageIDs.Clear()

        '１．上書き確認
        '同名ファイルが同じフォルダにすでに存在している場合、確認ウィンドウを出す
        Dim outPath = txtOutputPath.Text
        If File.Exists(outPath) Then
            Dim result = MessageBox.Show("同名の動画ファイルが既に存在します。上書きしますか？",
                                         "動画ファイル：上書き確認",
                                         MessageBoxButton.YesNo,
                                         MessageBoxImage.Warning)
            If result = MessageBoxResult.No Then
                Return
            End If
        End If

        '２．基本設定
        _isExporting = True
        ' Reset before every run, so a stop requested during an earlier export does not cancel
        ' this one.
        _stopRequested = False
        '2.1.書き出し中のプログレスオーバレイを表示する
        ExportProgressOverlay.Visibility = Visibility.Visible
        ' 2.2.キャンセルボタンと開始ボタンを無効にする
        btnCancel.IsEnabled = False
        btnStartExport.IsEnabled = False
        ' 2.3.ルーラー位置設定解除
        _timelineControl.waku = -1

        '３．一時フォルダおよびさまざまなパスの用意（音声は一本化）
        Dim tempDir As String = IO.Path.Combine(_projectFolderPath, "Temp")
        ' All intermediates live in the project's Temp folder. ExportAudioOnlyAsync creates its
        ' parts folder with Directory.CreateDirectory, which also creates Temp itself, so the
        ' audio step must come first.
        Dim tempVideoPath As String = IO.Path.Combine(tempDir, "temp_video.mp4")
        Dim tempAudioPath As String = IO.Path.Combine(tempDir, "temp_audio.flac")

        Try
            Dim sw As New System.Diagnostics.Stopwatch()
            sw.Start()


            ' ステップ0: 動画トラックの音声を一本化して書き出し
            Dim tempBaseAudio = System.IO.Path.Combine(tempDir, "temp_base_audio.flac")
            Dim tempFinalAudio = IO.Path.Combine(tempDir, "temp_final_audio.flac")
            Await ExportAudioOnlyAsync(tempBaseAudio, tempDir)
            'ステップ 0.5: 音声トラックをミックス
            Await MixAudioTracksAsync(tempBaseAudio, tempFinalAudio)

            ' 事前にメモリキャッシュをクリアする
            lastCID = 0
            cW = 0
            cH = 0
            cBpp = 0
            MediaEngine.SentImageIDs.Clear()
            MediaEngine.ClearCache()

            ' ステップ1: 一時動画ファイルの書き出し
            Await ExportVideoOnlyAsync(tempVideoPath)

            ' ステップ2: オーディオとビデオのマージ
            Await MergeVideoAndAudioAsync(tempVideoPath, tempFinalAudio, outPath)


            ' クリーンアップ：描画用バッファ解放
            If unmanagedBufferPtr <> IntPtr.Zero Then Marshal.FreeHGlobal(unmanagedBufferPtr) : unmanagedBufferPtr = IntPtr.Zero
            ' クリーンアップ：全ハンドル解放
            CloseAllOriginalHandles()

            sw.Stop()

            ' Used only for the report. The end time at 30 fps gives the frame count; for example,
            ' 60 s gives 1800 frames, and 30 s elapsed gives 60 FPS.
            Dim maxEndTime As Double = 0
            If _projectData.Clips.Any() Then
                maxEndTime = _projectData.Clips.OfType(Of VideoClip).Max(Function(v) v.StartTime + v.Duration)
            End If

            Dim expectedFrameCount As Double = maxEndTime * 30.0 ' 30fps
            Dim elapsedTotalSeconds As Double = sw.Elapsed.TotalSeconds
            ' FPSを算出 (0除算防止のため、時間が0ならFPSも0とする)
            Dim avgFps As Double = If(elapsedTotalSeconds > 0, expectedFrameCount / elapsedTotalSeconds, 0.0)

            ' レポート表示用テキストの組み立て
            Dim report As String = $"書き出しが完了しました。{vbCrLf}{vbCrLf}" &
                                   $"合計時間: {elapsedTotalSeconds:F2} 秒{vbCrLf}" &
                                   $"平均速度: {avgFps:F2} FPS"

            MessageBox.Show(report, "完了", MessageBoxButton.OK, MessageBoxImage.Information)
            ' The video step rebuilt the render engine, so the timeline preview has to reconnect
            ' before the window closes.
            _timelineControl.ResetD2DConnection()

            ' 完了後のフォルダを開く
            If TimelineControl.AppSettings.OpenFolderAfterExport Then
                Dim outFolder = System.IO.Path.GetDirectoryName(outPath)
                If Directory.Exists(outFolder) Then Process.Start("explorer.exe", outFolder)
            End If

            Me.Close()

        Catch ex As OperationCanceledException
            ' 中止ボタンで止めた場合
            _timelineControl.ResetD2DConnection()
            ' A stop from any step ends up here as OperationCanceledException, after the preview
            ' has been reconnected.
            MessageBox.Show("書き出しを中止しました。", "中止", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            ' Overwrites a single error log in the project folder with the message and stack trace
            ' before telling the user.
            File.WriteAllText(System.IO.Path.Combine(_projectFolderPath, "Export_FATAL_Error.log"), $"[FATAL] {DateTime.Now}{vbCrLf}{ex.Message}{vbCrLf}{ex.StackTrace}")
            ' 映像の工程以降で失敗すると描画エンジンは作り直されているので、失敗時もプレビューをつなぎ直す
            _timelineControl.ResetD2DConnection()
            MessageBox.Show($"書き出し中にエラーが発生しました: {ex.Message}")
        Finally
            ' Runs on success, cancel and error alike, so the ruler position and both buttons are
            ' always restored.
            _timelineControl.waku = 0
            _isExporting = False
            ExportProgressOverlay.Visibility = Visibility.Collapsed
            btnCancel.IsEnabled = True
            btnStartExport.IsEnabled = True
        End Try
    End Sub


    '-----------------------------------------------------------------------------------
    ' 音声だけを書き出し
    '-----------------------------------------------------------------------------------
    Private Async Sub btnStartAudioExport_Click(sender As Object, e As RoutedEventArgs) Handles btnStartAudioExport.Click
        ' Audio-only export. It writes a FLAC next to the chosen MP4 path and skips the video
        ' render and the merge entirely.
        If _isExporting Then Return

        _isExporting = True
        _stopRequested = False
        MediaEngine.SentImageIDs.Clear()

        ExportProgressOverlay.Visibility = Visibility.Visible
        btnCancel.IsEnabled = False
        btnStartExport.IsEnabled = False

        'D2Dキャッシュクリア
        MediaEngine.SentImageIDs.Clear()

        ' 1.3.ルーラー位置設定解除
        _timelineControl.waku = -1

        ' 2. パスの設定
        Dim inputOutputPath = txtOutputPath.Text
        Dim tempDir As String = IO.Path.Combine(_projectFolderPath, "Temp")
        Dim tempVideoPath As String = IO.Path.Combine(tempDir, "temp_video.mp4")
        Dim tempAudioPath As String = IO.Path.Combine(tempDir, "temp_audio.flac")

        ' 2.3. 同名の音声ファイルが同じフォルダにすでに存在している場合、確認ウィンドウを出す
        Dim outPathAudio = IO.Path.ChangeExtension(inputOutputPath, "flac")
        ' The output is the MP4 path with a .flac extension, so Demo.mp4 becomes Demo.flac.
        ' Answering No restores the UI by hand, because the Try/Finally has not started yet.
        If File.Exists(outPathAudio) Then
            Dim result = MessageBox.Show("同名の音声ファイルが既に存在します。上書きしますか？",
                                         "音声ファイル：上書き確認",
                                         MessageBoxButton.YesNo,
                                         MessageBoxImage.Warning)
            If result = MessageBoxResult.No Then
                _isExporting = False
                _timelineControl.waku = 0
                ExportProgressOverlay.Visibility = Visibility.Collapsed
                btnCancel.IsEnabled = True
                btnStartExport.IsEnabled = True
                Return
            End If
        End If

        Try
            Dim tempBaseAudio = System.IO.Path.Combine(tempDir, "temp_base_audio.flac")
            Dim tempFinalAudio = IO.Path.Combine(tempDir, "temp_final_audio.flac")
            ' オーディオトラックを含めない設定なら動画トラックの音声だけを書き出し、含める設定ならミックスする
            If Not audioTrackExport.IsChecked Then
                ' When unchecked, the video-track audio is written straight to the final file.
                ' When checked, it goes to a temporary base file and is mixed with the audio
                ' tracks into the final file.
                Await ExportAudioOnlyAsync(outPathAudio, tempDir)
            Else
                Await ExportAudioOnlyAsync(tempBaseAudio, tempDir)
                Await MixAudioTracksAsync(tempBaseAudio, outPathAudio)
            End If

            ' クリーンアップ：描画用バッファ解放
            If unmanagedBufferPtr <> IntPtr.Zero Then Marshal.FreeHGlobal(unmanagedBufferPtr) : unmanagedBufferPtr = IntPtr.Zero
            ' クリーンアップ：全ハンドル解放
            CloseAllOriginalHandles()

            ' （エラー時は無視）TEMPファイルを念のため削除（音声のみ）
            Try
                ' Cleanup errors are ignored so a locked temporary file cannot turn a finished
                ' export into a failure.
                If File.Exists(tempAudioPath) Then File.Delete(tempAudioPath)
                Dim partsDir As String = IO.Path.Combine(tempDir, "audio_parts")
                If Directory.Exists(partsDir) Then Directory.Delete(partsDir, True)
            Catch
            End Try


            ' --- 【フォルダを開く】 ---
            If TimelineControl.AppSettings.OpenFolderAfterExport Then
                Dim outFolder = System.IO.Path.GetDirectoryName(outPathAudio)
                If Directory.Exists(outFolder) Then Process.Start("explorer.exe", outFolder)
            End If
            Me.Close()

        Catch ex As OperationCanceledException
            ' 中止ボタンで止めた場合
            MessageBox.Show("書き出しを中止しました。", "中止", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            File.WriteAllText(System.IO.Path.Combine(_projectFolderPath, "Export_FATAL_Error.log"), $"[FATAL] {DateTime.Now}{vbCrLf}{ex.Message}{vbCrLf}{ex.StackTrace}")
            MessageBox.Show($"書き出し中にエラーが発生しました: {ex.Message}")
        Finally
            _timelineControl.waku = 0
            _isExporting = False
            ExportProgressOverlay.Visibility = Visibility.Collapsed
            btnCancel.IsEnabled = True
            btnStartExport.IsEnabled = True
        End Try

    End Sub

    ' --- 動画トラック音声の一本化 ---
    Private Async Function ExportAudioOnlyAsync(outputPath As String, tempDir As String) As Task

        ' Turns the video track's audio into one FLAC. The parts folder is emptied, clips are
        ' taken in start order, each gap becomes generated silence, and each clip becomes one 48
        ' kHz stereo part. A final concat filter joins all the parts into outputPath.
        Dim partsDir = Path.Combine(tempDir, "video_audio_parts")
        If Directory.Exists(partsDir) Then Directory.Delete(partsDir, True)
        Directory.CreateDirectory(partsDir)
        Dim sortedVideoClips = _projectData.Clips.OfType(Of VideoClip).OrderBy(Function(v) v.StartTime).ToList()


        Dim trackInfo = _projectData.VideoTrack
        ' Mute becomes a 0 or 1 factor, and MasterVolume is a percentage: 80 gives 0.8, so a clip
        ' Volume of 1.0 writes volume=0.800.
        Dim trackMute As Double = If(trackInfo.IsMuted, 0.0, 1.0)
        Dim trackVol As Double = trackInfo.MasterVolume / 100.0

        Dim partFiles = New List(Of String)()

        Dim currentGlobalPos = 0.0
        Dim ci = System.Globalization.CultureInfo.InvariantCulture

        For i = 0 To sortedVideoClips.Count - 1

            Dim vClip = sortedVideoClips(i)

            ' ----------------------------------------------------
            ' 隙間を埋める無音の生成

            ' もしクリップの開始時間が、現在のグローバル位置より後（隙間がある）なら...
            If vClip.StartTime > currentGlobalPos + 0.001 Then

                ' 必要な長さ（隙間の時間）を計算
                Dim gapDuration = vClip.StartTime - currentGlobalPos
                ' Gap and part files share the zero-padded clip index but use different prefixes;
                ' index 3 gives v_gap_0003.flac and v_part_0003.flac.
                Dim gapPath = Path.Combine(partsDir, $"v_gap_{i:D4}.flac")

                Dim silenceFormat = "-f lavfi -i anullsrc=r=48000:cl=stereo -t {0} -c:a flac -y ""{1}"""
                Dim args = String.Format(ci, silenceFormat, gapDuration.ToString("F3", ci), gapPath)
                Await RunFFmpegWithLoggingAsync(args)
                partFiles.Add(gapPath)
                currentGlobalPos += gapDuration

            End If
            ' ----------------------------------------------------

            ' --- ステップA: 区間抽出と一時保存 ---

            Dim partPath = Path.Combine(partsDir, $"v_part_{i:D4}.flac")

            Dim afOut As String = ""

            ' The silence command is built for every clip, because it serves both still and solid
            ' clips and the fallback for a source with no audio.
            Dim silenceArgs = String.Format(ci, "-f lavfi -i anullsrc=r=48000:cl=stereo -t {0} -c:a flac -y ""{1}""", vClip.Duration.ToString("F3", ci), partPath)
            If vClip.IsStillImage OrElse vClip.IsSolidColor Then
                afOut = silenceArgs
            Else

                Dim src = If(String.IsNullOrEmpty(vClip.OriginalFilePath), vClip.FilePath, vClip.OriginalFilePath)

                ' Simplified volume calculation from MergeProjectAudio logic
                Dim fadeIn = vClip.AudioFadeInFrames / 30.0
                Dim fadeOut = vClip.AudioFadeOutFrames / 30.0
                Dim clipVol = vClip.Volume * trackVol * trackMute

                ' The fade-out start is Duration minus the fade length, but not below 0. A 5 s
                ' clip with 15 fade frames (0.5 s) gives
                ' "volume=0.800,afade=t=in:st=0:d=0.500,afade=t=out:st=4.500:d=0.500" when both
                ' fades are 15 frames.
                Dim fadeDurationOut As Double = Math.Max(0.0, vClip.Duration - fadeOut)
                Dim afParts As New List(Of String)
                afParts.Add($"volume={clipVol.ToString("F3", ci)}")
                If fadeIn > 0.0 Then afParts.Add($"afade=t=in:st=0:d={fadeIn.ToString("F3", ci)}")
                If fadeOut > 0.0 Then afParts.Add($"afade=t=out:st={fadeDurationOut.ToString("F3", ci)}:d={fadeOut.ToString("F3", ci)}")
                Dim afJoin As String = String.Join(",", afParts)

                Dim seekInputFormat = "-ss {0} -t {1} -i ""{2}"" "
                ' -ss and -t before -i cut the source to the used range. The output drops video
                ' and is resampled to 48 kHz stereo FLAC to match the silence parts, so concat can
                ' join them.
                afOut = String.Concat(String.Format(ci, seekInputFormat, vClip.SourceStartTime.ToString("F3", ci), vClip.Duration.ToString("F3", ci), src),
                                    String.Format(ci, "-vn -af ""{0}"" -c:a flac -ar 48000 -ac 2 -y ""{1}""", afJoin, partPath))
            End If
            ' 音声ストリームのない動画からは ffmpeg が何も書き出さずに失敗する（partsDir は毎回空にしている）ので、その失敗だけは静止画と同じく長さ分の無音にする
            Try
                Await RunFFmpegWithLoggingAsync(afOut)
            Catch ex As Exception When ex.InnerException IsNot Nothing AndAlso ex.InnerException.Message.Contains("does not contain any stream")
            End Try
            ' Any other ffmpeg failure has already propagated. This only fills in silence when the
            ' swallowed failure left no part file.
            If Not File.Exists(partPath) Then Await RunFFmpegWithLoggingAsync(silenceArgs)

            partFiles.Add(partPath)


            ' 処理されたクリップの終わりを、現在のグローバル位置として記録
            currentGlobalPos += vClip.Duration

            UpdateStatusUI(i, sortedVideoClips.Count, $"(1/3) 動画トラック音声処理中... ({i + 1}/{sortedVideoClips.Count})")

        Next

        ' --- ステップC: 全体結合 ---
        '   (一時保存したパートを、最後に一度だけ結合)

        If partFiles.Count > 0 Then
            ' With three parts the filter is "concat=n=3:v=0:a=1[out]". When there are no video
            ' clips, no concat runs and outputPath is not written here.
            Dim inputBuilder As New StringBuilder()

            ' 結合するファイル数分、-i "パート ファイルパス" を連結
            For Each f In partFiles
                inputBuilder.Append($" -i ""{f}""")
            Next

            ' FFmpegの concat フィルタを使用して全ファイルを結合
            Dim filter = $"-filter_complex ""concat=n={partFiles.Count}:v=0:a=1[out]"" -map ""[out]"""
            Dim argsConcat = $"{inputBuilder.ToString()} {filter} -c:a flac -y ""{outputPath}"""

            Await RunFFmpegWithLoggingAsync(argsConcat)
        End If

    End Function

    ' --- 全ての音声トラックを一つに束ねて最終的な一本の音声ファイルを生成する ---
    Private Async Function MixAudioTracksAsync(baseAudioPath As String, outputAudioPath As String) As Task
        ' Mixes every audio clip, including text-clip speech, over the base audio. Clips are
        ' grouped by track, each track is split into non-overlapping lanes, each lane is
        ' consolidated to a file, and one amix call combines everything.
        Dim audioClips = _projectData.Clips.OfType(Of AudioClip)().ToList()
        ' テキストクリップの読み上げ音声（InternalAudio）も他の音声クリップと同じく加える。
        ' トラックの並べ替え・挿入の後でも、いまテキストクリップがあるトラックで混ぜる
        For Each t In _projectData.Clips.OfType(Of TextClip)().Where(Function(x) x.InternalAudio IsNot Nothing)
            ' The speech clip is moved to its text clip's current track and start time before
            ' grouping. The Contains check keeps a speech clip from being added twice.
            t.InternalAudio.TrackIndex = t.TrackIndex
            t.InternalAudio.StartTime = t.StartTime
            If Not audioClips.Contains(t.InternalAudio) Then audioClips.Add(t.InternalAudio)
        Next

        ' オーディオクリップが存在しない場合は、音声をコピーして終了
        If audioClips.Count = 0 Then
            ' File.Copy is called without overwrite, so any existing output is deleted first.
            If File.Exists(outputAudioPath) Then File.Delete(outputAudioPath)
            File.Copy(baseAudioPath, outputAudioPath)
            Return
        End If

        Dim tempDir = IO.Path.Combine(_projectFolderPath, "Temp")
        Dim trackMergedFiles = New List(Of String)()


        ' --- ステップA: 各音声トラックを一本化 ---
        Dim sortedTracks = audioClips.GroupBy(Function(a) a.TrackIndex).OrderBy(Function(g) g.Key)
        Dim curTr = 1
        Dim trackCount = sortedTracks.Count

        For Each track In sortedTracks
            Dim tIdx As Integer = track.Key
            ' 前のクリップの終わりより前に始まるクリップ（次のテキストまでより長い読み上げなど）は別の列に置き、
            ' 再生と同じくどのクリップも自分の StartTime から鳴らす（列ごとに一本化して amix で重ねる）
            Dim lanes As New List(Of List(Of AudioClip))
            For Each a In track.OrderBy(Function(c) c.StartTime)
                ' First-fit lane choice: a clip joins the first lane whose last clip ends by its
                ' start plus 1 ms. A at 0–5, B at 3–6 and C at 5.5–7 put A and C in lane 0 and B
                ' in lane 1.
                Dim lane = lanes.FirstOrDefault(Function(l) l.Last().StartTime + l.Last().Duration <= a.StartTime + 0.001)
                If lane Is Nothing Then lane = New List(Of AudioClip) : lanes.Add(lane)
                lane.Add(a)
            Next

            ' 各オーディオトラックを担当する関数を呼び出し
            UpdateStatusUI(curTr - 1, trackCount, $"(1/3) 音声トラック [{tIdx}] 一本化中...")
            For Each sortedClips In lanes
                ' Names carry the track and lane index, so track 2 lane 1 writes
                ' track_merged_2_1.flac.
                Dim trackMergedFile = Path.Combine(tempDir, $"track_merged_{tIdx}_{lanes.IndexOf(sortedClips)}.flac")
                Await ConsolidateAudioTrackAsync(trackMergedFile, sortedClips, tempDir)
                trackMergedFiles.Add(trackMergedFile)
            Next
            curTr += 1
        Next

        ' --- ステップB: 全ての一本化された音声トラックを最終ミックス ---
        ' FFmpegの amix フィルターを使用して複数のトラックを合成します。
        Dim inputBuilder As New StringBuilder()
        Dim filterBuilder As New StringBuilder()

        ' ベース音声（一本化された動画トラック音声）を0番目の入力としてスタート
        inputBuilder.Append($"-i ""{baseAudioPath}"" ")
        ' With two merged files the graph reads
        ' "[0:a]aresample=48000[base];[1:a]aresample=48000[t1];[2:a]aresample=48000[t2];[base][t1][t2]amix=inputs=3:...".
        ' The base audio is always input 0.
        filterBuilder.Append($"[0:a]aresample=48000[base];")

        ' その後ろに各音声トラックを連結
        For i As Integer = 0 To trackMergedFiles.Count - 1
            Dim sIdx = i + 1
            inputBuilder.Append($"-i ""{trackMergedFiles(i)}"" ")

            ' 標本化周波数を48000 Hzに同期
            filterBuilder.Append($"[{sIdx}:a]aresample=48000[t{sIdx}];")
        Next

        filterBuilder.Append($"[base]")
        For i As Integer = 0 To trackMergedFiles.Count - 1
            filterBuilder.Append($"[t{i + 1}]")
        Next
        ' duration=first makes the mix as long as the base audio, so track audio past its end is
        ' dropped. normalize=0 adds the inputs without scaling them by their count.
        filterBuilder.Append($"amix=inputs={trackMergedFiles.Count + 1}:duration=first:dropout_transition=0:normalize=0[out]")

        ' FFmpegへ渡す完成された実行コマンド
        '  ベースとなる音声を結合しつつ、"amix"フィルターで各トラックを結合
        Dim argsMix = $"{inputBuilder.ToString()} -filter_complex ""{filterBuilder.ToString()}"" -map ""[out]"" -c:a flac -y ""{outputAudioPath}"""

        Await RunFFmpegWithLoggingAsync(argsMix)
    End Function

    ' --- 単一音声トラックの書き出し ---
    Private Async Function ConsolidateAudioTrackAsync(outputPath As String, clips As List(Of AudioClip), tempDir As String) As Task

        ' 早期リターン
        If clips Is Nothing OrElse clips.Count = 0 Then Return
        ' The list is sorted again, so callers may pass clips in any order. All clips in a lane
        ' share one track, and the first clip's track settings apply to all of them.
        clips = clips.OrderBy(Function(c) c.StartTime).ToList()

        Dim trackIdx As Integer = clips(0).TrackIndex
        Dim trackInfo = _projectData.Tracks(trackIdx)
        Dim trackMute As Double = If(trackInfo.IsMuted, 0.0, 1.0)
        Dim trackVol As Double = trackInfo.MasterVolume / 100.0

        ' フォルダ準備
        Dim partsDir = Path.Combine(tempDir, $"parts_t{trackIdx}")
        ' Each lane of the same track reuses and empties this folder. This works because the
        ' previous lane's parts were already concatenated into its own merged file.
        If Directory.Exists(partsDir) Then Directory.Delete(partsDir, True)
        Directory.CreateDirectory(partsDir)

        Dim partFiles As New List(Of String)()
        Dim currentGlobalPos As Double = 0.0
        Dim ci = System.Globalization.CultureInfo.InvariantCulture

        For i As Integer = 0 To clips.Count - 1
            Dim aClip = clips(i)
            UpdateStatusUI(i, clips.Count, $"(1/3) 音声トラック[{aClip.TrackIndex}] クリップ処理中 ({i + 1}/{clips.Count})")

            ' --- ステップA: 前方の無音ギャップを挿入 ---
            If aClip.StartTime > currentGlobalPos + 0.001 Then
                Dim gapDuration = aClip.StartTime - currentGlobalPos
                Dim gapPath = Path.Combine(partsDir, $"gap_{i:D4}.flac")

                Dim silenceFormat = "-f lavfi -i anullsrc=r=48000:cl=stereo -t {0} -c:a flac -y ""{1}"""
                Dim gapArgs = String.Format(ci, silenceFormat, gapDuration.ToString("F3", ci), gapPath)

                Await RunFFmpegWithLoggingAsync(gapArgs)
                partFiles.Add(gapPath)
                currentGlobalPos += gapDuration
            End If

            ' --- ステップB: 音声区間の抽出 ---
            Dim partPath = Path.Combine(partsDir, $"part_{i:D4}.flac")

            ' フェードとボリューム
            Dim fadeIn = aClip.AudioFadeInFrames / 30.0
            Dim fadeOut = aClip.AudioFadeOutFrames / 30.0
            Dim clipVol = aClip.Volume * trackVol * trackMute
            Dim fadeDurationOut As Double = Math.Max(0.0, aClip.Duration - fadeOut)
            Dim afParts As New List(Of String)

            afParts.Add($"volume={clipVol.ToString("F3", ci)}")
            If fadeIn > 0.0 Then afParts.Add($"afade=t=in:st=0:d={fadeIn.ToString("F3", ci)}")
            If fadeOut > 0.0 Then afParts.Add($"afade=t=out:st={fadeDurationOut.ToString("F3", ci)}:d={fadeOut.ToString("F3", ci)}")
            Dim afJoin As String = String.Join(",", afParts)

            Dim seekInputFormat = "-ss {0} -t {1} -i ""{2}"" "
            ' The audio is cut from FilePath with the same seek, volume and fade filters as the
            ' video-track parts, at 48 kHz stereo.
            Dim args As String = String.Concat(String.Format(ci, seekInputFormat, aClip.SourceStartTime.ToString("F3", ci), aClip.Duration.ToString("F3", ci), aClip.FilePath), String.Format(ci, "-vn -af ""{0}"" -c:a flac -ar 48000 -ac 2 -y ""{1}""", afJoin, partPath))

            Await RunFFmpegWithLoggingAsync(args)
            partFiles.Add(partPath)
            ' As with the video track, the position advances by duration, so the next gap is
            ' measured from this clip's end.
            currentGlobalPos += aClip.Duration
        Next

        ' 結合するファイル数分、-i "パート ファイルパス" を連結
        Dim inputBuilder As New StringBuilder()
        For Each f In partFiles
            inputBuilder.Append($" -i ""{f}""")
        Next

        ' FFmpegの concat フィルタを使用して全ファイルを結合
        Dim filter = $"-filter_complex ""concat=n={partFiles.Count}:v=0:a=1[out]"" -map ""[out]"""
        Dim argsConcat = $"{inputBuilder.ToString()} {filter} -c:a flac -y ""{outputPath}"""

        Await RunFFmpegWithLoggingAsync(argsConcat)

    End Function


#Region "-------書き出し汎用FFmpegを実行してログファイルを作成するモジュール -------"

    ' FFmpegを実行し、終了まで待機する
    Private Async Function RunFFmpegWithLoggingAsync(args As String, Optional workingDir As String = "") As Task

        ' stderr is redirected and drained by BeginErrorReadLine. The lines are kept in errText and
        ' go with the exception when FFmpeg fails.
        Dim psi = New ProcessStartInfo("ffmpeg.exe", args) With {.UseShellExecute = False, .RedirectStandardError = True, .CreateNoWindow = True}
        ' Collects every stderr line so the text can travel as the inner exception.
        ' ExportAudioOnlyAsync's Catch filter inspects that inner message.
        Dim errText As New StringBuilder()

        If Not String.IsNullOrEmpty(workingDir) Then psi.WorkingDirectory = workingDir

        Using proc As New Process()
            proc.StartInfo = psi
            ' At end of stream Data can be Nothing, and AppendLine then adds only a newline.
            AddHandler proc.ErrorDataReceived, Sub(s, ev) errText.AppendLine(ev.Data)
            proc.Start()
            _ffmpegProcess = proc
            proc.BeginErrorReadLine()
            ' The wait runs on a pool thread, so the UI thread stays free while ffmpeg runs.
            Await Task.Run(Sub() proc.WaitForExit())
            _ffmpegProcess = Nothing
            ' 中止以外で失敗したら（元ファイルがない・読めない等）、最終結合と同じく例外にして呼び出し元の Catch でエラーとして知らせる
            If Not _stopRequested AndAlso proc.ExitCode <> 0 Then Throw New Exception($"FFmpeg failed with code {proc.ExitCode}.", New Exception(errText.ToString()))
        End Using
        ' 中止ボタンが押されていたら以降の工程へ進まない
        If _stopRequested Then Throw New OperationCanceledException()
    End Function

#End Region

    ' --- 映像のみの書き出し ---
    Private Async Function ExportVideoOnlyAsync(outputPath As String) As Task

        Dim logPath = Path.Combine(Path.GetDirectoryName(txtOutputPath.Text), "Export_Video.log")
        Dim TARGET_FPS As Double = 30.0
        ' The native engine log goes next to the temporary video with a .log extension, giving
        ' temp_video.log.
        MediaEngine.SetLogPath(Path.ChangeExtension(outputPath, ".log"))

        Dim videoClips As VideoClip() = _projectData.Clips.OfType(Of VideoClip).OrderBy(Function(c) c.StartTime).ToArray()
        ' Without video clips no frames are rendered and no temporary video is written.
        If videoClips.Length = 0 Then Return

        ' 非表示のトラックのクリップは書き出さない
        Dim visualClips As VisualClip() = _projectData.Clips.OfType(Of VisualClip).Where(Function(c) Not TypeOf c Is VideoClip AndAlso _projectData.Tracks(c.TrackIndex).IsVisible).OrderBy(Function(c) c.TrackIndex).ToArray()

        Dim lastVClip = videoClips.Last()
        ' The length comes from the clip that starts last. A start of 55 s with a duration of 5 s
        ' gives 60 s x 30 = 1800 frames.
        Dim totalExportFrames As Integer = CInt((lastVClip.StartTime + lastVClip.Duration) * TARGET_FPS)

        Dim targetW As Integer = 0
        Dim targetH As Integer = 0
        Dim hRotation As Integer = 0
        '3択のラジオボタン

        If rbPortrait.IsChecked Then
            ' Both portrait choices give a 1080x1920 frame. The rotation value 1 or 2 goes to
            ' StartEncoder, and landscape passes 0.
            targetW = 1080
            targetH = 1920
            hRotation = 1
        ElseIf rbPortraitReversed.IsChecked Then
            targetW = 1080
            targetH = 1920
            hRotation = 2
        Else
            targetW = 1920
            targetH = 1080
            hRotation = 0
        End If
        _targetW = targetW
        _targetH = targetH


        ' Simplified logic for real-time merge: use project resolution.
        ' Background resolution is assumed to be larger or handled by Shader scaling.
        Dim maxW = _targetW
        Dim maxH = _targetH

        For Each asset In _projectData.MediaAssets
            Dim ext = System.IO.Path.GetExtension(asset.FilePath).ToLower()
            If New String() {".mp4", ".mov", ".avi", ".mkv", ".wmv"}.Contains(ext) Then
                If asset.OriginalWidth > maxW Then maxW = CInt(asset.OriginalWidth)
                If asset.OriginalHeight > maxH Then maxH = CInt(asset.OriginalHeight)
            End If
        Next

        ' Indexes the five-entry qMap of the chosen encoder, so SelectedIndex must be between 0
        ' and 4.
        Dim qIndex = cmbQuality.SelectedIndex

        ' --- リアルタイムマージ用エンコードパス生成 ---
        Dim vEnc = "libx264", vExtra = ""
        ' NVENC with qIndex 1 writes -cq 21. Each branch passes its qMap value as that encoder's
        ' quality setting.
        If rbNVENC.IsChecked Then
            vEnc = "h264_nvenc"
            Dim qMap As Integer() = {18, 21, 24, 27, 30}
            vExtra = $"-rc vbr -cq {qMap(qIndex)} -b:v 0 -preset p1 -zerolatency 1"
        ElseIf rbAMF.IsChecked Then
            vEnc = "h264_amf"
            ' AMDのVCN向けプリセット調整
            Dim qMap As Integer() = {18, 22, 26, 30, 34}
            vExtra = $"-rc cqp -qp_i {qMap(qIndex)} -qp_p {qMap(qIndex)} -quality speed"
        ElseIf rbQSV.IsChecked Then
            vEnc = "h264_qsv"
            Dim qMap As Integer() = {18, 21, 24, 27, 30}
            vExtra = $"-global_quality {qMap(qIndex)} -preset veryfast"
        Else
            Dim qMap As Integer() = {18, 21, 23, 26, 28}
            vExtra = $"-crf {qMap(qIndex)} -preset ultrafast -tune zerolatency"
        End If

        ' コマンドプロンプト上でffmpegコマンドを実行する場合の書き方に近い書き方を文字列で組み立ててエンコーダに渡す
        Dim vCmd = $"ffmpeg.exe -f rawvideo -pix_fmt bgra -s {_targetW}x{_targetH} -r {TARGET_FPS} -i - -c:v {vEnc} {vExtra} -pix_fmt yuv420p -an -y ""{outputPath}"""


        ' vCmd above reads raw BGRA frames of the target size from stdin (-i -) at 30 fps and
        ' writes video without audio (-an). StartEncoder receives it as the full command line.
        Dim sw As New Stopwatch()
        sw.Start()

        dbufferSize = maxW * maxH * 4
        Dim bgColor = TimelineControl.AppSettings.BackgroundColor

        ' The loop runs on a pool thread. Each frame's drawing is marshalled synchronously to the
        ' timeline dispatcher, and SubmitFrame runs back on this thread once the drawing returns.
        Await Task.Run(Sub()
                           ' レンダースレッドは高優先にする
                           Thread.CurrentThread.Priority = ThreadPriority.Highest
                           ' Keeps the last decoded frame number per handle, so returning to a
                           ' source after another clip continues from that source's own position
                           ' instead of from -2.
                           Dim exportedClips As New Dictionary(Of IntPtr, Long)()

                           Try
                               ' The engine is rebuilt with a main buffer at the output size and a
                               ' source buffer at the largest asset size, and the global write
                               ' target points at buffer 0.
                               MediaEngine.ReleaseRenderEngine()
                               MediaEngine.InitRenderEngine()

                               ' バッファ初期化: メインとターゲット
                               MediaEngine.InitMainBuf(targetW, targetH)
                               MediaEngine.InitBuf(maxW, maxH, 1)

                               ' グローバル書き込みバッファポインタの取得と設定(ターゲットバッファへ)
                               Dim dVramPtr As IntPtr = MediaEngine.GetVramPtr(0)
                               MediaEngine.SetGlobalVideoTargetPointer(0, dVramPtr, maxW, maxH)

                               ' UI作成分（失敗した前回の書き出しの残りも）を閉じてクリアし、バックグラウンド作成をトリガー
                               CloseAllOriginalHandles()
                               ' A nonzero start result throws, and the Finally below still
                               ' restores the engine at preview size.
                               If MediaEngine.StartEncoder(vCmd, _targetW, _targetH, hRotation) <> 0 Then Throw New Exception("エンコーダ起動失敗")

                               decPtr = Marshal.AllocHGlobal(dbufferSize)

                               Dim activeVClip As VideoClip = Nothing
                               Dim activeHandle As IntPtr = IntPtr.Zero
                               Dim activeVClipEnd As Double = -1.0
                               Dim lastFrameNum As Long = -2

                               ' The stop flag is checked once per frame, before drawing.
                               For tF As Integer = 0 To totalExportFrames - 1
                                   ' 中止ボタンが押されたらループを抜け、Finally でエンコーダを止める
                                   If _stopRequested Then Exit For

                                   _timelineControl.Dispatcher.Invoke(
                                       Sub()
                                           Dim time As Double = tF / TARGET_FPS
                                           Dim beginColor = TimelineControl.AppSettings.BackgroundColor
                                           MediaEngine.BeginFrame(beginColor.R / 255.0F, beginColor.G / 255.0F, beginColor.B / 255.0F, 1.0F, tF, 1)


                                           ' 2. 現在時刻に再生中のVideoClipを得る
                                           If activeVClip Is Nothing OrElse time >= activeVClipEnd OrElse time < activeVClip.StartTime Then
                                               ' A new clip is looked up only when none is active,
                                               ' the time has passed its end, or the time lies
                                               ' before its start. The first clip in start order
                                               ' wins when clips overlap, with a 0.1 ms tolerance.
                                               activeVClip = videoClips.FirstOrDefault(Function(c) time >= c.StartTime - 0.0001 AndAlso time < c.StartTime + c.Duration - 0.0001)

                                               If activeVClip IsNot Nothing Then
                                                   activeVClipEnd = activeVClip.StartTime + activeVClip.Duration
                                                   ' クリップが変わった場合のみ、デコードハンドルを取得
                                                   If Not activeVClip.IsStillImage AndAlso Not activeVClip.IsSolidColor Then
                                                       SyncLock _handleLock
                                                           activeHandle = GetHandle(If(String.IsNullOrEmpty(activeVClip.OriginalFilePath), activeVClip.FilePath, activeVClip.OriginalFilePath))
                                                       End SyncLock
                                                   Else
                                                       activeHandle = IntPtr.Zero
                                                   End If
                                               Else
                                                   ' 再生中の動画クリップがないフレーム
                                                   activeHandle = IntPtr.Zero
                                                   activeVClipEnd = -1.0
                                               End If
                                           End If

                                           ' 3. 一番下の背景レイヤーとして描画
                                           If activeVClip IsNot Nothing Then
                                               ' Frame offset inside the clip: tF 330 with a start
                                               ' of 10 s gives 330 - 300 = 30.
                                               Dim f_video As Long = tF - CLng(activeVClip.StartTime * TARGET_FPS)

                                               If activeVClip.IsSolidColor Then
                                                   ' ソリッドカラーは動画ではなくソリッドカラー矩形の描画を行う
                                                   RenderSolidSub(activeVClip, time)
                                               ElseIf activeVClip.IsStillImage Then
                                                   RenderStillSub(activeVClip, f_video, time)
                                               ElseIf activeHandle <> IntPtr.Zero Then

                                                   ' 4. 描画中のクリップハンドルを辞書に登録
                                                   If Not exportedClips.ContainsKey(activeHandle) Then exportedClips(activeHandle) = -2

                                                   ' アクティブ動画の描画（最終フレーム番号はハンドルごとに引き継ぐ）
                                                   lastFrameNum = exportedClips(activeHandle)
                                                   RenderMovieSub(activeVClip, f_video, time, activeHandle, lastFrameNum)

                                                   exportedClips(activeHandle) = lastFrameNum
                                               End If

                                           End If

                                           ' 5. 次に、VisualClip（シェイプ、画像、テキスト、表）を描画する
                                           For i As Integer = visualClips.Count() - 1 To 0 Step -1
                                               ' visualClips is sorted by ascending TrackIndex and
                                               ' walked backwards, so the lowest track index is
                                               ' drawn last. Track index plus 1 keeps these layers
                                               ' off index 0, which the video layer calls use.
                                               Dim clip = visualClips(i)
                                               If time >= clip.StartTime - 0.0001 AndAlso time < clip.StartTime + clip.Duration - 0.0001 Then

                                                   Dim f_local As Long = tF - CLng(clip.StartTime * TARGET_FPS)
                                                   If TypeOf clip Is ShapeClip Then
                                                       RenderShapeSub(TryCast(clip, ShapeClip), time, clip.TrackIndex + 1)
                                                   ElseIf TypeOf clip Is ImageClip Then
                                                       RenderImageSub(TryCast(clip, ImageClip), f_local, time, clip.TrackIndex + 1)
                                                   ElseIf TypeOf clip Is TextClip Then
                                                       RenderTextSub(TryCast(clip, TextClip), f_local, time)
                                                   ElseIf TypeOf clip Is TableClip Then
                                                       RenderTableSub(TryCast(clip, TableClip), time)
                                                   End If
                                               End If
                                           Next

                                           ' Closes the frame on the UI thread. SubmitFrame then
                                           ' hands it to the encoder once Invoke returns.
                                           MediaEngine.EndFrame()
                                       End Sub)

                                   MediaEngine.SubmitFrame() ' FFmpegに送信

                                   ' Progress is posted every 30 frames, which is once per second
                                   ' of output.
                                   If tF Mod 30 = 0 Then UpdateStatusUI(tF, totalExportFrames, "映像書き出し中...")
                               Next
                           Finally
                               ' スレッドプールのスレッドなので優先度を戻す
                               Thread.CurrentThread.Priority = ThreadPriority.Normal
                               ' Runs on completion, stop and exception alike: the encoder is
                               ' stopped, the engine is rebuilt at the 1920x1080 preview size with
                               ' mode 2 buffers, and the decode buffer is freed once.
                               MediaEngine.StopEncoder()
                               MediaEngine.ReleaseRenderEngine()
                               MediaEngine.InitRenderEngine()
                               MediaEngine.InitMainBuf(1920, 1080)
                               MediaEngine.InitBuf(1920, 1080, 2)
                               Dim Vb0 As IntPtr = MediaEngine.GetVramPtr(0)
                               MediaEngine.SetGlobalVideoTargetPointer(0, Vb0, 1920, 1080)
                               If decPtr <> IntPtr.Zero Then
                                   Marshal.FreeHGlobal(decPtr)
                                   decPtr = IntPtr.Zero
                               End If
                           End Try
                       End Sub)

        ' The cache is emptied after export (its handles closed). The Finally above has already
        ' rebuilt the engine at the preview's size; the caller re-attaches the preview.
        CloseAllOriginalHandles()
        ' The preview is re-initialised before the stop check, so it is restored even when the
        ' export was stopped.
        _timelineControl.InitializeD2D()
        If _stopRequested Then Throw New OperationCanceledException()
        sw.Stop()
        If sw.Elapsed.TotalSeconds > 0 Then
            Dim avgFps = totalExportFrames / sw.Elapsed.TotalSeconds
        End If
    End Function
    '-----------------------------------------------------------------------------------
    ' ステップ2: オーディオとビデオのマージ
    Private Async Function MergeVideoAndAudioAsync(videoPath As String, audioPath As String, finalPath As String) As Task

        ' The expected length comes from the latest video clip end and is used only for progress.
        ' Every ffmpeg line is appended to a log in the output folder.
        Dim logPath = IO.Path.Combine(Path.GetDirectoryName(finalPath), "Export_Merge.log")
        Dim totalDuration As Double = 0.0
        If _projectData.Clips.Any() Then
            totalDuration = _projectData.Clips.OfType(Of VideoClip).Max(Function(v) v.StartTime + v.Duration)
        End If

        UpdateStatusUI(0, 100, "(3/3) 最終結合中...")
        File.AppendAllText(logPath, $"[START MERGE] Total Duration: {totalDuration:F2}s{vbCrLf}")

        ' ビデオはデコードせずにコピーし、オーディオはAACにエンコードする
        Dim args = $"-i ""{videoPath}"" -i ""{audioPath}"" -map 0:v:0 -map 1:a:0 -c:v copy -c:a aac -b:a 192k -y ""{finalPath}"""

        ' Input 0 provides the first video stream, copied without re-encoding, and input 1
        ' provides the first audio stream, encoded as AAC at 192 kbit/s.
        Dim psi = New ProcessStartInfo("ffmpeg.exe", args) With {.UseShellExecute = False, .RedirectStandardError = True, .CreateNoWindow = True}
        Using proc As New Process()
            proc.StartInfo = psi
            AddHandler proc.ErrorDataReceived, Sub(s, ev)
                                                   If Not String.IsNullOrEmpty(ev.Data) Then
                                                       ' ログファイルに直接書く
                                                       Try
                                                           File.AppendAllText(logPath, $"[FFmpeg] {ev.Data}{vbCrLf}")
                                                       Catch
                                                       End Try
                                                       If totalDuration > 0.0 AndAlso ev.Data.Contains("time=") Then
                                                           ' ffmpeg reports time=00:00:12.50, which parses to
                                                           ' 12.5 s. Against 60 s this calls
                                                           ' UpdateStatusUI(1250, 6000), which shows 1251 /
                                                           ' 6000 x 100 ≈ 20.85%.
                                                           Dim match = System.Text.RegularExpressions.Regex.Match(ev.Data, "time=(\d{2}:\d{2}:\d{2}\.\d{2})")
                                                           If match.Success Then
                                                               Try
                                                                   Dim currDur = TimeSpan.Parse(match.Groups(1).Value).TotalSeconds
                                                                   UpdateStatusUI(CInt(currDur * 100), CInt(totalDuration * 100), "(3/3) 最終結合中...")
                                                               Catch
                                                               End Try
                                                           End If
                                                       End If
                                                   End If
                                               End Sub
            proc.Start()
            _ffmpegProcess = proc
            proc.BeginErrorReadLine()
            Await Task.Run(Sub() proc.WaitForExit())
            _ffmpegProcess = Nothing
            ' The stop flag is checked before the exit code, so a merge killed by the stop button
            ' is reported as a cancellation and not as a failure.
            If _stopRequested Then Throw New OperationCanceledException()
            If proc.ExitCode <> 0 Then Throw New Exception($"Merge phase failed with code {proc.ExitCode}.")
        End Using

        ' 完了
        UpdateStatusUI(1, 1, "(3/3) すべての工程が完了しました")
    End Function

End Class
End Namespace
