' Keeps a pool of dropped media files as 120-pixel bordered tiles in three panels (video, image,
' audio), each tile carrying its MediaAsset as DataContext and its file path as Tag. Dropped files
' pass an extension filter in DropArea_DragEnter, then ProcessDroppedFiles probes each one, asks
' the MediaEngine for thumbnails, proxies or a waveform cache, adds the asset to the shared
' project collection and builds its tile. RebuildUI rebuilds every tile from the collection handed
' over by SetProjectAssets and restarts unfinished proxies. Initialize has to supply the engine
' and project folder before drops or rebuilds use them. addedAssetPaths blocks duplicate drops,
' and VideoDropArea's height doubles as the table image mode flag read by the click and drag
' handlers.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.IO
Imports System.Windows.Media.Imaging

Namespace IxtaFen
Partial Public Class MediaPoolControl
    Inherits UserControl

    ' ■■■ [イベント定義] ■■■
    ' Form1へファイルのリストを渡すための通知ベル
    Public Event FilesDropped As Action(Of String(), String)
    ''' <summary>
    ''' Each list is matched against the lower-cased result of Path.GetExtension, which keeps the
    ''' leading dot, so "CLIP.MP4" matches ".mp4" while a name with no extension matches nothing and
    ''' is ignored.
    ''' </summary>
    Private ReadOnly SupportedVideoExtensions As New List(Of String) From {".mp4", ".mov", ".avi", ".mkv", ".wmv"}
    Private ReadOnly SupportedImageExtensions As New List(Of String) From {".jpg", ".jpeg", ".png", ".bmp", ".gif", ".webp"}

    ''' <summary>
    ''' Audio files take a separate route with no thumbnail or proxy; NAudio reads them and a
    ''' waveform cache is built instead.
    ''' </summary>
    Private ReadOnly SupportedAudioExtensions As New List(Of String) From {".mp3", ".wav", ".m4a", ".aac", ".flac"}
    ' 外から渡されてくるプロジェクトの資産リスト（データ、UIではない）
    Private _projectAssets As Collections.ObjectModel.ObservableCollection(Of MediaAsset)

    ' GUIではなくデータ（プロジェクト資産）をセットする関数に変更
    Public Sub SetProjectAssets(ByVal assets As Collections.ObjectModel.ObservableCollection(Of MediaAsset))
        ' The collection is kept by reference, so assets that ProcessDroppedFiles adds to it are
        ' seen by whoever passed it in, and RebuildUI later reads the same collection back.
        _projectAssets = assets
    End Sub
    ' ▼▼▼ Form1から変換機へのアクセスを許可する ▼▼▼
    Private _mediaEngine As MediaEngine
    Private projectFolderPath As String

    ''' <summary>
    ''' Until this runs, the engine and folder are Nothing; proxy, thumbnail and waveform calls in
    ''' RebuildUI and ProcessDroppedFiles dereference them.
    ''' </summary>
    Public Sub Initialize(ByVal engine As MediaEngine, ByVal projPath As String)
        Me._mediaEngine = engine
        Me.projectFolderPath = projPath
    End Sub
    ' 「一覧から選ばれた」ことを上に伝える用のベル
    Public Event AssetSelectedForTable(ByVal asset As MediaAsset)
    ' ■■■ [選択状態管理] ■■■
    Private selectedItem As Border = Nothing

    ' ハイライト（選択中）の色（DodgerBlueの半透明）
    Private ReadOnly highlightBrush As New SolidColorBrush(Colors.DodgerBlue) With {.Opacity = 0.5}
    ' 通常時の背景色（透明）
    Private ReadOnly normalBrush As Brush = Brushes.Transparent
    ' 二重登録を防ぐためのメモリ
    Private addedAssetPaths As New List(Of String)

    Public Sub New()
        InitializeComponent()
    End Sub
    ' ▼▼▼ 逆：モードに応じてUIの配置を変更する ▼▼▼
    Public Sub SetTableImageMode(ByVal enabled As Boolean)
        ' Height 0 is also the mode flag: Item_MouseLeftButtonDown tests Height = 0 and
        ' Item_MouseMove tests Height <> 0, so the restore heights of 300 and 200 must stay
        ' non-zero for the normal mode to come back.
        If enabled Then
            ' ONの時：動画とエリアを隠して、表でテレビっぽくする
            Me.VideoDropArea.Height = 0
            Me.AudioDropArea.Height = 0
        Else
            ' OFFの時：いつもの画像一覧の配置に戻す
            Me.VideoDropArea.Height = 300
            Me.AudioDropArea.Height = 200
        End If
    End Sub
    ''' <summary>
    ''' Tag stores the path that SelectItemByPath matches on, and DataContext stores the asset that
    ''' the overlay bindings and both mouse handlers read; the new tile ends up selected, so the
    ''' last tile added stays highlighted.
    ''' </summary>
    Public Sub AddVideoItem(ByVal asset As MediaAsset)
        Dim item As New Border With {
            .Width = 120,
            .Margin = New Thickness(5),
            .DataContext = asset,
            .CornerRadius = New CornerRadius(4),
            .BorderThickness = New Thickness(1),
            .BorderBrush = Brushes.Transparent,
            .Tag = asset.FilePath
        }

        Dim content As New StackPanel
        ' ▼▼▼ [共通ロジック] 画像と動画どちらもこのUIを使い回す ▼▼▼
        Dim thumbGrid As New Grid
        ' When the asset has no thumbnail yet, Source is Nothing and the tile shows an empty
        ' 68-pixel area.
        Dim img As New Image With {
            .Source = asset.ThumbnailImage,
            .Height = 68,
            .Stretch = Stretch.Uniform
        }
        thumbGrid.Children.Add(img)

        ' ▼▼▼ 地獄の変換中オーバーレイを被せる（白い棒バージョン） ▼▼▼
        Dim overlayBorder As New Border With {
.Background = New SolidColorBrush(Color.FromArgb(170, 0, 0, 0))
}

        ' The path is relative, so it resolves against the asset inherited from the tile's
        ' DataContext; the converter turns True into Visible and False into Collapsed, so the
        ' overlay only covers the thumbnail while a proxy is being made.
        Dim visibilityBinding = New Binding("IsProxyProcessing")
        visibilityBinding.Converter = New System.Windows.Controls.BooleanToVisibilityConverter()
        overlayBorder.SetBinding(UIElement.VisibilityProperty, visibilityBinding)

        Dim overlayStack As New StackPanel With {
            .VerticalAlignment = VerticalAlignment.Center
        }

        Dim progressText As New TextBlock With {
            .Foreground = Brushes.White,
            .HorizontalAlignment = HorizontalAlignment.Center
        }
        ' ▼▼▼ "P" だけだと0を代入できないエラーになるため、"P0" にする ▼▼▼
        progressText.SetBinding(TextBlock.TextProperty, New Binding("ProxyProgress") With {.StringFormat = "P0"})

        ' ▼▼▼ % の隣にゲージ（ProgressBar）をもう1つ作る ▼▼▼
        Dim progressGauge As New ProgressBar With {
            .Minimum = 0,
            .Maximum = 1,
            .Height = 5,
            .Margin = New Thickness(10, 2, 10, 0)
        }
        ' The gauge's 0 to 1 range matches ProxyProgress as a fraction, the same value the text
        ' shows with P0, so 0.42 fills 42 percent of the bar and reads as 42 percent, with
        ' culture-dependent spacing.
        progressGauge.SetBinding(ProgressBar.ValueProperty, New Binding("ProxyProgress"))

        overlayStack.Children.Add(progressText)
        overlayStack.Children.Add(progressGauge)
        overlayBorder.Child = overlayStack

        ' Added after the image into the same Grid cell, the overlay is drawn on top of the
        ' thumbnail.
        thumbGrid.Children.Add(overlayBorder)
        ' ▲▲▲
        Dim txt As New TextBlock With {
            .Text = IO.Path.GetFileName(asset.FilePath),
            .TextWrapping = TextWrapping.Wrap,
            .TextAlignment = TextAlignment.Center,
            .Foreground = Brushes.White,
            .FontSize = 10,
            .Width = 120
        }

        content.Children.Add(thumbGrid)
        content.Children.Add(txt)

        item.Child = content
        ' All three tile kinds share these two handlers, so click and drag behave the same for
        ' video, image and audio tiles.
        AddHandler item.MouseLeftButtonDown, AddressOf Item_MouseLeftButtonDown
        AddHandler item.MouseMove, AddressOf Item_MouseMove

        VideoPoolPanel.Children.Add(item)

        SelectItem(item)
    End Sub
    ' ▼▼▼ あらいぐまの追いかけアイテム管理人 ▼▼▼
    Private Sub Item_MouseMove(sender As Object, e As MouseEventArgs)
        ' A drag starts on any movement while the left button is down, and only outside table
        ' image mode. The payload always uses the "VideoAsset" format, even for image and audio
        ' tiles. DoDragDrop does not return until the drop ends.
        If e.LeftButton = MouseButtonState.Pressed Then
            If Me.VideoDropArea.Height <> 0 Then
                Dim item As Border = TryCast(sender, Border)
                If item IsNot Nothing Then
                    Dim asset = TryCast(item.DataContext, MediaAsset)
                    If asset IsNot Nothing Then
                        Dim dragData As New DataObject("VideoAsset", asset)
                        DragDrop.DoDragDrop(item, dragData, DragDropEffects.Copy)
                    End If
                End If
            End If
        End If
    End Sub
    ' ロード中に「このファイルは選択状態にして！」と言われた時の処理
    Public Sub SelectItemByPath(ByVal filePath As String)
        ' Only the video panel is searched, so a repeated image or audio path finds no tile and
        ' the selection stays where it is; the first tile whose Tag equals the path wins.
        For Each child As Border In VideoPoolPanel.Children
            If CStr(child.Tag) = filePath Then
                SelectItem(child) ' 探し出して選択状態にする
                Return
            End If
        Next
    End Sub
    ' ■■■ [選択状態管理ロジック（共通）] ■■■
    Private Sub SelectItem(ByVal itemToSelect As Border)
        ' 1. 前の選択を解除
        If selectedItem IsNot Nothing Then
            ' A single field tracks the selection across all three panels, so selecting any tile
            ' clears the highlight on whichever tile was selected before.
            selectedItem.Background = normalBrush
            selectedItem.BorderBrush = Brushes.Transparent
        End If

        ' 2. 新しいアイテムを選択状態にする
        selectedItem = itemToSelect
        If selectedItem IsNot Nothing Then
            selectedItem.Background = highlightBrush
            selectedItem.BorderBrush = New SolidColorBrush(Colors.DodgerBlue)
            ' BringIntoView asks the enclosing scroll host to scroll the newly selected tile into
            ' sight.
            selectedItem.BringIntoView() ' 画面に見えるスクロールする
        End If
    End Sub

    ' ■■■ [クリック処理] ■■■
    Private Sub Item_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' The sender is the tile Border, and its asset comes from the DataContext set when the
        ' tile was built.
        Dim item As Border = TryCast(sender, Border)
        If item IsNot Nothing Then
            Dim asset As MediaAsset = TryCast(item.DataContext, MediaAsset)
            If asset IsNot Nothing Then

                ' --- センサーチェック ---
                If VideoDropArea.Height = 0 Then
                    ' [画像モード] 即ご注文！
                    RaiseEvent AssetSelectedForTable(asset)
                    ' Marking the event handled stops it from bubbling further, and in table image
                    ' mode the highlight does not move to the clicked tile.
                    e.Handled = True ' クリック処理完了
                    Return ' 問屋には渡さない
                End If

                ' [動画モード] いつもの選択処理
                SelectItem(item)
            End If
        End If
    End Sub

    Private Sub DropArea_DragEnter(sender As Object, e As DragEventArgs)
        ' The effect starts as None, so the no-drop cursor shows unless a supported file is found.
        ' Only the first file's extension is checked, so a mixed drop is accepted when its first
        ' file is supported, and ProcessDroppedFiles later skips the rest.
        e.Effects = DragDropEffects.None
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim files() As String = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
            If files IsNot Nothing AndAlso files.Length > 0 Then
                Dim ext As String = IO.Path.GetExtension(files(0)).ToLower()
                If SupportedVideoExtensions.Contains(ext) OrElse
                   SupportedImageExtensions.Contains(ext) OrElse
                   SupportedAudioExtensions.Contains(ext) Then
                    e.Effects = DragDropEffects.Copy
                End If
            End If
        End If
        ' Handled is set on every path so parent elements don't override the chosen effect.
        e.Handled = True
    End Sub

    ' ▼▼▼ プロジェクトデータをもとに、UIを丸ごと再構築する関数 ▼▼▼
    Public Sub RebuildUI()
        ' Panels and the duplicate list are emptied together so they stay in step with the
        ' collection that is re-read below.
        VideoPoolPanel.Children.Clear()
        ImagePoolPanel.Children.Clear()
        AudioPoolPanel.Children.Clear()
        addedAssetPaths.Clear()

        ' With no collection set, the pool is simply left empty and no proxy work starts.
        If _projectAssets IsNot Nothing Then
            Dim pendingProxies As New List(Of MediaAsset)()
            For Each asset In _projectAssets
                Dim ext = IO.Path.GetExtension(asset.FilePath).ToLower()
                If SupportedVideoExtensions.Contains(ext) Then
                    ' A thumbnail is loaded from disk only when the asset lacks an image but has a
                    ' saved path, so images already in memory are reused.
                    If asset.ThumbnailImage Is Nothing AndAlso Not String.IsNullOrEmpty(asset.ThumbnailPath) Then
                        asset.ThumbnailImage = LoadThumbnail(asset.ThumbnailPath)
                    End If
                    ' Each Add call selects its own tile, so after the loop the last asset added
                    ' is the one highlighted.
                    AddVideoItem(asset)
                    ' Only video assets can be collected here, and only those whose proxy is not
                    ' marked ready.
                    If Not asset.IsProxyReady Then pendingProxies.Add(asset)
                ElseIf SupportedImageExtensions.Contains(ext) Then
                    If asset.ThumbnailImage Is Nothing AndAlso Not String.IsNullOrEmpty(asset.ThumbnailPath) Then
                        asset.ThumbnailImage = LoadThumbnail(asset.ThumbnailPath)
                    End If
                    AddImageItem(asset)
                ElseIf SupportedAudioExtensions.Contains(ext) Then
                    AddAudioItem(asset)
                End If
                ' The path is recorded for every asset, even one whose extension matched no list,
                ' so dropping that file again counts as a duplicate.
                addedAssetPaths.Add(asset.FilePath)
            Next
            ' 保存時に作成途中だったプロキシを、ドロップ時と同じく 1 本ずつ作り直す (ファイルが既にあれば即完了扱い)
            Task.Run(Async Function()
                         ' This task runs in the background without being awaited and makes the
                         ' proxies one at a time, in collection order.
                         For Each asset In pendingProxies
                             Await _mediaEngine.CreateProxyFileAsync(asset, projectFolderPath)
                         Next
                     End Function)
        End If
    End Sub
    ' ▼▼▼ 音声素材を一覧に追加する（画像と全く同じUIロジック） ▼▼▼
    Public Sub AddAudioItem(ByVal asset As MediaAsset)
        ' Same tile shell as the video and image tiles, but a purple rectangle and label stand in
        ' for the thumbnail, and there is no progress overlay because audio gets no proxy.
        Dim item As New Border With {
        .Width = 120, .Margin = New Thickness(5), .DataContext = asset,
        .CornerRadius = New CornerRadius(4), .BorderThickness = New Thickness(1),
        .BorderBrush = Brushes.Transparent, .Tag = asset.FilePath
    }
        Dim content As New StackPanel
        Dim thumbGrid As New Grid

        ' 音符マークの背景を作る（紫色）
        Dim rect As New Rectangle With {
        .Height = 68,
        .Fill = New SolidColorBrush(Color.FromRgb(&H55, &H33, &H55))
    }
        thumbGrid.Children.Add(rect)

        ' 中央に真っ白な音符とテキストを置く
        Dim iconTxt As New TextBlock With {
        .Text = "♪ AUDIO",
        .Foreground = Brushes.White,
        .HorizontalAlignment = HorizontalAlignment.Center,
        .VerticalAlignment = VerticalAlignment.Center,
        .FontWeight = FontWeights.Bold,
        .FontSize = 14
    }
        thumbGrid.Children.Add(iconTxt)

        Dim txt As New TextBlock With {
        .Text = IO.Path.GetFileName(asset.FilePath),
        .TextWrapping = TextWrapping.Wrap, .TextAlignment = TextAlignment.Center,
        .Foreground = Brushes.White, .FontSize = 10, .Width = 120
    }
        content.Children.Add(thumbGrid)
        content.Children.Add(txt)
        item.Child = content
        AddHandler item.MouseLeftButtonDown, AddressOf Item_MouseLeftButtonDown
        AddHandler item.MouseMove, AddressOf Item_MouseMove

        AudioPoolPanel.Children.Add(item)
        SelectItem(item)
    End Sub
    ''' <summary>
    ''' If the drop data is not a string array, files becomes Nothing and ProcessDroppedFiles
    ''' returns at once.
    ''' </summary>
    Private Sub DropArea_Drop(sender As Object, e As DragEventArgs)
        e.Handled = True
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim files() As String = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
            ProcessDroppedFiles(files)
        End If
    End Sub

    ''' <summary>
    ''' Built like a video tile without the proxy overlay, since images go through no proxy step.
    ''' </summary>
    Public Sub AddImageItem(ByVal asset As MediaAsset)
        Dim item As New Border With {
            .Width = 120,
            .Margin = New Thickness(5),
            .DataContext = asset,
            .CornerRadius = New CornerRadius(4),
            .BorderThickness = New Thickness(1),
            .BorderBrush = Brushes.Transparent,
            .Tag = asset.FilePath
        }

        Dim content As New StackPanel
        ' ▼▼▼ [共通ロジック] 画像と動画どちらもこのUIを使い回す ▼▼▼
        Dim thumbGrid As New Grid
        Dim img As New Image With {
            .Source = asset.ThumbnailImage,
            .Height = 68,
            .Stretch = Stretch.Uniform
        }
        thumbGrid.Children.Add(img)

        Dim txt As New TextBlock With {
            .Text = IO.Path.GetFileName(asset.FilePath),
            .TextWrapping = TextWrapping.Wrap,
            .TextAlignment = TextAlignment.Center,
            .Foreground = Brushes.White,
            .FontSize = 10,
            .Width = 120
        }

        content.Children.Add(thumbGrid)
        content.Children.Add(txt)

        item.Child = content
        AddHandler item.MouseLeftButtonDown, AddressOf Item_MouseLeftButtonDown
        AddHandler item.MouseMove, AddressOf Item_MouseMove

        ImagePoolPanel.Children.Add(item)

        ' 呼び出し関数を共通関数へ変更
        SelectItem(item)
    End Sub

    ''' <summary>
    ''' All thumbnail loading in this control goes through this one wrapper, both on rebuild and on
    ''' drop.
    ''' </summary>
    Private Function LoadThumbnail(ByVal path As String) As BitmapSource
        Return ImageRenderer.GetImageSource(path)
    End Function

    ' 「ファイルがD&Dされた時の処理」をProcessDroppedFilesとして共通化
    Public Async Sub ProcessDroppedFiles(ByVal allFiles As String())
        ' Being Async Sub, this returns to the caller at its first Await while the loop goes on.
        ' Files are handled one at a time because every branch is awaited before the next file
        ' starts. Duplicate checks compare the exact path string, so a repeat only re-selects its
        ' tile.
        If allFiles Is Nothing OrElse allFiles.Length = 0 Then Return

        For Each file In allFiles
            Dim ext As String = IO.Path.GetExtension(file).ToLower()

            ' ▼▼▼ D&Dした瞬間にプールへ追加し、バックグラウンドで変換を開始する ▼▼▼
            If addedAssetPaths.Contains(file) Then
                SelectItemByPath(file)
                Continue For
            End If

            If SupportedVideoExtensions.Contains(ext) Then
                ' The path is reserved before any await, so dropping the same file again while it
                ' is still being processed is treated as a duplicate.
                addedAssetPaths.Add(file)

                ' Probing, thumbnail and proxy work run on the thread pool; changes to the
                ' collection and panels go back through the Dispatcher because those objects
                ' belong to the UI thread.
                Await Task.Run(Async Function()
                                   Dim videoWidth As Integer = 0
                                   Dim videoHeight As Integer = 0
                                   Dim bpp As Integer = 0
                                   Dim fps As Double = 0
                                   Dim totalFrames As Long = 0
                                   Dim hMedia As IntPtr = IntPtr.Zero
                                   ' When OpenMedia does not return 0, width and height stay 0 and
                                   ' the asset is still created with those zero sizes.
                                   If MediaEngine.OpenMedia(file, hMedia, 0, 1, 0) = 0 Then
                                       MediaEngine.GetVideoInfo(hMedia, videoWidth, videoHeight, bpp, fps, totalFrames)
                                       MediaEngine.CloseMedia(hMedia)
                                   End If

                                   Dim thumbPath = Await _mediaEngine.GenerateThumbnailAsync(file, projectFolderPath, 1.0)
                                   ' A Nothing or empty thumbnail path counts as failure: no asset
                                   ' or tile is created.
                                   If Not String.IsNullOrEmpty(thumbPath) Then
                                       Dim tImage = LoadThumbnail(thumbPath)
                                       Dim asset As New MediaAsset With {
                                           .FilePath = file,
                                           .ThumbnailPath = thumbPath,
                                           .ThumbnailImage = tImage,
                                           .OriginalWidth = videoWidth,
                                           .OriginalHeight = videoHeight
                                       }
                                       Await Dispatcher.InvokeAsync(Sub()
                                                                        If _projectAssets IsNot Nothing Then _projectAssets.Add(asset)
                                                                        AddVideoItem(asset)
                                                                    End Sub)
                                       ' Awaiting the proxy here means the next dropped file waits
                                       ' until this proxy finishes.
                                       Await _mediaEngine.CreateProxyFileAsync(asset, projectFolderPath)
                                   Else
                                       ' プールに入らなかった動画は、もう一度ドロップできるよう記録から外す
                                       Await Dispatcher.InvokeAsync(Sub() addedAssetPaths.Remove(file))
                                   End If
                               End Function)
            ElseIf SupportedImageExtensions.Contains(ext) Then
                ' Unlike video and audio, the image branch runs on the calling thread and only
                ' awaits the thumbnail generation.
                addedAssetPaths.Add(file)
                Dim w As Double = 0, h As Double = 0
                ' Only the first frame's pixel size is read, so an animated GIF reports its first
                ' frame. Any failure leaves both sizes at 0 and the image is still added.
                Try
                    Using stream = New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                        Dim decoder = BitmapDecoder.Create(stream, BitmapCreateOptions.None, BitmapCacheOption.OnLoad)
                        w = decoder.Frames(0).PixelWidth
                        h = decoder.Frames(0).PixelHeight
                    End Using
                Catch
                End Try

                Dim thumbPath = Await _mediaEngine.GenerateImageThumbnailAsync(file, projectFolderPath)
                If Not String.IsNullOrEmpty(thumbPath) Then
                    Dim tImage = LoadThumbnail(thumbPath)
                    Dim asset As New MediaAsset With {
                    .FilePath = file,
                    .ThumbnailPath = thumbPath,
                    .ThumbnailImage = tImage,
                    .OriginalWidth = w,
                    .OriginalHeight = h
                }
                    ' After the Await, this continues on the context that started the drop, which
                    ' is normally the UI thread, so the collection and panel are touched directly.
                    If _projectAssets IsNot Nothing Then _projectAssets.Add(asset)
                    AddImageItem(asset)
                Else
                    ' プールに入らなかった画像は、もう一度ドロップできるよう記録から外す
                    addedAssetPaths.Remove(file)
                End If
            ElseIf SupportedAudioExtensions.Contains(ext) Then
                addedAssetPaths.Add(file)
                ' Duration, waveform cache and asset are built on the thread pool; any exception
                ' in the block is caught below.
                Await Task.Run(Async Function()
                                   Dim duration As Double = 0
                                   Dim waveData As Short() = Nothing
                                   Try
                                       Using reader As New NAudio.Wave.AudioFileReader(file)
                                           duration = reader.TotalTime.TotalSeconds
                                       End Using

                                       Dim tempDir = IO.Path.Combine(projectFolderPath, "Temp")
                                       ' The cache name joins the bare file name with a hash of
                                       ' the full path, so "song.mp3" becomes "song_" plus that
                                       ' hash and ".waveform" under the project's Temp folder.
                                       Dim baseName = IO.Path.GetFileNameWithoutExtension(file) & "_" & MediaEngine.GetStableHashCode(file)
                                       Dim waveformPath = IO.Path.Combine(tempDir, baseName & ".waveform")
                                       Await _mediaEngine.CreateWaveformCacheAsync(file, waveformPath, Nothing)

                                       If IO.File.Exists(waveformPath) Then
                                           Dim bytes = IO.File.ReadAllBytes(waveformPath)
                                           If bytes.Length > 0 Then
                                               ' The cache bytes are read as 16-bit samples, two
                                               ' bytes each: 1000 bytes give a 500-element array
                                               ' (upper bound 499). BlockCopy copies raw bytes, so
                                               ' the samples follow the machine's byte order.
                                               waveData = New Short(bytes.Length \ 2 - 1) {}
                                               Buffer.BlockCopy(bytes, 0, waveData, 0, bytes.Length)
                                           End If
                                       End If

                                       ' If the cache was missing or empty, WaveformData stays
                                       ' Nothing; the duration is still set from the reader.
                                       Dim asset As New MediaAsset With {
                                           .FilePath = file,
                                           .AudioDuration = duration,
                                           .WaveformData = waveData
                                       }

                                       Application.Current.Dispatcher.Invoke(Sub()
                                                                             End Sub)
                                       ' Adding the asset to the collection and building its tile
                                       ' both happen on the UI thread, in that order.
                                       Await Dispatcher.InvokeAsync(Sub()
                                                                        If _projectAssets IsNot Nothing Then _projectAssets.Add(asset)
                                                                        AddAudioItem(asset)
                                                                    End Sub)
                                   Catch ex As Exception
                                       ' On any failure in this block, no asset or item is created
                                       ' for the file, and its path leaves the added list, so a
                                       ' later drop tries again.
                                       Application.Current.Dispatcher.Invoke(Sub() addedAssetPaths.Remove(file))
                                       ' Dispatcher.Invoke is synchronous, so this worker waits
                                       ' until the message box is closed, and so does the outer
                                       ' drop loop, which awaits this task.
                                       Application.Current.Dispatcher.Invoke(Sub() MessageBox.Show("Audio registration error: " & ex.Message))
                                   End Try
                               End Function)
            End If
            ' ▲▲▲
        Next
    End Sub
End Class
End Namespace
