' Hosts the video editor's main window and ties the timeline control, the shared media engine, the
' media pool and the per-clip settings panels together. Every panel's RenderRequested event goes
' to one coalescing handler that refreshes the preview and syncs whichever settings panel is
' visible. Key shortcuts and preview mouse gestures become timeline operations: mouse-down records
' the start point, pivot and each clip's starting values in shared fields, and mouse-move applies
' the total offset from those values. Mouse coordinates are mapped into a fixed 1920×1080 space.
' Selecting a clip picks its panel through PanelChange, and tab borders keep their state in Tag
' strings. Loading restores the window position and opens or creates the project; closing offers
' to save, writes the position, deletes backup folders and disposes the timeline's resources.
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Windows.Media.Media3D
Imports System.IO
Imports NAudio.Wave
Imports System.IO.Packaging
Imports Path = System.IO.Path
Imports System.Management
Imports IxtaFen.IxtaFen

Namespace IxtaFen
    Partial Public Class EditorWindow
        ''' <summary>
        ''' Passed to the settings panel, media pool, timeline and table panel in the constructor;
        ''' closing scans it for backup folders, and the thumbnail is written under its Temp
        ''' subfolder.
        ''' </summary>
        Friend projectFolderPath As String = ""
        Public settingsPanel As SettingsPanel
        Private decorationPanel As DecorationPanel
        Private _shapeSettingsPanel As ShapeSettingsPanel
        Private tableSettingsPanel As TableSettingsPanel
        Private _imageSettingsPanel As ImageSettingsPanel
        Private _audioSettingsPanel As AudioSettingsPanel
        Private _animBehaviorPanel As AnimationBehaviorSettingsPanel
        Private _bokaMozaPanel As BokaMozaSettingsPanel
        Private _deform3DPanel As Deform3DSettingsPanel
        Private mediaPoolControl As MediaPoolControl
        Private mediaEngine As MediaEngine
        ''' <summary>
        ''' Owns the tracks, clips and selection; almost every handler here reads
        ''' SelectedVisualClips or SelectedClips from it and then asks it to redraw or update.
        ''' </summary>
        Public _timelineControl As TimelineControl
        ''' <summary>
        ''' Set by OnClipSelected through TryCast, so it becomes Nothing whenever a non-text clip or
        ''' nothing is selected; the batch text list and the per-character editing mode both depend
        ''' on it.
        ''' </summary>
        Private _lastSelectedTextClip As TextClip = Nothing
        Private addedVideoPaths As New List(Of String)
        ''' <summary>
        ''' _mainVisualHost receives the Visual from PreviewImageUpdated and _wakuVisualHost the
        ''' overlay visual from OverlayUpdated; OnRequestLayerRebuild adds them to the canvas in
        ''' that order so the waku host draws above the main one.
        ''' </summary>
        Private _wakuVisualHost As VisualHost
        Private _mainVisualHost As VisualHost

        ' マルチレイヤー用のホスト
        Private trackVisualHosts As New Dictionary(Of TrackInfo, VisualHost)

        ' ドラッグ操作用の変数
        Private _isPreviewDragging As Boolean = False
        Private _previewDragStartPoint As Point ' マウスが最初にクリックされた位置（キャンバス座標）
        Private _previewDragInitialPositions As New Dictionary(Of VisualClip, Point) ' 各クリップの「殻」ではなく「実体(Content.AdjustPosition)」の初期位置を記録
        ''' <summary>
        ''' While _isResizingPreview is True this same field holds the clip being resized or
        ''' cropped; mouse-up clears it back to Nothing.
        ''' </summary>
        Private _dragLeadClip As VisualClip = Nothing ' ドラッグ時の基準となる（クリックした）クリップ

        ' ■ リサイズモード時のドラッグ変数
        Private _isResizingPreview As Boolean = False
        ''' <summary>
        ''' Handle layout: 1 top-left, 2 top, 3 top-right, 4 left, 5 right, 6 bottom-left, 7 bottom,
        ''' 8 bottom-right. The resize and crop branches in mouse-move pick which edges move from
        ''' this value.
        ''' </summary>
        Private _resizeGrabMode As Integer = 0 ' 1~8:リサイズ掴み場所, 9:回転掴み場所, 0:なし
        ''' <summary>
        ''' Size of the resize target when the drag started; every mouse-move derives the new size
        ''' from these plus the total drag since mouse-down, so rounding does not build up across
        ''' moves.
        ''' </summary>
        Private _initialWidth As Double
        Private _initialHeight As Double
        Private _resizeAnchorWorld As Point
        Private _previewDragInitialRotations As New Dictionary(Of VisualClip, Double) ' 各クリップの初期の角度
        ''' <summary>
        ''' For clip drags this is the mean of the recorded content positions; for character drags
        ''' its X is the mean of Position.X + Offset.X and its Y the mean of Offset.Y only, matching
        ''' the orbit code that uses it.
        ''' </summary>
        Private _previewDragPivot As Point ' ドラッグ中の中心座標（＝回転の軸）
        Private _previewDragStartAngle As Double ' クリックした瞬間のマウスの角度
        ''' <summary>
        ''' Besides drag starts, this also holds the resize target's Position at mouse-down, which
        ''' the resize branch reads back to keep the opposite edge in place.
        ''' </summary>
        Private _previewDragInitialAdjustPositions As New Dictionary(Of VisualClip, Point) ' リサイズ用初期位置保存
        ''' <summary>
        ''' Both are keyed by the character's index in the text object being edited and filled only
        ''' for selected characters; mouse-move skips any index that is no longer below
        ''' Characters.Count.
        ''' </summary>
        Private _charDragInitialOffsets As New Dictionary(Of Integer, Point)
        Private _charDragInitialRotations As New Dictionary(Of Integer, Double)
        ''' <summary>
        ''' Secondary preview window; OpenD2DMonitor reuses it while it is still loaded and builds a
        ''' new one otherwise.
        ''' </summary>
        Private _d2dMonitor As D2DPreviewWindow

        ' ■ 新規作成フラグと自動保存タイマー
        Private _isNewProject As Boolean = False
        ''' <summary>
        ''' Created lazily in InitAutoSaveTimer; it is stopped during exports, during the close
        ''' prompt and while an auto-save is running.
        ''' </summary>
        Private WithEvents _autoSaveTimer As System.Windows.Threading.DispatcherTimer
        Private _isSaving As Boolean = False
        ' ■ Altキーの状態を管理するフラグ
        Private _isAltPressed As Boolean = False
        ' ■ 数値クロップ操作用の一時保存変数
        Private _initialCropL As Double
        ''' <summary>
        ''' Crop values of the target at mouse-down; crop drags add the scaled drag distance to
        ''' these rather than to the current crop, so a move back to the start restores them.
        ''' </summary>
        Private _initialCropT As Double
        Private _initialCropR As Double
        Private _initialCropB As Double
        ' ■ 現在の編集インデックス（100:通常, 0:開始時, 299:終了時）
        Public _currentEditIndex As Integer = 100

        ' ■ スポイトモードと対象プロパティの管理
        Private _isEyedropperMode As Boolean = False
        ''' <summary>
        ''' The value "FillColor" sends the picked colour to the shape's fill; any other value sends
        ''' it to the border colour.
        ''' </summary>
        Private _eyedropperTargetProperty As String = ""

        ' =========================================================
        ' 共通定義: カラー定数
        ' =========================================================
        Private ReadOnly NormalBorder As Brush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FF4060B0"), Color))
        ''' <summary>
        ''' The Normal, Hover and Selected pairs paint the tab borders listed in AllTabs; each brush
        ''' instance is shared by every tab that shows it.
        ''' </summary>
        Private ReadOnly HoverBorder As Brush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FF9060B0"), Color))
        Private ReadOnly NormalBg As Brush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FF404040"), Color))
        Private ReadOnly HoverBg As Brush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FF704040"), Color))
        Private ReadOnly SelectedBorder As Brush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FFB0B040"), Color))
        Private ReadOnly SelectedBg As Brush = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FF505020"), Color))

        ' すべてのタブを解除するための一覧
        Private ReadOnly AllTabs As List(Of Border)

        ''' <summary>
        ''' Builds only the XAML; none of the panels, the media engine or the timeline control are
        ''' created on this path.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' Creates the panels and the timeline, subscribes to their events and binds the D2D image;
        ''' the project itself is not loaded here but in EditorWindow_Loaded, after the window
        ''' exists.
        ''' </summary>
        Public Sub New(projectPath As String, isNew As Boolean)
            InitializeComponent()

            Me.projectFolderPath = projectPath
            _isNewProject = isNew

            ' The text settings panel gets the project folder before any clip is shown in it.
            settingsPanel = New SettingsPanel()
            settingsPanel.ProjectFolderPath = projectFolderPath
            decorationPanel = New DecorationPanel()
            _shapeSettingsPanel = New ShapeSettingsPanel()
            tableSettingsPanel = New TableSettingsPanel()
            _imageSettingsPanel = New ImageSettingsPanel()
            _audioSettingsPanel = New AudioSettingsPanel()
            _animBehaviorPanel = New AnimationBehaviorSettingsPanel()
            _bokaMozaPanel = New BokaMozaSettingsPanel()
            _deform3DPanel = New Deform3DSettingsPanel()
            mediaPoolControl = New MediaPoolControl()
            ' One MediaEngine instance is created and handed to the media pool, the timeline and
            ' later the table panel, so all three share it.
            mediaEngine = New MediaEngine()
            mediaPoolControl.Initialize(mediaEngine, projectFolderPath)
            _timelineControl = New TimelineControl()
            _timelineControl.Initialize(mediaEngine, projectFolderPath)
            _timelineControl.LoadAppSettings()
            ' The DPI is read from this window's visual at construction time and passed to the
            ' timeline once; nothing here updates it later.
            Dim dpi As Double = VisualTreeHelper.GetDpi(Me).PixelsPerDip
            _timelineControl.SetDpi(dpi)
            ' App setting changes rebuild the auto-save timer, and exports stop it at start and
            ' restart it at finish, so an auto-save never begins in the middle of an export.
            AddHandler _timelineControl.AppSettingsChanged, AddressOf OnAppSettingsChanged
            AddHandler _timelineControl.ExportStarted, AddressOf StopAutoSaveTimer
            AddHandler _timelineControl.ExportFinished, AddressOf RestartAutoSaveTimer
            AddHandler _timelineControl.ProgressStarted, AddressOf OnProgressStarted
            AddHandler _timelineControl.ProgressFinished, AddressOf OnProgressFinished
            AddHandler _timelineControl.PreviewImageUpdated, AddressOf OnPreviewImageUpdated
            AddHandler _timelineControl.ClipSelected, AddressOf OnClipSelected
            AddHandler _timelineControl.TrackSelected, AddressOf OnTrackSelected ' トラック選択時も反応する
            AddHandler _timelineControl.RequestLayerRebuild, AddressOf OnRequestLayerRebuild
            AddHandler _timelineControl.OverlayUpdated, AddressOf OnOverlayUpdated
            AddHandler _timelineControl.RenderRequested, AddressOf OnRenderRequested
            ' SettingsPanelの値が変わったら再描画
            AddHandler settingsPanel.RenderRequested, AddressOf OnRenderRequested
            ' DecorationPanelの値が変わったら再描画
            AddHandler decorationPanel.RenderRequested, AddressOf OnRenderRequested
            ' ShapeSettingsPanel の値が変わったら再描画
            AddHandler _shapeSettingsPanel.RenderRequested, AddressOf OnRenderRequested
            ' TableSettingsPanel の値が変わったら再描画
            AddHandler tableSettingsPanel.RenderRequested, AddressOf OnRenderRequested
            ' ImageSettingsPanel の値が変わったら再描画し、動画の音量も同期する
            AddHandler _imageSettingsPanel.RenderRequested, Sub(s, ev)
                                                                ' Image panel changes run the normal render path
                                                                ' first and then resync video volume, because volume
                                                                ' is not part of the preview refresh.
                                                                OnRenderRequested(s, ev)
                                                                _timelineControl.SyncVideoVolume(False)
                                                            End Sub
            ' AudioSettingsPanel の値が変わったらプロジェクト全体を再描画するのではなく、リアルタイムオーディオのみ更新する
            RemoveHandler _audioSettingsPanel.RenderRequested, AddressOf OnRenderRequested
            ' Audio panel changes skip the full render: they only enable the save button and
            ' refresh live volumes for the track of the last selected audio clip; with no audio
            ' clip selected only the save button changes.
            AddHandler _audioSettingsPanel.RenderRequested, Sub(s, ev)
                                                                ' 音量の変更は UpdateClip を通らないので、ここで未保存状態にする
                                                                _timelineControl.btnSaveProject.IsEnabled = True
                                                                Dim lastAudio = _timelineControl.SelectedAudioClips.OfType(Of AudioClip)().LastOrDefault()
                                                                If lastAudio IsNot Nothing Then
                                                                    ' The track is looked up directly by the clip's
                                                                    ' TrackIndex in Tracks.
                                                                    Dim t As TrackInfo = _timelineControl.Tracks(lastAudio.TrackIndex)
                                                                    _timelineControl.UpdateLiveAudioVolumes(t)
                                                                End If
                                                            End Sub
            AddHandler _bokaMozaPanel.RenderRequested, AddressOf OnRenderRequested
            AddHandler _deform3DPanel.RenderRequested, AddressOf OnRenderRequested
            ' ウィンドウ全体に対するキーハンドラ (KeyDownのみでOK)
            AddHandler Me.PreviewKeyDown, AddressOf Window_PreviewKeyDown
            ' The timeline control becomes the child of its border here, so it is in the visual
            ' tree before Loaded runs.
            TimelineAreaBorder.Child = _timelineControl

            ' VisualHostの生成
            _wakuVisualHost = New VisualHost()
            ' Only the main host joins the canvas now; the waku host is added when the timeline
            ' raises RequestLayerRebuild.
            _mainVisualHost = New VisualHost()

            ' _mainVisualHost (Drawing層) を追加する
            PreviewCanvas.Children.Add(_mainVisualHost)

            ' Loaded / Closing イベントに処理を追加
            AddHandler Me.Loaded, AddressOf EditorWindow_Loaded
            ' Loaded performs the project load and Closing the save prompt and cleanup; both are
            ' wired here rather than in XAML.
            AddHandler Me.Closing, AddressOf EditorWindow_Closing
            ' 素材タブ（メディアプール）の初期化
            ShowMediaPoolPanel()
            ' 既存ファイル(project.hveproj)から読み込んだデータを流し込む
            mediaPoolControl.SetProjectAssets(_timelineControl.ProjectMediaAssets)
            ' The image panel and the media pool are given the same ProjectMediaAssets collection
            ' object the timeline exposes.
            _imageSettingsPanel.Assets = _timelineControl.ProjectMediaAssets
            ' ボタン全体を一覧化
            AllTabs = New List(Of Border) From {ReturnMain, BtnAnimMain, Edit3D, BokaMoza, BtnAnimIn, BtnAnimStay, BtnAnimOut, BtnAnimConfig}
            ' TableSettingsPanel に描画エンジンを渡す
            tableSettingsPanel.SetMediaDependencies(Me.mediaEngine, Me._timelineControl.ProjectMediaAssets, Me.projectFolderPath)
            ' The table panel receives the engine, assets and folder first and the timeline
            ' second.
            tableSettingsPanel.SetTimelineControl(Me._timelineControl)
            ' D2Dレンダラー用のイメージソースを生成してUIバインド
            _timelineControl.InitializeD2D()
            ' InitializeD2D must run before this line because D2DImageSource is read from the
            ' timeline right after it.
            D2DPreviewImage.Source = _timelineControl.D2DImageSource

            ' 拡大時の画質設定
            RenderOptions.SetBitmapScalingMode(D2DPreviewImage, BitmapScalingMode.HighQuality)
            ' High-quality scaling with pixel snapping and layout rounding off keeps the scaled
            ' preview from shimmering by a pixel as it is resized.
            D2DPreviewImage.SnapsToDevicePixels = False
            D2DPreviewImage.UseLayoutRounding = False
            ' ShapeSettingsPanelのスポイト要求イベントを購読
            AddHandler _shapeSettingsPanel.EyedropperRequested, AddressOf OnEyedropperRequested

            ' 動的リクエストを受け取って再描画
            AddHandler _animBehaviorPanel.RenderRequested, AddressOf OnRenderRequested
        End Sub

        ''' <summary>
        ''' Opens, or brings to front, a separate window bound to the same D2D image source as the
        ''' in-window preview.
        ''' </summary>
        Private Sub OpenD2DMonitor()
            ' すでに開いていればそれを最前面にする
            If _d2dMonitor IsNot Nothing AndAlso _d2dMonitor.IsLoaded Then
                ' An existing loaded monitor is only activated, so at most one monitor window is
                ' open at a time.
                _d2dMonitor.Activate()
                Return
            End If

            ' 新規作成してバインド
            _timelineControl.InitializeD2D()
            _d2dMonitor = New D2DPreviewWindow()
            _d2dMonitor.Owner = Me
            _d2dMonitor.D2DSource = _timelineControl.D2DImageSource
            ' Key presses in the monitor go to the same handler as the main window, so shortcuts
            ' keep working while the monitor has focus.
            AddHandler _d2dMonitor.PreviewKeyDown, AddressOf Window_PreviewKeyDown
            _d2dMonitor.Show()
        End Sub

        ' ■ スポイト要求イベントを受けて色を取得する
        Private Sub OnEyedropperRequested(sender As Object, targetProperty As String)
            ' Enters a one-shot colour-pick mode: the indicator follows the mouse, the preview
            ' colour updates on each move, and the next left click on the preview canvas applies
            ' the colour and leaves the mode.
            _isEyedropperMode = True
            _eyedropperTargetProperty = targetProperty

            ' インジケータの位置をマウスカーソルの真下（見えやすい位置）に合わせてから表示する
            Dim canvasPos As Point = Mouse.GetPosition(EyedropperCanvas)
            ' The indicator sits 15 units below the cursor so the cursor does not cover it.
            Canvas.SetLeft(EyedropperIndicator, canvasPos.X)
            Canvas.SetTop(EyedropperIndicator, canvasPos.Y + 15)

            ' スポイトモード開始直後の最初の色をすぐに反映する
            Dim screenPos As Point = Me.PointToScreen(Mouse.GetPosition(Me))
            ' The colour is sampled at once so the indicator never shows a stale colour before the
            ' first mouse move.
            EyedropperColorPreview.Color = GetColorAtScreenPoint(screenPos)

            ' 全UI要素の上に表示される Canvas の表示をONにする
            EyedropperIndicator.Visibility = Visibility.Visible
        End Sub

        ' ■ PreviewCanvasローカル座標からスクリーン色を取得するスポイト
        ' 透過（Alpha=0）は返さず、常に不透明色として取得する
        Private Function GetPixelColor(mousePos As Point) As Color
            ' キャンバス上のポイントを「実物理スクリーン絶対座標」に変換
            Dim screenPos As Point = PreviewCanvas.PointToScreen(mousePos)

            ' Copies a single screen pixel into a 1×1 bitmap and reads it back; the alpha channel
            ' is dropped, so a pixel read as (128,0,0,255) becomes the opaque colour (128,0,0).
            Using bmp As New System.Drawing.Bitmap(1, 1)
                Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmp)
                    ' PointToScreen gives physical screen pixels, which CopyFromScreen expects;
                    ' the coordinates are truncated to integers by CInt.
                    g.CopyFromScreen(CInt(screenPos.X), CInt(screenPos.Y), 0, 0, New System.Drawing.Size(1, 1))
                End Using

                Dim pixel As System.Drawing.Color = bmp.GetPixel(0, 0)

                ' 必ず不透明の色として返す
                Return Color.FromRgb(pixel.R, pixel.G, pixel.B)
            End Using
        End Function

        ' =========================================================
        ' 共通ロジック: アクティブ状態の判定
        ' =========================================================
        Private Function IsSelected(b As Border) As Boolean
            ' Tabs keep their state as strings in Tag: "True" selected, "False" normal, "Reset" a
            ' tab that acts but never shows as selected. Only the exact string matches, not a
            ' Boolean True.
            Return Equals(b.Tag, "True")
        End Function
        Private Function IsReset(b As Border) As Boolean
            Return Equals(b.Tag, "Reset")
        End Function
        ' =========================================================
        ' 共通イベントハンドラー
        ' =========================================================
        Private Sub Border_MouseEnter(sender As Object, e As MouseEventArgs)
            ' Hover colours apply only to tabs that are not selected, so a selected tab keeps its
            ' highlight under the mouse.
            Dim b As Border = CType(sender, Border)
            If Not IsSelected(b) Then
                b.BorderBrush = HoverBorder
                b.Background = HoverBg
            End If
        End Sub

        ''' <summary>
        ''' On leave the tab goes back to the selected or the normal colours according to its Tag.
        ''' </summary>
        Private Sub Border_MouseLeave(sender As Object, e As MouseEventArgs)
            Dim b As Border = CType(sender, Border)
            If IsSelected(b) Then
                b.BorderBrush = SelectedBorder
                b.Background = SelectedBg
            Else
                b.BorderBrush = NormalBorder
                b.Background = NormalBg
            End If
        End Sub
        ' =========================================================
        ' 移行する処理 (メインメニューボタンをクリックしたとき)
        ' =========================================================
        Private Sub BtnAnimMain_Click(sender As Object, e As MouseButtonEventArgs)
            ' 1. メインボタンを隠し、サブグループを表示
            BtnAnimMain.Visibility = Visibility.Collapsed
            ' The main animation button hides itself and reveals the sub-group and the return tab.
            AnimSubGroup.Visibility = Visibility.Visible
            ReturnMain.Visibility = Visibility.Visible
            ' Opens the settings tab by calling the tab handler directly; the event args are
            ' Nothing, which that handler never reads.
            EffectTab_MouseLeftButtonDown(BtnAnimConfig, Nothing)
        End Sub
        ' =========================================================
        ' タブ切り替えロジック
        ' =========================================================
        Public Sub EffectTab_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
            ' クリックされたボタン (IN, OUT, 設定)
            Dim btn As Border = CType(sender, Border)
            ' INボタンかOUTボタンがクリックされた場合
            If btn.Name = "BtnAnimIn" OrElse btn.Name = "BtnAnimOut" Then
                ' Only IN and OUT are checked, against the last selected visual clip; with no clip
                ' selected the tab switches without the check.
                Dim clip As VisualClip = _timelineControl.SelectedVisualClips.LastOrDefault()
                If clip IsNot Nothing Then
                    ' IN / OUT それぞれの対応するフレーム数がゼロであれば警告を発し、設定画面へ誘導する
                    Dim durationCheck As Integer = If(btn.Name = "BtnAnimIn", clip.AnimInDuration, clip.AnimOutDuration)
                    ' A zero duration for the chosen phase beeps, warns, and redirects to the
                    ' settings tab through a recursive call; the return stops this call from also
                    ' selecting IN or OUT.
                    If durationCheck = 0 Then
                        Beep()
                        Dim helpMessage As String = "アニメーションフレーム数が設定されていません。" & vbCrLf &
                                                "設定画面に移ります。"
                        MessageBox.Show(helpMessage, "アニメーションフレーム数を設定してください", MessageBoxButton.OK, MessageBoxImage.Warning)
                        ' 設定画面 (BtnAnimConfig) に切り替える
                        EffectTab_MouseLeftButtonDown(BtnAnimConfig, Nothing)
                        Return
                    End If
                End If
            End If
            ' 1. 一旦、すべてのタブを「非選択」状態に戻す
            For Each b In AllTabs
                ' リセットモードなら"Reset"、通常モードなら"False"に固定
                b.Tag = If(IsReset(b), "Reset", "False")
                ' 見た目も初期状態に戻す
                b.BorderBrush = NormalBorder
                ' Every tab is reset first, so at most one tab shows as selected after a click.
                b.Background = NormalBg
            Next

            ' 2. クリックしたボタンが "Reset" だったかを確認
            If IsReset(btn) Then
                ' 自身は非選択のまま、パネルの操作だけを行う（戻るボタンを押したときの処理）
                PanelChange(btn.Name)
            Else
                ' 通常ボタンなら、押されたので true にする
                btn.Tag = "True"
                ' A "Reset" tab only runs PanelChange and stays unselected; any other tab gets
                ' "True" and the selected colours before its panel is shown.
                ApplySelectedStyle(btn)
                PanelChange(btn.Name)
            End If
        End Sub
        Private Sub ApplySelectedStyle(b As Border)
            b.BorderBrush = SelectedBorder
            b.Background = SelectedBg
        End Sub

        ''' <summary>
        ''' Only file drops are accepted; any other data shows the no-drop cursor.
        ''' </summary>
        Private Sub PreviewArea_DragEnter(sender As Object, e As DragEventArgs)
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                e.Effects = DragDropEffects.Copy
            Else
                e.Effects = DragDropEffects.None
            End If
            e.Handled = True
        End Sub

        ''' <summary>
        ''' Dropped files go to the media pool; the current selection is cleared first, and an empty
        ''' or non-array payload is ignored.
        ''' </summary>
        Private Sub PreviewArea_Drop(sender As Object, e As DragEventArgs)
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                ' ドロップ時はレイヤー選択を外す
                _timelineControl.SelectClip(Nothing, False)
                ' TryCast leaves files as Nothing when the payload is not a string array, and the
                ' next check then skips the import.
                Dim files As String() = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
                If files IsNot Nothing AndAlso files.Length > 0 Then
                    ' 素材の取り込みは MediaPoolControl（素材管理プール）へ統一
                    mediaPoolControl.ProcessDroppedFiles(files)
                End If
            End If
            e.Handled = True
        End Sub

        ''' <summary>
        ''' Source equals sender only when the click hit the border itself rather than an element
        ''' inside it, so clicks on the preview content do not clear the selection.
        ''' </summary>
        Private Sub PreviewAreaBorder_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
            ' クリック元自体が背景枠であれば選択を外す
            If sender Is e.Source Then
                _timelineControl.SelectClip(Nothing, False)
                e.Handled = True
            End If
        End Sub


        ' TextClipのバッチテキスト制御関連
        Private Sub OnTrackSelected(track As TrackInfo)
            ' A track selection refreshes the batch text list for that track.
            UpdateBatchTextList(track)
        End Sub
        ''' <summary>
        ''' Shows the batch list only when the given track is the track of the last selected text
        ''' clip and has text items; every other case collapses the list row to zero height.
        ''' </summary>
        Private Sub UpdateBatchTextList(track As TrackInfo)
            ' 直前に選択されていたtextclipのtrackindexを取得
            If _lastSelectedTextClip IsNot Nothing AndAlso track IsNot Nothing Then
                ' The text track is looked up by the last text clip's TrackIndex.
                Dim textTrackIndex As Integer = _lastSelectedTextClip.TrackIndex
                Dim texttrack As TrackInfo = _timelineControl.Tracks(textTrackIndex)
                ' 同じトラックで、テキストリストが存在し、要素があるかを確認
                If track Is texttrack AndAlso track.TextItems IsNot Nothing AndAlso track.TextItems.Count > 0 Then
                    ' ListBoxへのバインド (ItemsSource)
                    lstBatchText.ItemsSource = track.TextItems

                    ' Grid Rowの設定: リストエリアを表示
                    RowBatchTextArea.Height = New GridLength(1, GridUnitType.Star)
                    lstBatchText.Visibility = Visibility.Visible

                    ' 選択状態の復元
                    If track.LastTextSelectedIndex >= 0 AndAlso track.LastTextSelectedIndex < track.TextItems.Count Then
                        ' The saved index is reused only when it is in range; with 3 items a saved
                        ' index of 5 falls back to 0 and is written back to the track.
                        lstBatchText.SelectedIndex = track.LastTextSelectedIndex
                    Else
                        lstBatchText.SelectedIndex = 0
                        track.LastTextSelectedIndex = 0
                    End If
                    ' Scrolls the restored item into view so a long list opens at the current
                    ' entry.
                    lstBatchText.ScrollIntoView(lstBatchText.SelectedItem)
                    Return
                End If
            End If

            ' リストデータがない場合：リストエリアの高さを0にする
            RowBatchTextArea.Height = New GridLength(0)
            ' The row height of 0 removes the space and Hidden hides the list itself.
            lstBatchText.Visibility = Visibility.Hidden
        End Sub
        ''' <summary>
        ''' Stores the list position on the track of the last text clip, so UpdateBatchTextList
        ''' restores it the next time that track is shown.
        ''' </summary>
        Private Sub lstBatchText_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstBatchText.SelectionChanged
            ' ユーザーがリスト上で選択を変更した際、対応するTrackInfoのインデックスを更新
            If _lastSelectedTextClip IsNot Nothing AndAlso lstBatchText.SelectedIndex >= 0 Then
                Dim textTrackIndex As Integer = _lastSelectedTextClip.TrackIndex
                ' TrackIndex is range-checked here, so a text clip with index -1 or an
                ' out-of-range index does not write anything.
                If textTrackIndex >= 0 AndAlso textTrackIndex < _timelineControl.Tracks.Count Then
                    Dim t As TrackInfo = _timelineControl.Tracks(textTrackIndex)
                    t.LastTextSelectedIndex = lstBatchText.SelectedIndex
                End If
            End If
        End Sub

        ' フリーズ予防策
        Private _isProcessingRenderRequest As Boolean = False
        ''' <summary>
        ''' Together with _isProcessingRenderRequest this folds render requests arriving during a
        ''' render into a single follow-up render.
        ''' </summary>
        Private _needsSubsequentRender As Boolean = False

        ''' <summary>
        ''' Runs one full refresh at a time; a request that arrives while a refresh is in progress
        ''' or queued only sets _needsSubsequentRender. When the queued idle callback runs, the busy
        ''' flag is cleared and at most one more refresh runs, so three requests during one refresh
        ''' produce one extra refresh, not three.
        ''' </summary>
        Private Sub OnRenderRequested(sender As Object, e As EventArgs)
            ' パネルやプレビュー操作からの要求は編集なので未保存にする
            ' (タイムライン自身の要求は再生位置の移動などで、編集はその場で未保存にしている)
            If sender IsNot Nothing AndAlso sender IsNot _timelineControl Then _timelineControl.btnSaveProject.IsEnabled = True

            ' 既に処理中なら、フラグを立てて終了
            If _isProcessingRenderRequest Then
                ' Later requests are merged into this one flag, however many arrive.
                _needsSubsequentRender = True
                Return
            End If

            ' The follow-up flag is cleared before the work, so only requests that arrive during
            ' this refresh cause another one.
            _isProcessingRenderRequest = True
            _needsSubsequentRender = False

            ' Errors from any step are shown in the status bar instead of being thrown back to the
            ' panel that raised the event.
            Try
                ' 選択されたクリップのトラックの音量を更新
                Dim lastClip As TimelineClipBase = _timelineControl.SelectedClips.LastOrDefault()
                ' The live volumes of the track holding the last selected clip are updated; with
                ' no clip selected this step is skipped.
                If lastClip IsNot Nothing Then
                    Dim t As TrackInfo = Nothing
                    ' インデックスが-1なら別枠トラック、そうでなければインデックスをもとに通常のトラック
                    If lastClip.TrackIndex = -1 Then
                        ' TrackIndex -1 denotes the separate track whose TrackInfo lives in the
                        ' video track header's Tag; TryCast yields Nothing if that Tag holds
                        ' something else.
                        t = TryCast(_timelineControl.videoTrackHeaderBorder.Tag, TrackInfo)
                    ElseIf lastClip.TrackIndex >= 0 AndAlso lastClip.TrackIndex < _timelineControl.Tracks.Count Then
                        t = _timelineControl.Tracks(lastClip.TrackIndex)
                    End If
                    ' Any other index outside Tracks leaves t as Nothing, and no volume update
                    ' happens.
                    If t IsNot Nothing Then _timelineControl.UpdateLiveAudioVolumes(t)
                End If

                ' 先に個別選択モードの状態をセットしておく
                _timelineControl.IsIndividualSelectionMode = settingsPanel.IsIndividualSelectionMode
                ' Both flags are copied into the timeline before the refresh calls below, so those
                ' calls see the current panel settings.
                _timelineControl.TableHighlightEnabled = tableSettingsPanel.IsHighlightEnabled
                ' プレビュー再描画
                _timelineControl.RefreshPreview()
                ' 枠・ハンドル再描画
                _timelineControl.UpdateClip(_isPreviewDragging)
                ' 選択中のクリップのタイムライン上テキスト表示も即座に更新する
                _timelineControl.UpdateSelectedClipsTimelineText()
                ' The calls run in a fixed order: preview, clip frames with the current drag flag,
                ' the selected clips' timeline text, then all clip layouts.
                _timelineControl.UpdateAllClipLayouts()

                ' 表示されている設定パネルのUIと値を同期させる
                If settingsPanel.IsVisible Then
                    ' Only the first visible panel in this order is refreshed: text, shape, table,
                    ' image, audio.
                    settingsPanel.UpdateUI()
                ElseIf _shapeSettingsPanel.IsVisible Then
                    _shapeSettingsPanel.UpdateUI()
                ElseIf tableSettingsPanel.IsVisible Then
                    tableSettingsPanel.UpdateUI()
                ElseIf _imageSettingsPanel.IsVisible Then
                    _imageSettingsPanel.UpdateUI()
                ElseIf _audioSettingsPanel.IsVisible Then
                    _audioSettingsPanel.UpdateUI()
                End If

            Catch ex As Exception
                ' Only the message text is shown; the flags are still reset by the Finally block.
                txtStatusMessage.Text = $"プレビュー更新エラー: {ex.Message}"
            Finally
                ' 描画完了後、Idle優先度でフラグをリセットし、
                ' 待機中の描画要求があればさらに実行
                Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                         ' The reset runs from Finally, so a render that
                                                         ' throws still unblocks later requests. The
                                                         ' exception is shown in txtStatusMessage.
                                                         _isProcessingRenderRequest = False
                                                         ' A follow-up render is raised with sender Nothing,
                                                         ' so it does not enable the save button again.
                                                         If _needsSubsequentRender Then
                                                             OnRenderRequested(Nothing, EventArgs.Empty)
                                                         End If
                                                     End Sub), System.Windows.Threading.DispatcherPriority.ApplicationIdle)
            End Try
        End Sub

        ' キーハンドラとヘルパー関数
        Private Sub Window_PreviewKeyUp(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyUp
            ' Altキーを離したときに常にフラグを更新
            Dim altPressed As Boolean = (Keyboard.Modifiers And ModifierKeys.Alt) = ModifierKeys.Alt
            ' Alt state is recomputed on every key release; crop mode follows it and the frames
            ' are redrawn only when the state actually changed.
            If altPressed <> _isAltPressed Then
                _isAltPressed = altPressed
                _timelineControl.IsCropMode = _isAltPressed
                _timelineControl.UpdateClip(False)
                ' Altキーを単体で押した後にすぐキー操作した際の挙動を抑制するため、イベントを消費する
                e.Handled = True
            End If
        End Sub

        ' =========================================================
        ' キーハンドラ
        ' =========================================================
        Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
            ' スポイトモード中のエスケープキー処理
            If _isEyedropperMode AndAlso e.Key = Key.Escape Then
                ' Escape while picking a colour leaves the mode and hides the indicator without
                ' changing any clip.
                _isEyedropperMode = False
                EyedropperIndicator.Visibility = Visibility.Hidden
                e.Handled = True
                Return
            End If
            ' --- キー変換 (System 修飾キー問題の回避 & デフォルト変数初期化) ---
            Dim pressedKey As Key = e.Key
            ' ユーザーがテキストボックスに入力中（Focusがある）場合やドラッグ中は、
            ' キーを消費せず上位イベントハンドラに譲る
            If TypeOf Keyboard.FocusedElement Is TextBox OrElse
               TypeOf Keyboard.FocusedElement Is PasswordBox OrElse
               _isPreviewDragging Then
                ' 絶対に e.Handled = True としないことで、テキストボックスへの入力を保証する
            Else

                ' e.Key が Key.System の場合、e.SystemKey に実際のキーが入る
                If pressedKey = Key.System Then
                    ' Alt combinations arrive as Key.System with the real key in SystemKey;
                    ' without this swap, Alt+T and Alt+C would never reach their cases.
                    pressedKey = e.SystemKey
                End If

                ' 共通取得するモディファイア状態
                Dim isShift As Boolean = (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift
                ' Modifier states are read from the keyboard rather than from the event, so they
                ' reflect the keys held now.
                Dim isAlt As Boolean = (Keyboard.Modifiers And ModifierKeys.Alt) = ModifierKeys.Alt
                Dim isCtrl As Boolean = (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control

                ' Altキーの押下状態が変わった場合、フラグを更新し描画をトリガー
                If isAlt <> _isAltPressed Then
                    ' Pressing Alt turns crop mode on here, and PreviewKeyUp turns it off when Alt
                    ' is released.
                    _isAltPressed = isAlt
                    _timelineControl.IsCropMode = _isAltPressed
                    _timelineControl.UpdateClip(False)
                End If

                ' All shortcuts below are skipped while a TextBox or PasswordBox has focus or a
                ' preview drag is running, so typing never triggers them.
                Select Case pressedKey
                    Case Key.Left, Key.D1
                        ' Left or 1 steps the playhead back one frame, Right or 2 forward one;
                        ' Shift makes the step 10 frames.
                        _timelineControl.MovePlayheadFrames(If(isShift, -10, -1))
                        e.Handled = True
                    Case Key.Right, Key.D2
                        _timelineControl.MovePlayheadFrames(If(isShift, 10, 1))
                        e.Handled = True

                    Case Key.Delete
                        ' Shift+Delete splits the last selected visual clip at the playhead and
                        ' then deletes that clip instance directly; plain Delete removes the whole
                        ' selection.
                        If isShift Then
                            ' 【切断消去】再生ヘッド位置で切断し、左側のクリップを消去する
                            Dim clip = _timelineControl.SelectedVisualClips.LastOrDefault()
                            ' With no visual clip selected the handler returns without setting
                            ' Handled.
                            If clip Is Nothing Then Return

                            ' The reference is taken before the split, so the instance passed to
                            ' DeleteClipDirect is the one that was selected before splitting.
                            Dim toDel As VisualClip = clip

                            ' 再生ヘッドの位置で切断する（※ SplitSelectedClips() は内部で QuantizeTimeToFrame を通る）
                            _timelineControl.SplitSelectedClips()

                            ' 削除対象のクリップインスタンスを直接指定して消去
                            If toDel IsNot Nothing Then _timelineControl.DeleteClipDirect(toDel)
                        Else
                            _timelineControl.DeleteSelectedClips()
                        End If
                        e.Handled = True

                    ' Q toggles the enlarged track layout and asks the timeline to recompute track
                    ' heights.
                    Case Key.Q
                        ' q　＝　レイアウトの切り替え
                        _timelineControl.IsTrackEnlarged = Not _timelineControl.IsTrackEnlarged
                        ' TimelineControl 内の RefreshTrackHeights を呼び出してレイヤーの表示を更新
                        _timelineControl.RefreshTrackHeights()
                        e.Handled = True

                    Case Key.W
                        ' 枠オプションを順次変更
                        _timelineControl.waku += 1
                        ' Each W press advances waku through 0, 1, 2 and back to 0.
                        If _timelineControl.waku >= 3 Then _timelineControl.waku = 0
                        ' 枠のホストを一度クリア
                        _wakuVisualHost.RenderVisual = Nothing

                        ' Modes 0 and 1 redraw through UpdateWakuOnly; mode 2 leaves the host
                        ' cleared above, so no frame is shown.
                        Dim status As String = ""
                        Select Case _timelineControl.waku
                            Case 0
                                status = "選択枠 ＋ アニメーション枠表示"
                                _timelineControl.UpdateWakuOnly() ' 枠を描く
                            Case 1
                                status = "選択枠のみ表示"
                                _timelineControl.UpdateWakuOnly() ' 選択枠のみ描く
                            Case 2
                                status = "枠なし"
                        End Select

                        txtStatusMessage.Text = "枠表示を [" & status & "] に変更しました"
                        e.Handled = True

                    ' Only Shift+V is handled; plain V passes on unhandled.
                    Case Key.V
                        If isShift Then
                            ' shift + v：クリップの貼り付け
                            Dim mousePosition As Point = Mouse.GetPosition(_timelineControl)
                            ' The paste point is the mouse position relative to the timeline
                            ' control, not to the preview.
                            _timelineControl.PasteClips(mousePosition)
                            e.Handled = True
                        End If
                    ' Alt+T converts to the portrait layout: with Ctrl it adds letterbox bars and
                    ' rescales clips on every eligible track, without Ctrl only the selected
                    ' clips.
                    Case Key.T
                        ' Alt + T：縦長（スマホ）サイズへ変換
                        If isAlt Then
                            If isCtrl Then
                                ' 全トラック対象
                                _timelineControl.CreateLetterboxBars()
                                ' The canvas layers are rebuilt right after the bars are created,
                                ' before the clips are rescaled.
                                OnRequestLayerRebuild()

                                ' メディアをPCサイズからスマホサイズへ変換
                                Dim clips As List(Of VisualClip) = _timelineControl.ProjectClips.OfType(Of VisualClip)().ToList()
                                For Each clip As VisualClip In clips
                                    ' Clips on track indexes 0 and 1 are left untouched; indexes 2
                                    ' and up and the separate track (-1) are scaled.
                                    If clip.TrackIndex > 1 OrElse clip.TrackIndex = -1 Then ' レイヤー2枚目以降、または別枠トラックの素材を変換
                                        Me.ScaleClipToPortrait(clip)
                                    End If
                                Next
                            Else
                                ' 選択クリップ対象
                                For Each clip As VisualClip In _timelineControl.SelectedVisualClips.ToList()
                                    Me.ScaleClipToPortrait(clip)
                                Next
                            End If
                            ' The render is raised with Me as sender, which also enables the save
                            ' button.
                            OnRenderRequested(Me, EventArgs.Empty)
                            e.Handled = True
                        End If

                    ' D asks the timeline to merge the selected text clips.
                    Case Key.D
                        ' テキスト統合
                        _timelineControl.MergeSelectedTextClips()
                        e.Handled = True

                    Case Key.C
                        ' Ctrl+C copies and returns before the split shortcuts below; a non-empty
                        ' result from the copy is shown in the status bar.
                        If isCtrl Then
                            ' Ctrl+C：選択されているクリップコピー
                            Dim copyMessage As String = _timelineControl.CopySelectedClips()
                            If Not String.IsNullOrEmpty(copyMessage) Then
                                txtStatusMessage.Text = $"[{copyMessage}] をコピーしました。"
                            End If
                            e.Handled = True
                            Return
                        End If

                        If isShift Then
                            Dim lastClip = _timelineControl.SelectedVisualClips.LastOrDefault()
                            ' Shift+C on a text clip splits it, fills the left part with the
                            ' current batch text, moves the batch list one entry down, and leaves
                            ' the right part selected.
                            If lastClip IsNot Nothing AndAlso TypeOf lastClip Is TextClip Then
                                ' 分割前の元クリップを保持
                                Dim originalClip = DirectCast(lastClip, TextClip)

                                ' クリップを分割する
                                _timelineControl.SplitSelectedClips()

                                ' 分割後の右側クリップを取得
                                Dim newClip = _timelineControl.SelectedVisualClips.LastOrDefault()
                                ' 分割時の選択が右側クリップなので、元クリップを再度選択してバッチテキストを貼り付け
                                _timelineControl.SelectClip(originalClip, False)
                                ' The text goes into the left part, which is reselected first
                                ' because the split leaves the right part selected.
                                ApplyBatchTextToClip(originalClip)

                                ' リストの選択位置を次に移動
                                If lstBatchText.SelectedIndex < lstBatchText.Items.Count - 1 Then
                                    ' The list stops at its last entry; when the last entry has
                                    ' been used, the index stays there.
                                    lstBatchText.SelectedIndex += 1
                                    lstBatchText.ScrollIntoView(lstBatchText.SelectedItem)
                                End If

                                ' 選択を分割後の右側クリップに再度切り替える
                                _timelineControl.SelectClip(newClip, False)
                                ' 分割は済んでいるので、下の C の分割を重ねない
                                e.Handled = True
                                ' Returning here keeps the plain C split below from running on the
                                ' same key press.
                                Return
                            End If
                        End If

                        ' Alt+C splits at the clip under the mouse on the timeline; plain C and
                        ' Shift+C on non-text clips split the selection at the playhead.
                        If isAlt Then ' マウス位置で切断する
                            Dim mousePosition As Point = Mouse.GetPosition(_timelineControl)
                            _timelineControl.SplitClipAtMouseTrack(mousePosition)
                        Else
                            ' 選択クリップで切断する
                            _timelineControl.SplitSelectedClips()
                        End If
                        e.Handled = True

                    ' Shift+S selects clips between points in the timeline; plain S passes on
                    ' unhandled.
                    Case Key.S
                        If isShift Then
                            ' SelectClipsBetween は内部で QuantizeTimeToFrame を通る
                            _timelineControl.SelectClipsBetween()
                            e.Handled = True
                        End If

                    ' Ctrl or Shift with Space calls startPlayback; plain Space toggles playback.
                    Case Key.Space
                        ' shift / Ctrl + Space：高速再生
                        If isCtrl Or isShift Then
                            _timelineControl.startPlayback()
                        Else
                            ' スペース：再生ヘッドの停止/再生を切り替える
                            _timelineControl.TogglePlayback()
                        End If
                        e.Handled = True

                    ' F1, F4, F5 and F8 jump the playhead to the first clip, the previous clip
                    ' start, the next clip start and the last clip end.
                    Case Key.F1
                        ' 最初のクリップに再生ヘッドを移動
                        _timelineControl.JumpToFirstClip()
                        e.Handled = True

                    Case Key.F4
                        ' 前のクリップの先頭に移動
                        _timelineControl.JumpToPreviousClip()
                        e.Handled = True

                    Case Key.F5
                        ' 次のクリップの先頭に移動
                        _timelineControl.JumpToNextClip()
                        e.Handled = True

                    Case Key.F8
                        ' 最後のクリップの終端に移動
                        _timelineControl.JumpToLastClip()
                        e.Handled = True

                    ' F2 and F3 are consumed with no action so the keys do nothing in this window.
                    Case Key.F3
                        ' 予約キー（処理なし）
                        e.Handled = True

                    Case Key.F2
                        ' 予約キー（処理なし）
                        e.Handled = True

                    ' The key under Esc cycles the alpha of the two black side masks: 0 to 187,
                    ' 187 to 255, and any other value, including 255, back to 0.
                    Case Key.Oem3
                        ' The mask fill is expected to be a SolidColorBrush; TryCast gives Nothing
                        ' for any other brush type.
                        Dim currentFill = TryCast(maskLeft.Fill, SolidColorBrush)
                        Dim currentA = currentFill.Color.A
                        Dim nextA As Byte
                        ' マスク(黒)のAlpha値を「完全透明(A=0) → 半透明(A=187) → 完全不透明(A=255)」の順で循環させる
                        If currentA = 0 Then
                            ' 完全透明の時
                            nextA = 187
                        ElseIf currentA = 187 Then
                            ' 半透明の時
                            nextA = 255
                        Else
                            ' 不透明の時
                            nextA = 0
                        End If

                        ' Alpha値を更新した新しい黒ブラシを生成
                        Dim maskblend As New SolidColorBrush(Color.FromArgb(nextA, 0, 0, 0))

                        ' ブラシを設定
                        maskLeft.Fill = maskblend
                        ' Both masks get the same brush instance, so they always share one alpha.
                        maskRight.Fill = maskblend
                        e.Handled = True

                End Select
            End If
        End Sub
        ''' <summary>
        ''' Shrinks a clip toward the centre of the 1920×1080 frame by a fixed factor of about
        ''' 0.317. A non-text clip at X 1560 moves to 960 + 600 × 0.31667 ≈ 1150. Sizes, fonts,
        ''' borders, paddings and shadow values are multiplied by the same factor, so the layout
        ''' keeps its proportions.
        ''' </summary>
        Private Sub ScaleClipToPortrait(vClip As VisualClip)
            Dim scaleFactor As Double = 0.31666666666666665
            ' (960, 540) is the centre of the 1920×1080 coordinate space that all clip positions
            ' use.
            Dim centerPos As New Point(960, 540)

            ' 1. クリップ自体の座標をスケール（テキスト以外）
            If Not TypeOf (vClip) Is TextClip Then
                ' Text clips skip this step because their position is rebuilt per content slot
                ' below.
                Dim oldPosX As Double = vClip.Position.X - centerPos.X
                Dim oldPosY As Double = vClip.Position.Y - centerPos.Y
                vClip.Position = New Point(centerPos.X + oldPosX * scaleFactor, centerPos.Y + oldPosY * scaleFactor)
            End If

            ' テキストのスケール
            If TypeOf (vClip) Is TextClip Then
                ' Every content slot in AllContents is scaled, so the start, normal and end states
                ' all keep matching proportions.
                Dim tClip = DirectCast(vClip, TextClip)
                ' 2. 各フレームのプロパティをスケール
                For Each frameContent In tClip.AllContents.Values
                    ' Alignment に応じた基準座標の算出
                    Dim parentCenterX As Double = 0.0
                    Dim parentCenterY As Double = 0.0

                    ' AdjustPosition is relative to an anchor chosen by alignment: 0 for left or
                    ' top, the centre for Center, 1920 or 1080 for Right or Bottom.
                    Select Case frameContent.HorizontalAlignment
                        Case HorizontalAlignment.Center : parentCenterX = centerPos.X
                        Case HorizontalAlignment.Right : parentCenterX = 1920.0
                    End Select
                    Select Case frameContent.VerticalAlignment
                        Case VerticalAlignment.Center : parentCenterY = centerPos.Y
                        Case VerticalAlignment.Bottom : parentCenterY = 1080.0
                    End Select

                    ' 絶対座標から中心を原点とした相対座標に変換してからスケール
                    Dim currentAbsX As Double = parentCenterX + frameContent.AdjustPosition.X
                    ' Example: a right-aligned slot with AdjustPosition.X −100 sits at absolute
                    ' 1820, scales to 960 + 860 × 0.31667 ≈ 1232.3, and is stored back as 1232.3 −
                    ' 1920 ≈ −687.7.
                    Dim currentAbsY As Double = parentCenterY + frameContent.AdjustPosition.Y

                    Dim newAbsX As Double = centerPos.X + (currentAbsX - centerPos.X) * scaleFactor
                    Dim newAbsY As Double = centerPos.Y + (currentAbsY - centerPos.Y) * scaleFactor

                    ' 再度基準座標からの相対座標に戻す
                    frameContent.AdjustPosition = New Point(newAbsX - parentCenterX, newAbsY - parentCenterY)

                    ' 親コンテナの座標は AdjustPosition と完全に一致させる
                    vClip.Position = frameContent.AdjustPosition

                    ' 2. スケール関連
                    frameContent.DefaultFontSize *= scaleFactor
                    ' Kerning and line spacing are scaled with the font size so the text block
                    ' shrinks evenly.
                    frameContent.GlobalKerning *= scaleFactor
                    frameContent.LineSpacing *= scaleFactor
                    ' NeedsLayout is set so the slot is laid out again with the new sizes.
                    frameContent.NeedsLayout = True

                    ' 3. 1文字ずつのスケール
                    For Each c In frameContent.Characters
                        ' Per-character sizes and offsets are scaled too; without this,
                        ' custom-sized or moved characters would keep their old size.
                        c.FontSize *= scaleFactor
                        c.Offset = New Point(c.Offset.X * scaleFactor, c.Offset.Y * scaleFactor)
                    Next

                    ' 4. 装飾のスケール
                    For Each dec In frameContent.Decorations
                        ' Decoration sizes shrink by the same factor as the text they decorate.
                        dec.Size *= scaleFactor
                    Next

                    ' 5. 影とベーススタイルのスケール
                    frameContent.ShadowSize *= scaleFactor
                    ' Shadow and base-style values are lengths in the same space, so they are
                    ' scaled as well.
                    frameContent.ShadowBlur *= scaleFactor

                    ' BaseSettings carries its own borders, paddings, shadow and ShapeOption
                    ' values; all of them take the same factor.
                    With frameContent.BaseSettings
                        .BorderThickness *= scaleFactor
                        .PaddingTop *= scaleFactor
                        .PaddingBottom *= scaleFactor
                        .PaddingLeft *= scaleFactor
                        .PaddingRight *= scaleFactor
                        .ShadowSize *= scaleFactor
                        .ShadowBlur *= scaleFactor
                        .ShapeOption *= scaleFactor
                    End With
                Next
            ElseIf TypeOf (vClip) Is ShapeClip Then
                ' 図形オブジェクトのスケール
                Dim scontent = DirectCast(vClip, ShapeClip).Content
                ' The shape's content centre is set to the clip's already scaled position, then
                ' its sizes are scaled.
                scontent.CenterPosition = vClip.Position ' 中心座標をシンクロ
                scontent.Width *= scaleFactor
                scontent.Height *= scaleFactor
                scontent.BorderThickness *= scaleFactor

                ' Only rectangles, arrows, rings and crosses scale option values; ellipses, stars
                ' and speech bubbles keep theirs as they are.
                Select Case scontent.ShapeType
                    Case ShapeType.Rectangle
                        scontent.OptionValue1 *= scaleFactor
                    Case ShapeType.Arrow
                        scontent.OptionValue1 *= scaleFactor
                        scontent.OptionValue2 *= scaleFactor
                    ' These shape types have no option value scaled here.
                    Case ShapeType.Ellipse, ShapeType.Star, ShapeType.SpeechBubble
                    Case ShapeType.Ring, ShapeType.Cross
                        scontent.OptionValue1 *= scaleFactor
                End Select
            ElseIf TypeOf (vClip) Is TableClip Then
                '表のスケール
                Dim tcontent = DirectCast(vClip, TableClip).Content
                ' The table is moved to the scaled clip position; column widths, row heights and
                ' cell fonts and offsets then shrink by the same factor.
                tcontent.Position = vClip.Position ' 表の描画位置も同じ座標に
                tcontent.BorderThickness *= scaleFactor
                ' Each column width and row height is scaled in place in its list.
                For i As Integer = 0 To tcontent.ColumnWidths.Count - 1
                    tcontent.ColumnWidths(i) *= scaleFactor
                Next

                For i As Integer = 0 To tcontent.RowHeights.Count - 1
                    tcontent.RowHeights(i) *= scaleFactor
                Next

                ' Cell text size and offsets are scaled so the text stays inside the smaller
                ' cells.
                For Each cellData In tcontent.Cells
                    cellData.FontSize *= scaleFactor
                    cellData.OffsetX *= scaleFactor
                    cellData.OffsetY *= scaleFactor
                Next

            ElseIf TypeOf (vClip) Is ImageClip Then
                '画像のスケール
                Dim scontent = DirectCast(vClip, ImageClip).Content
                ' Images and videos change only size here; their position was already scaled in
                ' the first step.
                scontent.Width *= scaleFactor
                scontent.Height *= scaleFactor
            ElseIf TypeOf (vClip) Is VideoClip Then
                '動画のスケール
                With DirectCast(vClip, VideoClip)
                    ' Video clips keep their size on the clip itself rather than on a content
                    ' object.
                    .Width *= scaleFactor
                    .Height *= scaleFactor
                End With
            End If
        End Sub

        ''' <summary>
        ''' Scales the selected visual clips by one step per wheel event: up multiplies by 1.1, or
        ''' 1.5 with Shift, and down divides by the same amount, so one notch up and one down cancel
        ''' out. Positions scale about the clips' centroid, or about the frame centre with Ctrl, and
        ''' a single render follows all the changes.
        ''' </summary>
        Private Sub PreviewCanvas_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs) Handles PreviewCanvas.PreviewMouseWheel
            Dim leadClip As VisualClip = _timelineControl.SelectedVisualClips.LastOrDefault()
            ' A locked last-selected clip blocks the whole wheel action, even for the other
            ' selected clips.
            If leadClip IsNot Nothing AndAlso leadClip.IsLockedAtRuntime Then Return

            ' Events arriving before the previous step's idle reset are consumed and dropped, so a
            ' fast wheel spin applies fewer steps than notches.
            If _isWheelProcessing Then
                e.Handled = True
                Return
            End If
            ' The flag is cleared at ApplicationIdle after the render, or at once when nothing is
            ' selected.
            _isWheelProcessing = True

            Dim selectedClips As List(Of VisualClip) = _timelineControl.SelectedVisualClips.ToList()
            ' With nothing selected the event is not marked handled, so the canvas can still use
            ' it.
            If selectedClips.Count = 0 Then
                _isWheelProcessing = False
                Exit Sub
            End If

            ' 1. スケールの倍率を計算
            ' 通常: ホイール1つで10%ずつ (1.1倍)
            ' Shift押下時: ホイール1つで50%ずつ変化 (1.5倍)
            Dim normalStepPercentage As Double = 0.1 ' 10%
            ' Example: a wheel-down with Shift gives 1 / 1.5 ≈ 0.667.
            Dim shiftStepPercentage As Double = 0.5  ' 50%

            ' 現在のキー状態を確認
            Dim isShiftPressed As Boolean = (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift

            ' 適用するパーセンテージを決定
            Dim appliedStepPercentage As Double = If(isShiftPressed, shiftStepPercentage, normalStepPercentage)

            ' 拡大率(scaleFactor)を決定
            ' 例: 10%の場合、上昇時は1.0 + 0.1 = 1.1, 下降時は 1.0 / (1.0 + 0.1) ≒ 0.909
            Dim scaleFactor As Double = If(e.Delta > 0, 1.0 + appliedStepPercentage, 1.0 / (1.0 + appliedStepPercentage))

            ' 2. 中心点を決定（全選択オブジェクトの重心）
            Dim avgX As Double = selectedClips.Average(Function(c) c.Position.X)
            ' The centroid uses clip Positions; a clip at X 1160 scaled by 1.1 about 960 moves to
            ' 960 + 200 × 1.1 = 1180.
            Dim avgY As Double = selectedClips.Average(Function(c) c.Position.Y)
            Dim centerPos As New Point(avgX, avgY)

            ' Ctrl押下時は画面中央を基準にする
            If (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control Then
                ' With Ctrl, (960, 540), the centre of the frame, replaces the centroid.
                centerPos = New Point(960, 540)
            End If

            ' 3.全選択クリップをループして座標計算
            For Each vClip As VisualClip In selectedClips

                ' 位置の計算と適用（まとめて操作がONの時のみ）
                If Not settingsPanel.IsIndividualSelectionMode Then
                    ' 自身と中心の相対距離を拡大
                    Dim relX As Double = vClip.Position.X - centerPos.X
                    ' Positions only move when the individual selection mode is off; in that mode
                    ' every clip stays where it is.
                    Dim relY As Double = vClip.Position.Y - centerPos.Y
                    Dim newPos As New Point(centerPos.X + (relX * scaleFactor), centerPos.Y + (relY * scaleFactor))
                    vClip.Position = newPos
                End If

                ' Text clips are changed only in the content slot for the current edit index (100,
                ' 0 or 299), so IN or OUT editing scales just that state.
                If TypeOf (vClip) Is TextClip Then
                    Dim tClip = DirectCast(vClip, TextClip)
                    ' This indexes AllContents directly; PanelChange calls EnsureSlot for the 0
                    ' and 299 slots before those indexes are used.
                    Dim targetObj = tClip.AllContents(_currentEditIndex)
                    If Not settingsPanel.IsIndividualSelectionMode Then
                        ' The text slot's AdjustPosition follows the clip's new position so both
                        ' stay equal.
                        targetObj.AdjustPosition = vClip.Position
                    End If
                    ' The slot is laid out again in both modes, since either sizes or scales
                    ' change.
                    targetObj.NeedsLayout = True

                    If settingsPanel.IsIndividualSelectionMode Then
                        ' 選択中の文字だけをスケールする
                        For Each c In targetObj.Characters
                            If c.IsSelected Then
                                ' In individual mode only the selected characters grow or shrink,
                                ' through their own Scale; font size and layout values stay.
                                c.Scale = New Point(c.Scale.X * scaleFactor, c.Scale.Y * scaleFactor)
                            End If
                        Next
                    Else
                        ' 通常（まとめて操作）モード: フレーム全体をスケール
                        targetObj.DefaultFontSize *= scaleFactor
                        ' Kerning and line spacing scale with the default font size so the block
                        ' keeps its proportions.
                        targetObj.GlobalKerning *= scaleFactor
                        targetObj.LineSpacing *= scaleFactor

                        ' 各文字のサイズと位置もまとめてスケールする
                        For Each c In targetObj.Characters
                            ' Character font sizes and offsets follow the same factor as the
                            ' default size.
                            c.FontSize *= scaleFactor
                            c.Offset = New Point(c.Offset.X * scaleFactor, c.Offset.Y * scaleFactor)
                        Next
                    End If
                ElseIf TypeOf (vClip) Is ShapeClip Then
                    ' 図形オブジェクトのスケール
                    Dim scontent = DirectCast(vClip, ShapeClip).Content
                    ' Shape sizes and size-dependent options scale by the same factor as in
                    ' ScaleClipToPortrait.
                    scontent.Width *= scaleFactor
                    scontent.Height *= scaleFactor

                    Select Case scontent.ShapeType
                        Case ShapeType.Rectangle
                            scontent.OptionValue1 *= scaleFactor
                        Case ShapeType.Arrow
                            scontent.OptionValue1 *= scaleFactor
                            scontent.OptionValue2 *= scaleFactor
                        Case ShapeType.Ellipse, ShapeType.Star, ShapeType.SpeechBubble
                        Case ShapeType.Ring, ShapeType.Cross
                            scontent.OptionValue1 *= scaleFactor
                    End Select

                    ' After scaling, the shape centre follows the clip and the hit box is set to
                    ' the new size so clicks land on the visible shape.
                    scontent.CenterPosition = vClip.Position
                    ' Hit sizes are updated for shapes, images and videos, but not for text or
                    ' table clips.
                    vClip.HitWidth = scontent.Width
                    vClip.HitHeight = scontent.Height
                ElseIf TypeOf (vClip) Is TableClip Then
                    '表のスケール
                    Dim tcontent = DirectCast(vClip, TableClip).Content

                    ' Table columns, rows and cell text scale, and the table is then moved to the
                    ' clip position.
                    For i As Integer = 0 To tcontent.ColumnWidths.Count - 1
                        tcontent.ColumnWidths(i) *= scaleFactor
                    Next

                    For i As Integer = 0 To tcontent.RowHeights.Count - 1
                        tcontent.RowHeights(i) *= scaleFactor
                    Next

                    For Each cellData In tcontent.Cells
                        cellData.FontSize *= scaleFactor
                        cellData.OffsetX *= scaleFactor
                        cellData.OffsetY *= scaleFactor
                    Next

                    tcontent.Position = vClip.Position
                ElseIf TypeOf (vClip) Is ImageClip Then
                    '画像のスケール
                    Dim iclip = DirectCast(vClip, ImageClip)
                    Dim icontent = iclip.Content
                    icontent.Width *= scaleFactor
                    icontent.Height *= scaleFactor
                    ' The image hit box is copied from the resized content.
                    iclip.HitWidth = iclip.Content.Width
                    iclip.HitHeight = iclip.Content.Height
                ElseIf TypeOf (vClip) Is VideoClip Then
                    '動画のスケール
                    With DirectCast(vClip, VideoClip)
                        ' Videos store size and hit box on the clip itself.
                        .Width *= scaleFactor
                        .Height *= scaleFactor
                        .HitWidth = .Width
                        .HitHeight = .Height
                    End With

                End If

            Next

            ' 全てのオブジェクトのスケール計算が終わった後に、一度だけ描画要求を出す
            OnRenderRequested(Me, EventArgs.Empty)

            ' The reset waits for ApplicationIdle, after the render and other queued work, so at
            ' most one scale step runs per idle cycle.
            Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                     _isWheelProcessing = False
                                                 End Sub), System.Windows.Threading.DispatcherPriority.ApplicationIdle)
            ' 処理を完了したことをイベント側に伝える
            e.Handled = True

        End Sub

        ''' <summary>
        ''' Shows the app settings dialog; only an OK result reloads settings, rebuilds the
        ''' auto-save timer and redraws the frames.
        ''' </summary>
        Private Sub BtnOpenSettings_Click(sender As Object, e As RoutedEventArgs)
            Dim appConfigWindow As New AppConfigWindow()
            appConfigWindow.Owner = Window.GetWindow(Me)
            If appConfigWindow.ShowDialog() = True Then
                ' 設定が保存されたら TimelineControl に再読み込みさせる
                _timelineControl.LoadAppSettings()
                ' Settings can change the auto-save interval, so the timer is rebuilt with the
                ' reloaded value.
                OnAppSettingsChanged()
                ' 枠の色や線の太さも変わるため、即時再描画
                _timelineControl.UpdateClip(False)
            End If
        End Sub
        ''' <summary>
        ''' Blocks wheel events until the previous scale step's idle callback runs.
        ''' </summary>
        Private _isWheelProcessing As Boolean = False
        ''' <summary>
        ''' Set on the close path that runs the cleanup; any later Closing event returns at once, so
        ''' the prompt and cleanup run only once.
        ''' </summary>
        Private _isFinalSaving As Boolean = False
        Private _isResizeFixedAspect As Boolean = False
        ''' <summary>
        ''' Width divided by height at resize start, used to keep the aspect ratio; when the
        ''' starting height is 0 the previous ratio is kept.
        ''' </summary>
        Private _initialAspectRatio As Double = 1.0
        Private scheck As Boolean = False

        ''' <summary>
        ''' Clears every child of the preview canvas and adds back the main host and then the waku
        ''' host; children added later draw on top, so the waku host is always above.
        ''' </summary>
        Private Sub OnRequestLayerRebuild()
            ' レイヤーを作り直す前に、古い_mainVisualHostを一度外す
            PreviewCanvas.Children.Clear()
            ' Child order sets drawing order: main content first, the waku overlay above it.
            PreviewCanvas.Children.Add(_mainVisualHost)
            ' 選択枠を前面へ
            PreviewCanvas.Children.Add(_wakuVisualHost)
        End Sub

        ''' <summary>
        ''' Applies per-track visuals and opacities to the track hosts; tracks missing from a
        ''' dictionary get no visual and full opacity, and every host's Effect is cleared here.
        ''' </summary>
        Private Sub OnOverlayUpdated(visuals As Dictionary(Of TrackInfo, Visual), shadowDict As Dictionary(Of TrackInfo, ShadowInfo), wakuVisual As Visual, opacityDict As Dictionary(Of TrackInfo, Double))
            For Each kvp In trackVisualHosts
                Dim t As TrackInfo = kvp.Key
                Dim host As VisualHost = kvp.Value

                ' Visualの適用
                If visuals.ContainsKey(t) Then
                    ' Hosts whose track has no entry are cleared so they stop showing an old
                    ' frame.
                    host.RenderVisual = visuals(t)
                Else
                    host.RenderVisual = Nothing
                End If

                ' 影の適用
                host.Effect = Nothing

                ' Opacity の適用
                If opacityDict.ContainsKey(t) Then
                    ' Opacity comes from opacityDict and falls back to 1.0 (fully opaque) for
                    ' tracks without an entry.
                    host.Opacity = opacityDict(t)
                Else
                    ' Resetting to 1.0 keeps a lower opacity from a previous update from sticking
                    ' to the host.
                    host.Opacity = 1.0
                End If
            Next

            ' 枠の適用
            _wakuVisualHost.RenderVisual = wakuVisual
        End Sub
        ''' <summary>
        ''' Sets the main host's visual through Dispatcher.Invoke, so the event may be raised from
        ''' another thread; that thread blocks until the UI thread has assigned it.
        ''' </summary>
        Private Sub OnPreviewImageUpdated(v As Visual)
            Me.Dispatcher.Invoke(Sub()
                                     _mainVisualHost.RenderVisual = v
                                 End Sub)
        End Sub

        ' 互換用（2引数）
        Private Sub OnOverlayUpdated(visuals As Dictionary(Of TrackInfo, Visual), shadowDict As Dictionary(Of TrackInfo, ShadowInfo))
            ' Two-argument overload: same visual handling as above, plus a drop shadow for tracks
            ' that have ShadowInfo; it does not touch opacity.
            For Each kvp In trackVisualHosts
                Dim t As TrackInfo = kvp.Key
                Dim host As VisualHost = kvp.Value

                If visuals.ContainsKey(t) Then
                    host.RenderVisual = visuals(t)
                Else
                    host.RenderVisual = Nothing
                End If

                ' 影の適用
                If shadowDict.ContainsKey(t) Then
                    ' Colour, blur, direction and depth are copied from ShadowInfo; the shadow's
                    ' own opacity is always 1.0.
                    Dim info = shadowDict(t)
                    Dim ds As New DropShadowEffect()
                    ds.Color = info.Color
                    ds.BlurRadius = info.BlurRadius
                    ds.Direction = info.Direction
                    ds.ShadowDepth = info.ShadowDepth
                    ' Any shadow transparency must come from the alpha of info.Color, since the
                    ' effect's Opacity is fixed at 1.0.
                    ds.Opacity = 1.0
                    host.Effect = ds
                Else
                    host.Effect = Nothing
                End If
            Next
        End Sub


        ''' <summary>
        ''' Shows the progress overlay with the given message; Invoke lets the timeline raise this
        ''' from a worker thread.
        ''' </summary>
        Private Sub OnProgressStarted(message As String)
            Me.Dispatcher.Invoke(Sub()
                                     processingFileName.Text = message
                                     processingOverlay.Visibility = Visibility.Visible
                                 End Sub)
        End Sub

        ''' <summary>
        ''' Hides the overlay again through the UI thread.
        ''' </summary>
        Private Sub OnProgressFinished()
            Me.Dispatcher.Invoke(Sub()
                                     processingOverlay.Visibility = Visibility.Hidden
                                 End Sub)
        End Sub

        ' テキスト編集パネルへ移行
        Private Sub ShowTextEditPanels()
            ' Shows the tab row with the text panel in the scroll viewer and highlights the text
            ' tab over the decoration tab.
            TabHost.Visibility = Visibility.Visible
            ScrollViewerHost.Visibility = Visibility.Visible
            ' ScrollViewerの設定を変更
            RightPanelScrollViewer.CanContentScroll = True
            ' Logical scrolling and vertical-only panning are set for the text panel;
            ' ShowMediaPoolPanel changes both back.
            RightPanelScrollViewer.PanningMode = PanningMode.VerticalOnly
            RightPanelScrollViewer.Content = settingsPanel
            ' デフォルトでtextパネルを選択
            BorderTabTextEdit.Background = New SolidColorBrush(Color.FromRgb(64, 64, 64)) ' #404040
            BorderTabDecoration.Background = New SolidColorBrush(Color.FromRgb(16, 16, 16)) ' #101010
        End Sub
        'メディアプール
        Private Sub ShowMediaPoolPanel()
            ' Shows the media pool without the tab row and with pixel scrolling and no panning.
            TabHost.Visibility = Visibility.Collapsed
            ScrollViewerHost.Visibility = Visibility.Visible
            ' MediaPoolControl 側で仮想化やPanningModeが設定済みであるため、固定値を解除しWPF標準の挙動に任せる。
            RightPanelScrollViewer.CanContentScroll = False
            ' CanContentScroll False means scrolling by pixels rather than by item.
            RightPanelScrollViewer.PanningMode = PanningMode.None
            RightPanelScrollViewer.Content = mediaPoolControl
        End Sub

        ' タブ切り替え処理　テキスト編集⇔装飾
        Private Sub SwitchTab_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
            ' Switches the scroll viewer between the text and decoration panels; clicks from
            ' anything that is not a Border, or from other tab names, do nothing.
            Dim clickedTab As Border = TryCast(sender, Border)
            If clickedTab Is Nothing Then Return

            ' The highlighted tab is painted #404040 and the other #101010, matching
            ' ShowTextEditPanels.
            If clickedTab.Name = "BorderTabTextEdit" Then
                ' テキスト編集パネルを表示
                RightPanelScrollViewer.Content = settingsPanel
                BorderTabTextEdit.Background = New SolidColorBrush(Color.FromRgb(64, 64, 64)) ' #404040
                BorderTabDecoration.Background = New SolidColorBrush(Color.FromRgb(16, 16, 16)) ' #101010

            ElseIf clickedTab.Name = "BorderTabDecoration" Then
                ' 装飾パネルを表示
                RightPanelScrollViewer.Content = decorationPanel
                BorderTabTextEdit.Background = New SolidColorBrush(Color.FromRgb(16, 16, 16)) ' #101010
                BorderTabDecoration.Background = New SolidColorBrush(Color.FromRgb(64, 64, 64)) ' #404040
            End If
        End Sub


        ''' <summary>
        ''' A resize redraws all clips; the Nothing check covers a window built by the parameterless
        ''' constructor, which has no timeline control.
        ''' </summary>
        Private Sub EditorWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
            ' ウィンドウのサイズが変わったらクリップ描画を再構築する
            If _timelineControl IsNot Nothing Then
                _timelineControl.DrawAllClips(True)
            End If
        End Sub

        ' ウィンドウ全体でのマウス移動を検知してスポイトのプレビューを行う
        Private Sub Window_PreviewMouseMove(sender As Object, e As MouseEventArgs) Handles Me.PreviewMouseMove
            ' Eyedropper tracking pauses during playback, so the indicator and colour freeze until
            ' playback stops.
            If _timelineControl.isMediaPlaying Then Return

            ' スポイトモード中の追尾プレビュー
            If _isEyedropperMode Then
                ' The indicator tracks the mouse 15 units below it, as in OnEyedropperRequested.
                Dim canvasPos As Point = e.GetPosition(EyedropperCanvas)

                ' インジケータ（円）をマウスより少し下へオフセットして追従させ、カーソルに隠れないようにする
                Canvas.SetLeft(EyedropperIndicator, canvasPos.X)
                Canvas.SetTop(EyedropperIndicator, canvasPos.Y + 15)

                ' 現在のスクリーン色をすぐに反映する
                Dim screenPos As Point = Me.PointToScreen(e.GetPosition(Me))
                ' The screen point is taken from the mouse position relative to this window, so
                ' the pick also works outside the preview.
                Dim col As Color = GetColorAtScreenPoint(screenPos)

                EyedropperColorPreview.Color = col
            End If
        End Sub


        ' スクリーン絶対座標の色を取得する
        Private Function GetColorAtScreenPoint(screenPoint As Point) As Color
            ' Same single-pixel capture as GetPixelColor, but any failure returns Transparent
            ' instead of throwing.
            Try
                Using bmp As New System.Drawing.Bitmap(1, 1)
                    Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmp)
                        g.CopyFromScreen(CInt(screenPoint.X), CInt(screenPoint.Y), 0, 0, New System.Drawing.Size(1, 1))
                    End Using
                    Dim pixel As System.Drawing.Color = bmp.GetPixel(0, 0)
                    Return Color.FromRgb(pixel.R, pixel.G, pixel.B)
                End Using
            Catch
                ' Transparent has alpha 0, unlike every successful read, which is opaque.
                Return Colors.Transparent
            End Try
        End Function

        ' ウィンドウリサイズボタン
        Private Sub BtnMinimize_Click(sender As Object, e As RoutedEventArgs)
            ' The custom title bar buttons minimize, maximize or restore, and close the window.
            Me.WindowState = WindowState.Minimized
        End Sub
        Private Sub BtnMaximize_Click(sender As Object, e As RoutedEventArgs)
            If Me.WindowState = WindowState.Maximized Then
                Me.WindowState = WindowState.Normal
            Else
                ' Before maximizing, the maximum size is capped to the work area plus 8 in each
                ' direction.
                Me.MaxHeight = SystemParameters.WorkArea.Height + 8
                Me.MaxWidth = SystemParameters.WorkArea.Width + 8
                Me.WindowState = WindowState.Maximized
            End If
        End Sub
        ''' <summary>
        ''' Close raises Closing, which may cancel and prompt to save.
        ''' </summary>
        Private Sub BtnClose_Click(sender As Object, e As RoutedEventArgs)
            Me.Close()
        End Sub

        ''' <summary>
        ''' Puts the animation menu back to its collapsed state and unselects every tab, keeping
        ''' "Reset" tabs as "Reset".
        ''' </summary>
        Private Sub ResetAnimationUI()
            BtnAnimMain.Visibility = Visibility.Visible
            AnimSubGroup.Visibility = Visibility.Collapsed
            ReturnMain.Visibility = Visibility.Collapsed
            ' Same reset loop as in the tab handler, without choosing a new tab.
            For Each b In AllTabs
                Dim tab As Border = b
                ' リセットモードなら"Reset"、通常モードなら"False"に固定
                tab.Tag = If(IsReset(tab), "Reset", "False")
                ' 見た目も初期状態に戻す
                b.BorderBrush = NormalBorder
                b.Background = NormalBg
            Next
        End Sub

        ''' <summary>
        ''' Shows the right-hand panel for a panel name; the common steps first hide the tab row,
        ''' dim both text tabs, end colour picking and show the menu area, and each case then sets
        ''' the content. The scroll viewer returns to the top at the end, except for ReturnMain.
        ''' </summary>
        Private Sub PanelChange(panelName As String)
            ' Both text tabs are dimmed first; only the cases that show the text panel highlight
            ' the text tab again.
            TabHost.Visibility = Visibility.Collapsed
            BorderTabTextEdit.Background = New SolidColorBrush(Color.FromRgb(16, 16, 16))
            BorderTabDecoration.Background = New SolidColorBrush(Color.FromRgb(16, 16, 16))
            ' スポイトモードの強制解除処理
            _isEyedropperMode = False
            EyedropperIndicator.Visibility = Visibility.Hidden
            ' The menu area is visible by default; the media, shape, table, image and audio cases
            ' hide it again.
            MenuAreaHost.Visibility = Visibility.Visible
            ' 1. まずパネルの内容を設定（TextBoxのFocusイベント発生前にテキストがセットされる）
            Select Case panelName
                ' ReturnMain goes back to the normal edit state and rebuilds the panel for the
                ' current selection through OnClipSelected.
                Case "ReturnMain"
                    settingsPanel.Background = New SolidColorBrush(Color.FromRgb(64, 64, 64)) ' #404040
                    ' 100 is the normal edit slot; 0 and 299 are used for IN and OUT editing.
                    _currentEditIndex = 100
                    ResetAnimationUI()
                    ' 個別選択モードを解除
                    settingsPanel.chkIndividualSelection.IsChecked = False
                    ReturnMain.Visibility = Visibility.Hidden
                    Dim lastVClip As VisualClip = _timelineControl.SelectedVisualClips.LastOrDefault()
                    ' OnClipSelected calls PanelChange again for the clip type, so this call ends
                    ' after the nested one has finished.
                    OnClipSelected(lastVClip)
                    ' The early return skips the scroll reset below; the nested PanelChange has
                    ' already done it.
                    Return
                ' The menu area is set collapsed twice with the content change in between; the end
                ' state is the same.
                Case "media"
                    MenuAreaHost.Visibility = Visibility.Collapsed
                    RightPanelScrollViewer.Content = mediaPoolControl
                    MenuAreaHost.Visibility = Visibility.Collapsed

                Case "text"
                    RightPanelScrollViewer.Content = settingsPanel
                    TabHost.Visibility = Visibility.Visible
                    BorderTabTextEdit.Background = New SolidColorBrush(Color.FromRgb(64, 64, 64)) ' #404040

                ' The animation settings panel receives the last selected visual clip, which may
                ' be Nothing; the edit index is not changed.
                Case "BtnAnimConfig"
                    ' アニメーション動作設定パネルへの切り替え処理
                    Dim vClip As VisualClip = _timelineControl.SelectedVisualClips.LastOrDefault()
                    ' SetClip runs before the panel becomes the content, so it is filled by the
                    ' time it shows.
                    _animBehaviorPanel.SetClip(vClip) ' パネルにクリップを渡す
                    RightPanelScrollViewer.Content = _animBehaviorPanel
                    TabHost.Visibility = Visibility.Collapsed
                    ' _currentEditIndex は通常のまま100

                Case "BtnAnimStay"
                    Dim vClip As VisualClip = _timelineControl.SelectedVisualClips.LastOrDefault()
                    If vClip IsNot Nothing AndAlso TypeOf vClip Is TextClip Then
                        Dim tClip = DirectCast(vClip, TextClip)
                        ' 通常状態(Stay)に戻す
                        _currentEditIndex = 100
                        settingsPanel.Background = New SolidColorBrush(Color.FromRgb(64, 64, 64)) ' #404040
                        ' The playhead moves to the middle of the clip: start 10 s with duration 4
                        ' s puts it at 12 s.
                        _timelineControl.currentPlayheadTime = vClip.StartTime + (vClip.Duration / 2.0)
                        _timelineControl.UpdateClip(False)
                        _timelineControl.FastUpdateIndicators()
                        ' The panel is loaded with slot 100, the normal state.
                        settingsPanel.SetTextObject(tClip.AllContents(_currentEditIndex), _currentEditIndex, vClip)

                    End If
                    ' 個別選択モードを解除
                    settingsPanel.chkIndividualSelection.IsChecked = False
                    RightPanelScrollViewer.Content = settingsPanel
                    TabHost.Visibility = Visibility.Visible
                    BorderTabTextEdit.Background = New SolidColorBrush(Color.FromRgb(64, 64, 64)) ' #404040

                ' IN and OUT switch the edit slot to 0 or 299, recolour the text panel red or
                ' green, and move the playhead to the matching end of the clip.
                Case "BtnAnimIn", "BtnAnimOut"
                    Dim vClip As VisualClip = _timelineControl.SelectedVisualClips.LastOrDefault()
                    If vClip IsNot Nothing AndAlso TypeOf vClip Is TextClip Then
                        Dim tClip = DirectCast(vClip, TextClip)
                        ' Edit index 0 is used for IN and 299 for OUT.
                        _currentEditIndex = If(panelName = "BtnAnimIn", 0, 299)
                        ' アニメーション編集
                        If panelName = "BtnAnimIn" Then
                            settingsPanel.Background = New SolidColorBrush(Color.FromRgb(144, 64, 64)) ' #904040
                            ' For IN the playhead goes to the clip start.
                            _timelineControl.currentPlayheadTime = vClip.StartTime
                        Else
                            settingsPanel.Background = New SolidColorBrush(Color.FromRgb(64, 144, 64)) ' #409040
                            ' For OUT the playhead stops 1/30 s before the end: start 10 s and
                            ' duration 4 s give about 13.967 s.
                            _timelineControl.currentPlayheadTime = vClip.StartTime + vClip.Duration - (1.0 / 30)
                        End If
                        ' The slot must exist before AllContents is indexed with 0 or 299. Preview
                        ' drags and the wheel index it on every selected text clip.
                        For Each selText As TextClip In _timelineControl.SelectedVisualClips.OfType(Of TextClip)()
                            selText.EnsureSlot(_currentEditIndex)
                        Next
                        ' The clip is redrawn after the slots exist and the playhead has moved,
                        ' before the panel reads the slot.
                        _timelineControl.UpdateClip(False)
                        ' 個別選択を全て解除
                        settingsPanel.chkIndividualSelection.IsChecked = False
                        settingsPanel.SetTextObject(tClip.AllContents(_currentEditIndex), _currentEditIndex, vClip)
                    End If
                    RightPanelScrollViewer.Content = settingsPanel
                    ' The indicators update even when the selection is not a text clip.
                    _timelineControl.FastUpdateIndicators()

                ' The 3D panel gets the last selected clip, which may be Nothing, and the return
                ' tab is shown.
                Case "Edit3D"
                    Dim vClip As VisualClip = _timelineControl.SelectedVisualClips.LastOrDefault()
                    If _deform3DPanel IsNot Nothing Then
                        _deform3DPanel.SetClip(vClip)
                    End If
                    RightPanelScrollViewer.Content = _deform3DPanel
                    ' Only Edit3D, BokaMoza and ColorChange bring up the return tab this way.
                    ReturnMain.Visibility = Visibility.Visible

                Case "shape"
                    MenuAreaHost.Visibility = Visibility.Collapsed
                    RightPanelScrollViewer.Content = _shapeSettingsPanel

                Case "table"
                    MenuAreaHost.Visibility = Visibility.Collapsed
                    RightPanelScrollViewer.Content = tableSettingsPanel

                Case "image"
                    MenuAreaHost.Visibility = Visibility.Collapsed
                    RightPanelScrollViewer.Content = _imageSettingsPanel

                Case "audio"
                    MenuAreaHost.Visibility = Visibility.Collapsed
                    RightPanelScrollViewer.Content = _audioSettingsPanel

                Case "BokaMoza"
                    Dim vClip As VisualClip = _timelineControl.SelectedVisualClips.LastOrDefault()
                    If _bokaMozaPanel IsNot Nothing Then
                        _bokaMozaPanel.SetClip(vClip)
                    End If
                    RightPanelScrollViewer.Content = _bokaMozaPanel
                    ReturnMain.Visibility = Visibility.Visible
                ' ColorChange shows only the return tab; it sets no panel content.
                Case "ColorChange"
                    ' まだパネルがない場合の仮対応
                    ReturnMain.Visibility = Visibility.Visible

            End Select
            ' パネル内容を設定した後、一度一番上までスクロール
            ' 後から遷移するとTextBoxフォーカス時にスクロールが下がってしまう。
            RightPanelScrollViewer.ScrollToVerticalOffset(0)
        End Sub

        ''' <summary>
        ''' Handles a new selection: resets the edit slot to 100 and the animation menu, passes the
        ''' clip to the BokaMoza and 3D panels, then shows the panel that matches the clip type.
        ''' Only a text clip keeps the batch text list; every other case collapses it.
        ''' </summary>
        Private Sub OnClipSelected(clip As TimelineClipBase)
            ' The edit index is reset both here and in the text panel, so a new selection never
            ' opens in the IN or OUT slot.
            _currentEditIndex = 100
            ' 対応するタブがないため、直接編集インデックスに通常値を入れる
            settingsPanel.SetEditIndex(100)

            ' ResetAnimationUI is also called again further down, after the panels have been given
            ' the clip.
            ResetAnimationUI()
            settingsPanel.Background = New SolidColorBrush(Color.FromRgb(64, 64, 64)) ' #404040

            ' Non-text selections set this to Nothing, which switches off the batch list and the
            ' per-character mode.
            _lastSelectedTextClip = TryCast(clip, TextClip)
            If _bokaMozaPanel IsNot Nothing Then
                _bokaMozaPanel.SetClip(TryCast(clip, VisualClip))
            End If
            If _deform3DPanel IsNot Nothing Then
                _deform3DPanel.SetClip(TryCast(clip, VisualClip))
            End If

            ' メニューを初期状態に戻す
            ResetAnimationUI()
            ' Edit3D and BokaMoza are forced to "False" even if their Tag was "Reset", unlike the
            ' reset loop.
            Edit3D.Tag = "False"
            Edit3D.Background = NormalBg
            Edit3D.BorderBrush = NormalBorder
            ReturnMain.Visibility = Visibility.Hidden

            BokaMoza.Tag = "False"
            BokaMoza.Background = NormalBg
            BokaMoza.BorderBrush = NormalBorder

            ' クリップの種類に応じてパネルを切り替え
            If clip Is Nothing Then
                ' With nothing selected the media pool is shown.
                PanelChange("media")
                ' クリップが非選択の場合はリストを非表示
                RowBatchTextArea.Height = New GridLength(0)
                lstBatchText.Visibility = Visibility.Hidden

            ElseIf TypeOf clip Is VideoClip Then
                Dim vClip = DirectCast(clip, VideoClip)
                ' A solid-colour video opens the media pool instead of the image panel.
                If vClip.IsSolidColor Then
                    PanelChange("media")
                    ' 非表示にする
                    RowBatchTextArea.Height = New GridLength(0)
                    lstBatchText.Visibility = Visibility.Hidden
                Else
                    ' Non-solid videos share the image panel, with the clip itself as its
                    ' DataContext.
                    _imageSettingsPanel.DataContext = vClip
                    PanelChange("image")
                    ' 非表示にしておく
                    RowBatchTextArea.Height = New GridLength(0)
                    lstBatchText.Visibility = Visibility.Hidden
                End If

            ElseIf TypeOf clip Is TextClip Then
                Dim tClip = DirectCast(clip, TextClip)


                ' 通常状態のコンテンツをパネルに渡す
                settingsPanel.SetTextObject(tClip.Content, 100, tClip)
                ' The decoration panel gets the same normal-slot Content as the text panel.
                decorationPanel.SetTextObject(tClip.Content)
                PanelChange("text")
                ' TracksコレクションからTrackInfoにアクセス
                Dim track As TrackInfo = _timelineControl.Tracks(tClip.TrackIndex)
                ' The track is taken by TrackIndex without a range check, and the list is shown
                ' only when that track has text items.
                UpdateBatchTextList(track)

            ElseIf TypeOf clip Is ShapeClip Then
                Dim sClip = DirectCast(clip, ShapeClip)
                ' SetClip runs before PanelChange, so the panel is filled when it appears.
                _shapeSettingsPanel.SetClip(sClip)
                PanelChange("shape")
                ' 図形選択時はリストを非表示に
                RowBatchTextArea.Height = New GridLength(0)
                lstBatchText.Visibility = Visibility.Hidden

            ElseIf TypeOf clip Is TableClip Then
                ' TableClipだった場合の設定パネルへのセットと表示処理
                Dim tClip = DirectCast(clip, TableClip)
                ' The table panel's highlight setting is copied into the timeline right after
                ' SetClip so the preview follows it.
                tableSettingsPanel.SetClip(tClip)

                ' TimelineControl にもハイライト状態（チェック状態）を即座に伝えて反映
                _timelineControl.TableHighlightEnabled = tableSettingsPanel.IsHighlightEnabled

                PanelChange("table")
                ' 表選択時はリストを非表示に
                RowBatchTextArea.Height = New GridLength(0)
                lstBatchText.Visibility = Visibility.Hidden

            ElseIf TypeOf clip Is ImageClip Then
                ' ImageClipだった場合の設定パネルへのセットと表示処理
                Dim iClip = DirectCast(clip, ImageClip)
                _imageSettingsPanel.DataContext = iClip
                PanelChange("image")
                ' 画像選択時はリストを非表示に
                RowBatchTextArea.Height = New GridLength(0)
                lstBatchText.Visibility = Visibility.Hidden

            ElseIf TypeOf clip Is AudioClip Then
                ' AudioClipだった場合
                Dim aClip = DirectCast(clip, AudioClip)
                ' The audio panel gets the current asset collection before the clip, on every
                ' audio selection.
                _audioSettingsPanel.Assets = _timelineControl.ProjectMediaAssets
                ' The clip is set before the panel is shown, as for the other clip types.
                _audioSettingsPanel.SetClip(aClip)
                PanelChange("audio")
                ' 音声選択時はリストを非表示に
                RowBatchTextArea.Height = New GridLength(0)
                lstBatchText.Visibility = Visibility.Hidden

            End If
        End Sub

        ' ListBoxのダブルクリックイベント
        Private Sub lstBatchText_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
            ' Double-clicking an entry applies it to the last selected text clip and moves the
            ' selection to the next entry; other clip types ignore the double-click.
            Dim lastClip = _timelineControl.SelectedVisualClips.LastOrDefault()
            If lastClip IsNot Nothing AndAlso TypeOf lastClip Is TextClip Then
                ApplyBatchTextToClip(DirectCast(lastClip, TextClip))
                ' 自動的に次の選択に移る
                If lstBatchText.SelectedIndex < lstBatchText.Items.Count - 1 Then
                    ' At the last entry the index stays, so a further double-click applies the
                    ' same text again.
                    lstBatchText.SelectedIndex += 1
                    lstBatchText.ScrollIntoView(lstBatchText.SelectedItem)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Replaces a text clip's text with the selected batch entry and rebuilds its character
        ''' list from the default font, size, brush and skew; per-character styling on the old text
        ''' is discarded. It writes to Content, not to the slot at _currentEditIndex.
        ''' </summary>
        Private Sub ApplyBatchTextToClip(targetClip As TextClip)
            ' Nothing happens without a target or without a selected list entry.
            If targetClip Is Nothing OrElse lstBatchText.SelectedItem Is Nothing Then Return
            ' 現在のテキストオブジェクトを取得
            Dim textObj = targetClip.Content

            ' テキストを更新
            Dim newText As String = lstBatchText.SelectedItem.ToString()
            ' Text and Characters are both emptied before the new text is assigned.
            textObj.Text = String.Empty
            textObj.Characters.Clear()
            textObj.Text = newText
            ' Characters コレクションを新しいテキストから作り直す
            For Each c As Char In newText
                ' One CharacterInfo per Char: "ab" produces two entries with default styling and a
                ' scale of (1, 1).
                textObj.Characters.Add(New CharacterInfo() With {
                        .Character = c,
                        .FontFamily = textObj.DefaultFontFamily,
                        .FontSize = textObj.DefaultFontSize,
                        .Brush = textObj.DefaultBrush,
                        .SkewAngle = textObj.DefaultSkewAngle,
                        .Scale = New Point(1.0, 1.0)
                    })
            Next

            ' NeedsLayout is set so the new characters are positioned on the next draw.
            textObj.NeedsLayout = True
            settingsPanel.UpdateUI()
            ' The change is marked unsaved directly, then the clip and its timeline text are
            ' redrawn.
            _timelineControl.btnSaveProject.IsEnabled = True
            _timelineControl.UpdateClip(False)
            _timelineControl.UpdateSelectedClipsTimelineText()
        End Sub
        ' --- プレビュー上のマウスイベント ---

        ' プレビューのクリップ ドラッグ操作用イベント群
        Private Sub PreviewCanvas_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
            ' スポイトモード中の最優先処理
            If _isEyedropperMode Then
                ' ドラッグ判定開始やクリップへのフォーカス移動に巻き込まれないよう、
                ' 色を取得した後、即座に e.Handled = True で処理を消費する
                Dim col As Color = GetPixelColor(e.GetPosition(PreviewCanvas))
                ' The picked colour goes to the last selected shape clip only; without one the
                ' colour is discarded, but the mode still ends.
                Dim targetShape As ShapeClip = _timelineControl.SelectedVisualClips.OfType(Of ShapeClip)().LastOrDefault()
                If targetShape IsNot Nothing Then
                    ' "FillColor" selects the fill; every other target property value goes to the
                    ' border colour.
                    If _eyedropperTargetProperty = "FillColor" Then
                        targetShape.Content.FillColor = col
                    Else
                        targetShape.Content.BorderColor = col
                    End If
                    ' The render uses Me as sender, so the save button is enabled.
                    OnRenderRequested(Me, EventArgs.Empty)
                End If

                ' スポイトモードを終了（単発取得）
                _isEyedropperMode = False
                EyedropperIndicator.Visibility = Visibility.Hidden

                ' The click is consumed so it neither starts a drag nor changes the selection.
                e.Handled = True
                Return
            End If

            ' The mouse is captured before anything else; mouse-up releases it only while it is
            ' captured.
            PreviewCanvas.CaptureMouse()
            Dim clickPos As Point = e.GetPosition(PreviewCanvas)

            Dim scaleX As Double, scaleY As Double
            ' Canvas coordinates become 1920×1080 world coordinates; on a 960×540 canvas the
            ' factors are 2, so a click at (100, 50) maps to (200, 100).
            If PreviewCanvas.ActualWidth > 0 AndAlso PreviewCanvas.ActualHeight > 0 Then
                ' Zero width or height would divide by zero, so the click is dropped in that case,
                ' with the mouse still captured.
                scaleX = 1920.0 / PreviewCanvas.ActualWidth
                scaleY = 1080.0 / PreviewCanvas.ActualHeight
            Else
                ' サイズが取得できない場合は安全にスキップ
                Return
            End If

            ' ここでは「生のマウス座標」をそのまま保持する (Snap処理は移動計算で行う)
            Dim worldClickPos As New Point(clickPos.X * scaleX, clickPos.Y * scaleY)

            ' Ctrl判定
            Dim isCtrlDrag As Boolean = (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control
            ' Alt判定
            Dim isAltOnly As Boolean = (Keyboard.Modifiers And ModifierKeys.Alt) = ModifierKeys.Alt
            ' Shift判定
            Dim isShift = (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift

            ' 個別選択モード時はTextClipの文字単位のヒットテストとドラッグ初期座標を設定する
            If settingsPanel.IsIndividualSelectionMode AndAlso _lastSelectedTextClip IsNot Nothing Then
                ' In individual mode clicks pick characters of the last text clip's current slot
                ' instead of clips.
                Dim textObj As TextObject = _lastSelectedTextClip.AllContents(_currentEditIndex)
                ' -1 means no character was hit.
                Dim hitCharIdx As Integer = -1

                ' Dragging is off unless a selected character is grabbed or Ctrl is held.
                _isPreviewDragging = False

                ' Shift + Alt の優先処理
                If isShift AndAlso isAltOnly Then
                    ' 全文字を選択
                    For Each c In textObj.Characters
                        ' Shift+Alt selects every character without a hit test.
                        c.IsSelected = True
                    Next

                Else
                    ' ヒットテスト（逆順探索）
                    Dim parentCenter As New Point(textObj.ExportGlobalPivotX, textObj.ExportGlobalPivotY)
                    ' The click is rotated back by the text's rotation about its pivot, so it can
                    ' be tested against the unrotated character boxes.
                    Dim rotRad As Double = -textObj.Rotation * Math.PI / 180.0
                    Dim rx As Double = worldClickPos.X - parentCenter.X
                    Dim ry As Double = worldClickPos.Y - parentCenter.Y
                    ' Example: rotation 90°, pivot (960, 540), click (960, 640) gives rx 0, ry 100
                    ' and an unrotated point of (1060, 540).
                    Dim unrotX As Double = parentCenter.X + (rx * Math.Cos(rotRad) - ry * Math.Sin(rotRad))
                    Dim unrotY As Double = parentCenter.Y + (rx * Math.Sin(rotRad) + ry * Math.Cos(rotRad))

                    ' Searching from the end means the last character in the list wins where boxes
                    ' overlap.
                    For i As Integer = textObj.Characters.Count - 1 To 0 Step -1
                        Dim charInfo As CharacterInfo = textObj.Characters(i)
                        ' Whitespace characters cannot be hit, so clicks between words fall
                        ' through to the miss branch.
                        If Char.IsWhiteSpace(charInfo.Character) Then Continue For

                        ' The character centre is its exported absolute position plus its exported
                        ' centre offset.
                        Dim absoluteX As Single = charInfo.ExportAbsPosX + charInfo.ExportAbsCenterX
                        Dim absoluteY As Single = charInfo.ExportAbsPosY + charInfo.ExportAbsCenterY
                        ' The box is FontSize × Scale on each side, centred on the character's
                        ' centre.
                        Dim hitHalf As Double = charInfo.FontSize / 2.0 * charInfo.Scale.X
                        ' Example: FontSize 40, Scale (1.5, 1) and centre (500, 300) give the
                        ' rectangle from (470, 280) to (530, 320).
                        Dim hitRect As New Rect(absoluteX - hitHalf, absoluteY - charInfo.FontSize / 2.0 * charInfo.Scale.Y, charInfo.FontSize * charInfo.Scale.X, charInfo.FontSize * charInfo.Scale.Y)

                        ' The unrotated click, not the raw world click, is tested against the box.
                        If hitRect.Contains(New Point(unrotX, unrotY)) Then
                            hitCharIdx = i
                            Exit For
                        End If
                    Next

                    ' With Ctrl or on a selected character the drag starts; with Shift only the
                    ' hit character toggles; otherwise it becomes the only selected character.
                    If hitCharIdx >= 0 Then
                        Dim hitChar = textObj.Characters(hitCharIdx)
                        ' Only characters that were already selected can be dragged without Ctrl.
                        Dim cInDragRange = hitChar.IsSelected

                        ' Ctrl、または選択済みの文字を掴んだ場合はドラッグ可能
                        If isCtrlDrag OrElse cInDragRange Then
                            ' Ctrl on an unselected character starts a drag too; the records below
                            ' include only selected characters, so with none selected the drag is
                            ' cancelled.
                            _isPreviewDragging = True


                        ElseIf isShift Then
                            ' Shiftのみ: 選択切り替え
                            hitChar.IsSelected = Not hitChar.IsSelected
                        Else
                            ' 通常クリック(shift,ctrlなし)は単一選択
                            For Each c In textObj.Characters
                                c.IsSelected = False
                            Next
                            ' A plain click leaves exactly this one character selected and starts
                            ' no drag.
                            hitChar.IsSelected = True
                            _isPreviewDragging = False
                        End If
                    Else
                        ' ヒット文字なし: Shift以外は全選択解除
                        If Not isShift Then
                            ' A click on empty space clears the character selection unless Shift
                            ' is held.
                            For Each c In textObj.Characters
                                c.IsSelected = False
                            Next
                        End If
                    End If
                End If

                ' 個別移動を開始する場合の初期状態の記録
                If _isPreviewDragging Then
                    ' Starting values are recorded only for selected characters, keyed by their
                    ' index.
                    _charDragInitialOffsets.Clear()
                    _charDragInitialRotations.Clear()

                    ' ドラッグの重心と開始点を記録
                    Dim sumX As Double = 0
                    Dim sumY As Double = 0
                    Dim count As Integer = 0
                    ' The pivot accumulates Position.X + Offset.X for X but Offset.Y alone for Y.
                    For i As Integer = 0 To textObj.Characters.Count - 1
                        Dim c = textObj.Characters(i)
                        If c.IsSelected Then
                            _charDragInitialOffsets(i) = c.Offset
                            _charDragInitialRotations(i) = c.RotationAngle
                            ' These sums give the orbit pivot used by Ctrl+Shift dragging in
                            ' mouse-move.
                            sumX += c.Position.X + c.Offset.X
                            sumY += c.Offset.Y
                            count += 1
                        End If
                    Next

                    ' The start point is the unsnapped world click, and every move is measured
                    ' from it.
                    If count > 0 Then
                        _previewDragStartPoint = worldClickPos ' Snap前の生の座標を保存
                        _previewDragPivot = New Point(sumX / count, sumY / count)
                    Else
                        ' With no selected characters there is nothing to move, so the drag is
                        ' cancelled.
                        _isPreviewDragging = False
                    End If
                End If

                ' The render shows the new selection at once, even when no drag starts.
                OnRenderRequested(Me, EventArgs.Empty)
                ' Focus moves to the timeline so a focused TextBox in a settings panel does not
                ' keep the key shortcuts from running.
                Keyboard.Focus(_timelineControl)
                '表示を更新
                settingsPanel.UpdateUI()
                Return
            End If
            ' With Ctrl the first selected clip is the target; otherwise the timeline hit-tests
            ' the click, with Shift and Alt passed along.
            Dim targetClip As VisualClip = Nothing
            ' 1. 最優先：図形や画像の「リサイズ(またはクロップ)ハンドル」判定
            If isCtrlDrag Then
                ' Ctrl時は選択中のクリップを対象にする
                targetClip = _timelineControl.SelectedVisualClips.FirstOrDefault()
            Else
                ' それ以外はクリック位置のクリップを取得する
                targetClip = _timelineControl.GetVisualClipAtPoint(worldClickPos, isShift, isAltOnly)
            End If


            ' Only image, shape and video clips have resize or crop handles.
            If targetClip IsNot Nothing AndAlso (TypeOf targetClip Is ImageClip OrElse TypeOf targetClip Is ShapeClip OrElse TypeOf targetClip Is VideoClip) Then
                Dim cx As Double, cy As Double, logicalLeft As Double, logicalTop As Double
                ' GetClipMetrics returns the centre (cx, cy); logicalLeft and logicalTop are
                ' treated as half-width and half-height, so the edges lie at ±logicalLeft and
                ' ±logicalTop in local space.
                _timelineControl.GetClipMetrics(targetClip, cx, cy, logicalLeft, logicalTop, -1)

                ' 回転を考慮したローカル座標
                Dim worldRad As Double = -targetClip.Rotation * Math.PI / 180.0
                ' The click is taken relative to the clip centre and rotated back by the clip
                ' rotation into the clip's local axes.
                Dim rx_world As Double = worldClickPos.X - cx
                Dim ry_world As Double = worldClickPos.Y - cy

                ' For a clip rotated 90°, a click 100 below the centre ends up at local (100, 0).
                Dim clickedLocalX As Double = rx_world * Math.Cos(worldRad) - ry_world * Math.Sin(worldRad)
                Dim clickedLocalY As Double = rx_world * Math.Sin(worldRad) + ry_world * Math.Cos(worldRad)

                ' These doubled values are the initial size unless a content size replaces them
                ' below.
                Dim logicalWidth As Double = logicalLeft * 2.0
                Dim logicalHeight As Double = logicalTop * 2.0
                ' A click within 24 units on either side of an edge counts as grabbing it.
                Dim dynamicHitThreshold As Double = 24.0
                Dim adjustedRight = logicalLeft
                Dim adjustedBottom = logicalTop
                ' Each flag tests the distance to one edge line, inside or outside the box.
                Dim overLeft As Boolean = Math.Abs(clickedLocalX - (-adjustedRight)) < dynamicHitThreshold
                Dim overRight As Boolean = Math.Abs(clickedLocalX - adjustedRight) < dynamicHitThreshold
                Dim overTop As Boolean = Math.Abs(clickedLocalY - (-adjustedBottom)) < dynamicHitThreshold
                Dim overBottom As Boolean = Math.Abs(clickedLocalY - adjustedBottom) < dynamicHitThreshold

                ' Bottom corners are checked after top corners, so on a box small enough to hit
                ' both, the bottom corner wins.
                _resizeGrabMode = 0

                ' 上側の角
                If (overLeft And overTop) Then
                    ' Top-left is 1 and top-right is 3.
                    _resizeGrabMode = 1
                ElseIf (overRight And overTop) Then
                    _resizeGrabMode = 3
                End If

                ' 下側の角
                If (overLeft And overBottom) Then
                    ' Bottom-left is 6 and bottom-right is 8.
                    _resizeGrabMode = 6
                ElseIf (overRight And overBottom) Then
                    _resizeGrabMode = 8
                End If

                ' 辺
                If _resizeGrabMode = 0 Then
                    ' Edges are checked only when no corner matched; a left or right hit overrides
                    ' a top or bottom hit.
                    If overTop Then
                        _resizeGrabMode = 2
                    ElseIf overBottom Then
                        _resizeGrabMode = 7
                    End If
                    ' Left is 4 and right is 5.
                    If overLeft Then
                        _resizeGrabMode = 4
                    ElseIf overRight Then
                        _resizeGrabMode = 5
                    End If
                End If
                ' リサイズ用カーソル表示中のみリサイズを開始する
                If _resizeGrabMode > 0 AndAlso Me.Cursor IsNot Cursors.Arrow Then
                    ' A resize starts only if the last hover move set a resize cursor; the hover
                    ' bands lie only inside the edges, so clicks just outside an edge do not start
                    ' one.
                    _isResizingPreview = True
                    _isPreviewDragging = False ' リサイズ・クロップ中は通常の移動モードを強制中止
                    _dragLeadClip = targetClip ' リサイズ対象として保持
                    _previewDragStartPoint = worldClickPos
                    _initialWidth = logicalWidth
                    _initialHeight = logicalHeight

                    ' 実際の Content から Width/Height を取得して上書き
                    If TypeOf (targetClip) Is ImageClip Then
                        ' The content's real width and height replace the metric-based size when
                        ' the type is known.
                        _initialWidth = DirectCast(targetClip, ImageClip).Content.Width
                        _initialHeight = DirectCast(targetClip, ImageClip).Content.Height
                    ElseIf TypeOf (targetClip) Is ShapeClip Then
                        _initialWidth = DirectCast(targetClip, ShapeClip).Content.Width
                        _initialHeight = DirectCast(targetClip, ShapeClip).Content.Height
                    ElseIf TypeOf (targetClip) Is VideoClip Then
                        _initialWidth = DirectCast(targetClip, VideoClip).Width
                        _initialHeight = DirectCast(targetClip, VideoClip).Height
                    End If

                    'クロップ用の初期値保持
                    _initialCropL = targetClip.CropLeft
                    ' The crop values at this moment are the base for all crop math during the
                    ' drag.
                    _initialCropT = targetClip.CropTop
                    _initialCropR = targetClip.CropRight
                    _initialCropB = targetClip.CropBottom
                    ' The ratio is recorded only for a positive height.
                    If _initialHeight > 0 Then _initialAspectRatio = _initialWidth / _initialHeight
                    ' 初期座標を保持
                    _previewDragInitialAdjustPositions(targetClip) = targetClip.Position

                    ' Returning here skips the selection logic and keyboard focus; mouse-move
                    ' takes over the resize.
                    Return
                End If

            End If

            ' The code below handles selection and starts a move drag.
            If targetClip IsNot Nothing Then
                ' A selected locked clip cannot be dragged; an unselected locked clip can still be
                ' selected.
                Dim wasSelected As Boolean = targetClip.IsSelected
                ' Returning keeps the capture, and mouse-up releases it.
                If wasSelected AndAlso targetClip IsNot Nothing AndAlso targetClip.IsLockedAtRuntime Then
                    Return
                End If
                ' Shiftのみ: 累積選択
                If isShift AndAlso Not isCtrlDrag AndAlso Not isAltOnly Then
                    ' Shift alone adds the clip to the selection without starting a drag.
                    _timelineControl.SelectClip(targetClip, True)
                    _isPreviewDragging = False
                    Return
                ElseIf (TypeOf targetClip Is VideoClip AndAlso Not wasSelected AndAlso Not isCtrlDrag AndAlso Not _timelineControl.SelectedVisualClips.OfType(Of VideoClip)().Any()) Then
                    ' 未選択の動画をクリックした場合は選択を解除する
                    _timelineControl.SelectClip(Nothing, False)
                    ' An unselected video clicked while no video is selected clears the selection
                    ' instead of selecting the video.
                    _isPreviewDragging = False
                    Return

                ElseIf wasSelected OrElse isCtrlDrag Then
                    ' 選択済みのクリップを掴んだ場合。全選択クリップを同時ドラッグ（まとめて移動）
                    ' スナップの基準となるクリップを保持
                    _dragLeadClip = targetClip
                    ' Every selected clip moves together, with the clicked clip as the reference
                    ' for snapping.
                    _isPreviewDragging = True
                    _previewDragStartPoint = worldClickPos
                    ' The starting values of earlier drags are cleared so only the current
                    ' selection is moved.
                    _previewDragInitialPositions.Clear() '初期操作状態をリセット
                    _previewDragInitialRotations.Clear()
                    _previewDragInitialAdjustPositions.Clear()

                    Dim sumX As Double = 0
                    Dim sumY As Double = 0
                    Dim count As Integer = 0

                    ' Text clips record their current slot's AdjustPosition; other clips record
                    ' Position.
                    For Each vc As VisualClip In _timelineControl.SelectedVisualClips
                        '【重要】 親（Clip）ではなく「中身（Content.AdjustPosition）」の座標を記録
                        Dim contentPos As Point = If(TypeOf vc Is TextClip, DirectCast(vc, TextClip).AllContents(_currentEditIndex).AdjustPosition, vc.Position)

                        ' 初期情報保存
                        _previewDragInitialPositions(vc) = contentPos
                        ' Starting rotations let Ctrl-drags rotate each clip from its own original
                        ' angle.
                        _previewDragInitialRotations(vc) = vc.Rotation
                        _previewDragInitialAdjustPositions(vc) = contentPos

                        sumX += contentPos.X
                        sumY += contentPos.Y
                        count += 1
                    Next

                    If count > 0 Then
                        ' The pivot is the mean content position of the selection.
                        _previewDragPivot = New Point(sumX / count, sumY / count)
                        ' The start angle is measured from the pivot to the click, in degrees.
                        _previewDragStartAngle = Math.Atan2(worldClickPos.Y - _previewDragPivot.Y, worldClickPos.X - _previewDragPivot.X) * (180.0 / Math.PI)
                    End If

                Else
                    ' 未選択のアイテムをクリックした場合：単一選択に切り替える
                    _timelineControl.SelectClip(targetClip, False)
                    _isPreviewDragging = False
                End If
            Else
                ' キャンバスの何もない場所をクリックした場合
                Dim selectedClipsForDrag As List(Of VisualClip) = _timelineControl.SelectedVisualClips.ToList()
                ' A click on empty canvas still drags the selection when it includes a video,
                ' which lets videos be moved from outside their content.
                If selectedClipsForDrag.OfType(Of VideoClip).Any() Then
                    ' The drag's reference clip is the first selected clip.
                    _isPreviewDragging = True
                    _previewDragStartPoint = worldClickPos
                    _previewDragInitialPositions.Clear()
                    _previewDragInitialRotations.Clear()
                    _previewDragInitialAdjustPositions.Clear()
                    ' FirstOrDefault is used here, while a click on a clip uses that clip.
                    _dragLeadClip = selectedClipsForDrag.FirstOrDefault()
                    Dim sumX As Double = 0
                    Dim sumY As Double = 0
                    Dim count As Integer = 0

                    For Each vc As VisualClip In selectedClipsForDrag
                        ' ヒット領域の中心座標を取得する
                        Dim objPos As Point = New Point(vc.HitX + (vc.HitWidth / 2.0), vc.HitY + (vc.HitHeight / 2.0))

                        ' 初期情報保存
                        _previewDragInitialPositions(vc) = objPos
                        ' Positions recorded here are hit-box centres, which feed the pivot and
                        ' snapping, while the move itself uses the adjust positions recorded next.
                        _previewDragInitialRotations(vc) = vc.Rotation
                        ' Text clips again record their current slot's AdjustPosition.
                        _previewDragInitialAdjustPositions(vc) = If(TypeOf vc Is TextClip, DirectCast(vc, TextClip).AllContents(_currentEditIndex).AdjustPosition, vc.Position)

                        sumX += objPos.X
                        sumY += objPos.Y
                        count += 1
                    Next


                    If count > 0 Then
                        ' The pivot is the mean of the hit-box centres.
                        _previewDragPivot = New Point(sumX / count, sumY / count)
                        _previewDragStartAngle = Math.Atan2(worldClickPos.Y - _previewDragPivot.Y, worldClickPos.X - _previewDragPivot.X) * (180.0 / Math.PI)
                    End If

                Else
                    ' Empty clicks clear the selection unless Shift or Ctrl is held.
                    If Not isShift AndAlso Not isCtrlDrag Then
                        _timelineControl.SelectClip(Nothing, False)
                    End If
                    _isPreviewDragging = False

                End If
            End If
            ' Focus goes to the timeline so later key presses reach the shortcut handler.
            Keyboard.Focus(_timelineControl)


        End Sub

        ''' <summary>
        ''' Skips new mouse moves until the previous one's work has been drawn, which it clears at
        ''' ApplicationIdle.
        ''' </summary>
        Private _isProcessingMouseMove As Boolean = False

        ''' <summary>
        ''' Handles resize, crop, character and clip drags; with no button pressed it only chooses
        ''' the hover cursor.
        ''' </summary>
        Private Sub PreviewCanvas_PreviewMouseMove(sender As Object, e As MouseEventArgs)
            ' Preview editing is off during playback.
            If _timelineControl.isMediaPlaying Then Return

            ' 前回の処理が完了するまでは次の移動を処理しない
            If Not _isProcessingMouseMove Then
                ' The flag is cleared at idle, on an exception, or at each early return.
                _isProcessingMouseMove = True

                ' When the last selected clip is locked, every drag and hover step is skipped.
                Dim checkingClip As VisualClip = _timelineControl.SelectedVisualClips.LastOrDefault()
                If checkingClip IsNot Nothing AndAlso checkingClip.IsLockedAtRuntime Then
                    _isProcessingMouseMove = False
                    Return
                End If

                ' Any exception just clears the busy flag, so the next mouse move is handled
                ' normally.
                Try
                    ' モディファイア
                    Dim isCtrl As Boolean = (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control
                    Dim isShift As Boolean = (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift

                    Dim clickPos As Point = e.GetPosition(PreviewCanvas)
                    ' The scaling matches mouse-down, so the drag start and the current point are
                    ' in the same world space.
                    Dim scaleX As Double = 1920.0 / PreviewCanvas.ActualWidth
                    Dim scaleY As Double = 1080.0 / PreviewCanvas.ActualHeight

                    ' worldClickPos は MouseDown の計算と同じ
                    Dim worldClickPos As New Point(clickPos.X * scaleX, clickPos.Y * scaleY)


                    ''---------------------------------------------------------------------
                    ' リサイズ/クロップ モード ドラッグ中の処理
                    If _isResizingPreview AndAlso _dragLeadClip IsNot Nothing Then
                        ' The hand cursor shows while resizing or cropping.
                        Me.Cursor = Cursors.Hand

                        ' The resize target is the lead clip chosen at mouse-down, not the current
                        ' selection.
                        Dim gizmoLead As VisualClip = _dragLeadClip
                        ' 回転を考慮したローカル座標系での移動差分
                        Dim radLead As Double = gizmoLead.Rotation * Math.PI / 180.0
                        ' Rotating by minus the clip rotation turns world drag into local drag.
                        Dim cosLead As Double = Math.Cos(-radLead)
                        Dim sinLead As Double = Math.Sin(-radLead)

                        ' The offset is measured from the mouse-down point, so each move
                        ' recomputes from the start values.
                        Dim worldDiffX As Double = worldClickPos.X - _previewDragStartPoint.X
                        Dim worldDiffY As Double = worldClickPos.Y - _previewDragStartPoint.Y
                        ' Example: on a clip rotated 90°, a downward drag of 10 becomes a local
                        ' move of (10, 0).
                        Dim localDiffX As Double = worldDiffX * cosLead - worldDiffY * sinLead
                        Dim localDiffY As Double = worldDiffX * sinLead + worldDiffY * cosLead

                        ' The keep-aspect check box of the image panel applies to images and
                        ' videos, and the sync-size check box of the shape panel to shapes.
                        Dim keepAspect As Boolean = False
                        If TypeOf gizmoLead Is ImageClip OrElse TypeOf gizmoLead Is VideoClip Then
                            ' The IsChecked = True comparison treats an unset check box as
                            ' unchecked.
                            keepAspect = _imageSettingsPanel.ChkKeepAspect.IsChecked = True
                        ElseIf TypeOf gizmoLead Is ShapeClip Then
                            keepAspect = _shapeSettingsPanel.ChkSyncSize.IsChecked = True
                        End If

                        ' Altキー押下中はクロップ
                        If _isAltPressed AndAlso (TypeOf gizmoLead Is VideoClip OrElse TypeOf gizmoLead Is ImageClip) Then
                            ' Cropping with Alt applies only to video and image clips; shapes
                            ' resize even with Alt held.
                            Dim asset As MediaAsset = _timelineControl.GetMediaAsset(gizmoLead)
                            ' Ratios of 1 leave the drag unscaled when no asset size is known.
                            Dim ratioWidth As Double = 1.0
                            Dim ratioHeight As Double = 1.0

                            If TypeOf gizmoLead Is VideoClip OrElse TypeOf gizmoLead Is ImageClip Then
                                If asset IsNot Nothing AndAlso gizmoLead.HitWidth > 0 AndAlso gizmoLead.HitHeight > 0 Then
                                    ' Ratios convert displayed units into source pixels: a
                                    ' 3840-wide asset shown 1920 wide gives 2, so a 10-unit drag
                                    ' crops 20 source pixels.
                                    ratioWidth = asset.OriginalWidth / _initialWidth
                                    ratioHeight = asset.OriginalHeight / _initialHeight
                                End If
                            End If

                            ' Left and top crops grow as the handle moves right or down; right and
                            ' bottom crops grow as it moves left or up.
                            Select Case _resizeGrabMode
                                Case 1 ' 左上
                                    ' Each crop value is floored at 0 so dragging outward cannot
                                    ' produce a negative crop.
                                    gizmoLead.CropLeft = Math.Max(0.0, _initialCropL + (localDiffX * ratioWidth))
                                    gizmoLead.CropTop = Math.Max(0.0, _initialCropT + (localDiffY * ratioHeight))
                                Case 2  ' 上枠
                                    gizmoLead.CropTop = Math.Max(0.0, _initialCropT + (localDiffY * ratioHeight))
                                Case 3 ' 右上
                                    ' The right crop subtracts the local X offset.
                                    gizmoLead.CropRight = Math.Max(0.0, _initialCropR - (localDiffX * ratioWidth))
                                    gizmoLead.CropTop = Math.Max(0.0, _initialCropT + (localDiffY * ratioHeight))
                                Case 4 ' 左枠
                                    gizmoLead.CropLeft = Math.Max(0.0, _initialCropL + (localDiffX * ratioWidth))
                                Case 5 ' 右枠
                                    gizmoLead.CropRight = Math.Max(0.0, _initialCropR - (localDiffX * ratioWidth))
                                Case 6 ' 左下
                                    gizmoLead.CropLeft = Math.Max(0.0, _initialCropL + (localDiffX * ratioWidth))
                                    gizmoLead.CropBottom = Math.Max(0.0, _initialCropB - (localDiffY * ratioHeight))
                                Case 7 ' 下枠
                                    gizmoLead.CropBottom = Math.Max(0.0, _initialCropB - (localDiffY * ratioHeight))
                                Case 8 ' 右下
                                    gizmoLead.CropRight = Math.Max(0.0, _initialCropR - (localDiffX * ratioWidth))
                                    gizmoLead.CropBottom = Math.Max(0.0, _initialCropB - (localDiffY * ratioHeight))
                            End Select

                            ' --- クロップ総量リミット ---
                            Dim origW As Double = 0
                            Dim origH As Double = 0

                            If asset IsNot Nothing Then
                                origW = asset.OriginalWidth
                                origH = asset.OriginalHeight
                            End If

                            ' asset由来の値が0の場合は Content の値でフォールバック
                            If origW <= 0 Then
                                ' With no asset size, the content or clip size is used as the
                                ' original size.
                                If TypeOf gizmoLead Is ImageClip Then
                                    origW = DirectCast(gizmoLead, ImageClip).Content.Width
                                    origH = DirectCast(gizmoLead, ImageClip).Content.Height
                                ElseIf TypeOf gizmoLead Is VideoClip Then
                                    origW = DirectCast(gizmoLead, VideoClip).Width
                                    origH = DirectCast(gizmoLead, VideoClip).Height
                                End If
                            End If

                            ' 横・縦それぞれ最低1ピクセルは残るようにリミット
                            If gizmoLead.CropLeft + gizmoLead.CropRight >= origW Then
                                Select Case _resizeGrabMode
                                    Case 1, 4, 6  ' CropLeft 操作中。CropRight を優先
                                        ' Example: width 1000 and right crop 600, dragging the
                                        ' left crop to 500 gives 1100, so the left crop is limited
                                        ' to 1000 − 600 − 1 = 399.
                                        gizmoLead.CropLeft = Math.Max(0.0, origW - gizmoLead.CropRight - 1.0)
                                    Case 3, 5, 8  ' CropRight 操作中。CropLeft を優先
                                        gizmoLead.CropRight = Math.Max(0.0, origW - gizmoLead.CropLeft - 1.0)
                                End Select
                            End If
                            ' The vertical limit works the same way, keeping the edge that is not
                            ' being dragged.
                            If gizmoLead.CropTop + gizmoLead.CropBottom >= origH Then
                                Select Case _resizeGrabMode
                                    Case 1, 2, 3  ' CropTop 操作中。CropBottom を優先
                                        ' The dragged top edge yields to the existing bottom crop.
                                        gizmoLead.CropTop = Math.Max(0.0, origH - gizmoLead.CropBottom - 1.0)
                                    Case 6, 7, 8  ' CropBottom 操作中。CropTop を優先
                                        gizmoLead.CropBottom = Math.Max(0.0, origH - gizmoLead.CropTop - 1.0)
                                End Select
                            End If
                            ' 負の値にならないように補正
                            gizmoLead.CropLeft = Math.Max(0.0, gizmoLead.CropLeft)
                            gizmoLead.CropTop = Math.Max(0.0, gizmoLead.CropTop)
                            gizmoLead.CropRight = Math.Max(0.0, gizmoLead.CropRight)
                            gizmoLead.CropBottom = Math.Max(0.0, gizmoLead.CropBottom)
                            ' 数値スライダーなどを更新
                            If _imageSettingsPanel.IsVisible Then

                                ' Only the image panel is refreshed while cropping.
                                _imageSettingsPanel.UpdateUI()

                            End If

                        Else ' Altでなければリサイズ
                            ' Resizing starts from the size at mouse-down; handles change only
                            ' their own axes.
                            Dim newW As Double = _initialWidth
                            Dim newH As Double = _initialHeight
                            Dim anchorDw As Double = 0.0
                            Dim anchorDh As Double = 0.0

                            ' 幅の変更計算
                            If _resizeGrabMode = 1 OrElse _resizeGrabMode = 4 OrElse _resizeGrabMode = 6 Then
                                ' Left-side handles grow the width as the mouse moves left.
                                newW = _initialWidth - localDiffX
                            ElseIf _resizeGrabMode = 3 OrElse _resizeGrabMode = 5 OrElse _resizeGrabMode = 8 Then
                                newW = _initialWidth + localDiffX
                            End If

                            ' 高さの変更計算
                            If _resizeGrabMode = 1 OrElse _resizeGrabMode = 2 OrElse _resizeGrabMode = 3 Then
                                ' Top handles grow the height as the mouse moves up.
                                newH = _initialHeight - localDiffY
                            ElseIf _resizeGrabMode = 6 OrElse _resizeGrabMode = 7 OrElse _resizeGrabMode = 8 Then
                                newH = _initialHeight + localDiffY
                            End If

                            ' アスペクト比制約
                            If keepAspect Then
                                If _resizeGrabMode = 2 OrElse _resizeGrabMode = 7 Then
                                    ' Top and bottom edge handles derive the width from the
                                    ' height; all other handles derive the height from the width,
                                    ' so with ratio 2 a width of 450 gives a height of 225.
                                    newW = newH * _initialAspectRatio
                                Else
                                    newH = newW / _initialAspectRatio
                                End If
                            End If

                            ' 最小サイズの制限（5px）
                            newW = Math.Max(5.0, newW)
                            ' Sizes stay at least 5 on each axis, and the anchor math below uses
                            ' these limited sizes.
                            newH = Math.Max(5.0, newH)

                            ' 補正後の最終サイズからアンカー補正（反対側の辺を固定する）
                            If _resizeGrabMode = 1 OrElse _resizeGrabMode = 4 OrElse _resizeGrabMode = 6 Then
                                ' Half the size change moves the centre so the opposite edge
                                ' stays: dragging the left edge from width 400 to 450 gives
                                ' anchorDw −25.
                                anchorDw = (_initialWidth - newW) / 2.0
                            ElseIf _resizeGrabMode = 3 OrElse _resizeGrabMode = 5 OrElse _resizeGrabMode = 8 Then
                                ' Dragging the right edge from 400 to 450 gives anchorDw +25.
                                anchorDw = (newW - _initialWidth) / 2.0
                            End If

                            If _resizeGrabMode = 1 OrElse _resizeGrabMode = 2 OrElse _resizeGrabMode = 3 Then
                                ' The vertical anchor works the same way for top and bottom
                                ' handles.
                                anchorDh = (_initialHeight - newH) / 2.0
                            ElseIf _resizeGrabMode = 6 OrElse _resizeGrabMode = 7 OrElse _resizeGrabMode = 8 Then
                                anchorDh = (newH - _initialHeight) / 2.0
                            End If

                            ' The new size is written to the content for images and shapes and to
                            ' the clip itself for videos.
                            If TypeOf gizmoLead Is ImageClip Then
                                DirectCast(gizmoLead, ImageClip).Content.Width = newW
                                DirectCast(gizmoLead, ImageClip).Content.Height = newH
                            ElseIf TypeOf gizmoLead Is ShapeClip Then
                                DirectCast(gizmoLead, ShapeClip).Content.Width = newW
                                DirectCast(gizmoLead, ShapeClip).Content.Height = newH
                            ElseIf TypeOf gizmoLead Is VideoClip Then
                                DirectCast(gizmoLead, VideoClip).Width = newW
                                DirectCast(gizmoLead, VideoClip).Height = newH
                            End If

                            ' The centre offset is added to the position at mouse-down, not to the
                            ' current one.
                            Dim origPos As Point = _previewDragInitialAdjustPositions(gizmoLead)
                            ' The local anchor offset is rotated back into world space by the clip
                            ' rotation.
                            Dim cosL2 As Double = Math.Cos(radLead)
                            Dim sinL2 As Double = Math.Sin(radLead)

                            ' At 0° rotation an anchorDw of 25 moves the clip 25 to the right; at
                            ' 90° the same offset moves it 25 down.
                            gizmoLead.Position = New Point(origPos.X + (anchorDw * cosL2 - anchorDh * sinL2), origPos.Y + (anchorDw * sinL2 + anchorDh * cosL2))
                            If TypeOf gizmoLead Is ShapeClip Then
                                ' Shapes also keep their content centre equal to the clip
                                ' position.
                                DirectCast(gizmoLead, ShapeClip).Content.CenterPosition = gizmoLead.Position
                            End If
                            ' The clip's transformed points are recomputed from the new width and
                            ' height.
                            gizmoLead.UpdateTransformedPoints(newW, newH)

                            ' 表示中の設定パネルの数値も更新
                            If settingsPanel.IsVisible Then
                                settingsPanel.UpdateUI()
                            ElseIf _shapeSettingsPanel.IsVisible Then
                                _shapeSettingsPanel.UpdateUI()
                            ElseIf tableSettingsPanel.IsVisible Then
                                tableSettingsPanel.UpdateUI()
                            ElseIf _imageSettingsPanel.IsVisible Then
                                _imageSettingsPanel.UpdateUI()
                            End If

                        End If
                        ' One render per processed move, with Me as sender, which also marks the
                        ' project unsaved.
                        OnRenderRequested(Me, EventArgs.Empty)

                        ' The busy flag is cleared at idle, so moves that arrive before the render
                        ' is done are dropped.
                        Me.Dispatcher.BeginInvoke(New Action(Sub() _isProcessingMouseMove = False), System.Windows.Threading.DispatcherPriority.ApplicationIdle)
                        Return
                    End If

                    ' Without a pressed button only the hover cursor is updated.
                    If e.LeftButton <> MouseButtonState.Pressed Then
                        ' Hover handles are tested on the last selected clip only.
                        Dim clip As VisualClip = _timelineControl.SelectedVisualClips.LastOrDefault()
                        ' The grab mode is reset on every hover, so it always reflects the current
                        ' mouse point.
                        _resizeGrabMode = 0 ' デフォルトリセット
                        If clip IsNot Nothing Then
                            If TypeOf clip Is ImageClip OrElse TypeOf clip Is ShapeClip OrElse TypeOf clip Is VideoClip Then
                                Dim cx, cy, logicalLeft, logicalTop As Double
                                ' The same local transform as mouse-down is used for hover.
                                _timelineControl.GetClipMetrics(clip, cx, cy, logicalLeft, logicalTop, -1)
                                Dim worldRad As Double = -clip.Rotation * Math.PI / 180.0
                                Dim rdiffX As Double = worldClickPos.X - cx
                                Dim rdiffY As Double = worldClickPos.Y - cy
                                Dim clickedLocalX As Double = rdiffX * Math.Cos(worldRad) - rdiffY * Math.Sin(worldRad)
                                Dim clickedLocalY As Double = rdiffX * Math.Sin(worldRad) + rdiffY * Math.Cos(worldRad)

                                ' Hover bands lie only inside the box, 24 units deep from each
                                ' edge.
                                Dim adjRight = logicalLeft
                                Dim adjBottom = logicalTop
                                Dim thr As Double = 24.0

                                ' A point counts as over the left band when it lies between the
                                ' left edge and 24 units inside it.
                                Dim inLeftBand As Boolean = clickedLocalX >= -adjRight AndAlso clickedLocalX <= -adjRight + thr
                                Dim inRightBand As Boolean = clickedLocalX <= adjRight AndAlso clickedLocalX >= adjRight - thr
                                Dim inTopBand As Boolean = clickedLocalY >= -adjBottom AndAlso clickedLocalY <= -adjBottom + thr
                                Dim inBottomBand As Boolean = clickedLocalY <= adjBottom AndAlso clickedLocalY >= adjBottom - thr

                                ' Corner priority matches mouse-down: bottom corners override top
                                ' ones.
                                If (inLeftBand And inTopBand) Then
                                    _resizeGrabMode = 1 ' 左上
                                ElseIf (inRightBand And inTopBand) Then
                                    _resizeGrabMode = 3 ' 右上
                                End If
                                If (inLeftBand And inBottomBand) Then
                                    _resizeGrabMode = 6 ' 左下
                                ElseIf (inRightBand And inBottomBand) Then
                                    _resizeGrabMode = 8 ' 右下
                                End If
                                ' Edges are chosen only without a corner, with left and right
                                ' overriding top and bottom.
                                If _resizeGrabMode = 0 Then
                                    If inTopBand Then
                                        _resizeGrabMode = 2 ' 上枠
                                    ElseIf inBottomBand Then
                                        _resizeGrabMode = 7 ' 下枠
                                    End If
                                    If inLeftBand Then
                                        _resizeGrabMode = 4 ' 左枠
                                    ElseIf inRightBand Then
                                        _resizeGrabMode = 5 ' 右枠
                                    End If
                                End If

                                ' Each mode gets its diagonal, vertical or horizontal resize
                                ' cursor; an Arrow cursor means mouse-down will not start a
                                ' resize.
                                Select Case _resizeGrabMode
                                    Case 1, 8
                                        Me.Cursor = Cursors.SizeNWSE ' 左上、右下
                                    Case 3, 6
                                        Me.Cursor = Cursors.SizeNESW ' 右上、左下
                                    Case 2, 7
                                        Me.Cursor = Cursors.SizeNS ' 上枠、下枠
                                    Case 4, 5
                                        Me.Cursor = Cursors.SizeWE ' 左枠、右枠
                                    Case Else
                                        Me.Cursor = Cursors.Arrow
                                End Select
                                ' The busy flag is cleared at once on the hover path, since no
                                ' render is queued.
                                _isProcessingMouseMove = False
                                Return

                            End If
                        End If

                        ' Without a handle-capable clip the cursor goes back to Arrow.
                        Me.Cursor = Cursors.Arrow
                        _isProcessingMouseMove = False
                        Return

                    End If

                    ' モード判定による処理振り分け
                    ' 個別選択モードの場合の処理
                    If settingsPanel.IsIndividualSelectionMode AndAlso _lastSelectedTextClip IsNot Nothing Then
                        ' In individual mode the move applies only while a character drag is
                        ' active.
                        If Not _isPreviewDragging Then ' ドラッグ中でなければ何もしない
                            _isProcessingMouseMove = False
                            Return
                        End If

                        ' The slot at the current edit index is the one being dragged.
                        Dim textObj As TextObject = _lastSelectedTextClip.AllContents(_currentEditIndex)
                        ' Offsets are measured from the world point recorded at mouse-down.
                        Dim worldDiffX As Double = worldClickPos.X - _previewDragStartPoint.X
                        Dim worldDiffY As Double = worldClickPos.Y - _previewDragStartPoint.Y

                        ' Ctrl rotates the selected characters, and Ctrl+Shift also orbits them
                        ' about the pivot.
                        If isCtrl Then
                            ' 個別選択モード + Ctrl: 各文字を回転
                            Dim prevRot As Double = Math.Floor(Math.Abs(worldDiffX) / 20.0) * (2.0 / 40.0)
                            ' The angle speeds up with distance: a drag of 100 gives 100 × 0.25 ×
                            ' (1 + 0.25) = 31.25°, a drag of 20 gives 5.25°.
                            Dim rotationDegree As Double = (worldDiffX * 0.25) * (1.0 + prevRot)
                            ' Ctrl+Shift orbits the characters about the pivot from mouse-down and
                            ' adds the same angle to each character's own rotation.
                            If isShift Then
                                ' Shift 時：選択された各文字を中心(_previewDragPivot)の周りで公転させる
                                Dim radians As Double = rotationDegree * Math.PI / 180.0
                                ' The sine and cosine are computed once for all characters.
                                Dim cosR As Double = Math.Cos(radians)
                                Dim sinR As Double = Math.Sin(radians)

                                ' Indexes no longer in the character list are skipped.
                                For Each kvp In _charDragInitialRotations
                                    Dim i As Integer = kvp.Key
                                    ' Characters removed since mouse-down are not touched.
                                    If i < textObj.Characters.Count Then
                                        Dim charInfo As CharacterInfo = textObj.Characters(i)
                                        ' 公転に合わせて自転も行う
                                        charInfo.RotationAngle = kvp.Value + rotationDegree

                                        ' 元の座標と回転の中心(重心)との差分を求めて回転させる
                                        Dim initOffset As Point = _charDragInitialOffsets(i)
                                        ' X is measured from Position.X + Offset.X, Y from
                                        ' Offset.Y alone, matching how the pivot was summed.
                                        Dim dx As Double = (charInfo.Position.X + initOffset.X) - _previewDragPivot.X
                                        ' Y軸はオフセットのみを基準にする
                                        Dim dy As Double = initOffset.Y - _previewDragPivot.Y

                                        ' 回転後の相対座標
                                        Dim rdiffX As Double = dx * cosR - dy * sinR
                                        ' The rotated point is stored back as an offset, with
                                        ' Position.X subtracted again.
                                        Dim rdiffY As Double = dx * sinR + dy * cosR

                                        ' Position.X を差し引いて新しいオフセットを設定
                                        charInfo.Offset = New Point(_previewDragPivot.X + rdiffX - charInfo.Position.X, _previewDragPivot.Y + rdiffY)
                                    End If
                                Next
                            Else
                                ' 通常時：自転のみ
                                For Each kvp In _charDragInitialRotations
                                    ' Without Shift every selected character spins in place by the
                                    ' same angle.
                                    Dim i As Integer = kvp.Key
                                    If i < textObj.Characters.Count Then
                                        textObj.Characters(i).RotationAngle = kvp.Value + rotationDegree
                                    End If
                                Next
                            End If
                        Else
                            ' 個別選択モード + shift / なし: 選択された各文字の Offset(相対座標) を移動
                            ' 縦書き(IsVertical)の時は 90度オフセットして回転を打ち消す
                            Dim effAngle As Double = If(textObj.IsVertical, -textObj.Rotation - 90.0, -textObj.Rotation)
                            ' The mouse offset is rotated by minus the text rotation, and another
                            ' 90° back for vertical text, so characters follow the mouse on
                            ' screen.
                            Dim rdRad As Double = effAngle * Math.PI / 180.0
                            ' The sine and cosine are computed once per move.
                            Dim rC As Double = Math.Cos(rdRad)
                            Dim rS As Double = Math.Sin(rdRad)
                            ' At rotation 0 on horizontal text the local offset equals the mouse
                            ' offset.
                            Dim loc_dX As Double = (worldDiffX * rC - worldDiffY * rS)
                            Dim loc_dY As Double = (worldDiffX * rS + worldDiffY * rC)

                            ' Each character moves from its recorded starting offset, so repeated
                            ' moves do not accumulate.
                            For Each kvp In _charDragInitialOffsets
                                Dim i As Integer = kvp.Key
                                If i < textObj.Characters.Count Then
                                    ' ドラッグ開始時点（_previewDragStartPoint）からの差分のみで Offset を計算
                                    textObj.Characters(i).Offset = New Point(kvp.Value.X + loc_dX, kvp.Value.Y + loc_dY)
                                End If
                            Next
                        End If

                        ' The render is raised before the panel refresh, and both run on every
                        ' processed move.
                        OnRenderRequested(Me, EventArgs.Empty)

                        ' The text panel is refreshed directly here, whichever panel is visible.
                        settingsPanel.UpdateUI()
                    Else
                        ' 【標準操作モード】
                        If _dragLeadClip IsNot Nothing Then
                            ' Ctrl: 選択クリップを回転操作
                            If isCtrl Then
                                ' Ctrl rotates every selected clip by the same distance-based
                                ' angle; with Shift they also orbit the pivot.
                                Dim worldDiffX As Double = worldClickPos.X - _previewDragStartPoint.X
                                ' The speed-up grows in steps: every 20 units of horizontal drag
                                ' adds 5% to the rate.
                                Dim prevRot As Double = Math.Floor(Math.Abs(worldDiffX) / 20.0) * (2.0 / 40.0)
                                ' Only horizontal mouse movement affects the angle.
                                Dim rotationDegree As Double = (worldDiffX * 0.25) * (1.0 + prevRot)
                                Dim radiansOuter As Double = rotationDegree * Math.PI / 180.0
                                Dim cosO As Double = Math.Cos(radiansOuter)
                                Dim sinO As Double = Math.Sin(radiansOuter)

                                ' Iterates over the clips recorded at mouse-down, not the current
                                ' selection.
                                For Each kvp In _previewDragInitialPositions
                                    Dim vClip = kvp.Key
                                    Dim iPos = kvp.Value
                                    Dim iRotation = _previewDragInitialRotations(vClip)

                                    ' Table clips never rotate, but with Shift they still orbit.
                                    If TypeOf vClip IsNot TableClip Then
                                        ' 各VisualClipの回転を変更
                                        Dim newrot As Double = iRotation + rotationDegree
                                        ' Text clips also copy the angle into the current slot and
                                        ' shapes into their content, so both stay in step with the
                                        ' clip.
                                        vClip.Rotation = newrot

                                        If TypeOf vClip Is TextClip Then
                                            ' Only the current edit slot of a text clip is
                                            ' rotated.
                                            DirectCast(vClip, TextClip).AllContents(_currentEditIndex).Rotation = newrot
                                        ElseIf TypeOf vClip Is ShapeClip Then
                                            DirectCast(vClip, ShapeClip).Content.Rotation = newrot
                                        End If

                                    End If

                                    ' Shift moves each clip around the pivot by the same angle.
                                    If isShift Then
                                        ' Shift 時：重心を中心に、各オブジェクトを公転させる
                                        Dim iPosRX As Double = iPos.X - _previewDragPivot.X
                                        ' The offset from the pivot is taken from the position
                                        ' recorded at mouse-down.
                                        Dim iPosRY As Double = iPos.Y - _previewDragPivot.Y
                                        Dim rotX As Double = iPosRX * cosO - iPosRY * sinO
                                        Dim rotY As Double = iPosRX * sinO + iPosRY * cosO

                                        ' The rotated offset is added back onto the pivot.
                                        Dim newPos As New Point(_previewDragPivot.X + rotX, _previewDragPivot.Y + rotY)

                                        vClip.Position = newPos

                                        If TypeOf vClip Is TextClip Then
                                            DirectCast(vClip, TextClip).AllContents(_currentEditIndex).AdjustPosition = newPos
                                        ElseIf TypeOf vClip Is ShapeClip Then
                                            DirectCast(vClip, ShapeClip).Content.CenterPosition = newPos
                                        ElseIf TypeOf vClip Is TableClip Then
                                            DirectCast(vClip, TableClip).Content.Position = newPos
                                        End If

                                    End If
                                Next
                                ' shift & None
                            Else
                                ' Without Ctrl the selection moves by the mouse offset, snapped
                                ' when Shift is held.
                                Dim worldDiffX As Double = worldClickPos.X - _previewDragStartPoint.X
                                Dim worldDiffY As Double = worldClickPos.Y - _previewDragStartPoint.Y

                                ' まとめて移動時のスナップ処理
                                If isShift Then
                                    ' Snapping checks the lead clip's left edge, centre and right
                                    ' edge against 0, 960 and 1920, in that order, and the first
                                    ' match within 20 wins; Y works the same with 0, 540 and 1080.
                                    Dim snapThreshold As Double = 20.0 ' スナップの効く距離
                                    ' Snapping uses the lead clip's recorded position and half its
                                    ' hit size.
                                    Dim objPos As Point = _previewDragInitialPositions(_dragLeadClip)

                                    ' The half sizes come from HitWidth and HitHeight.
                                    Dim w As Double = _dragLeadClip.HitWidth / 2.0
                                    Dim h As Double = _dragLeadClip.HitHeight / 2.0

                                    Dim leftEdge As Double = objPos.X + worldDiffX - w
                                    Dim centerX As Double = objPos.X + worldDiffX
                                    Dim rightEdge As Double = objPos.X + worldDiffX + w

                                    ' Example: lead at X 100 with half-width 50 and a drag of −40
                                    ' puts the left edge at 10, so the drag becomes 50 − 100 = −50
                                    ' and the edge lands on 0.
                                    If Math.Abs(leftEdge - 0.0) < snapThreshold Then
                                        worldDiffX = w - objPos.X
                                    ElseIf Math.Abs(centerX - 960.0) < snapThreshold Then
                                        worldDiffX = 960.0 - objPos.X
                                    ElseIf Math.Abs(rightEdge - 1920.0) < snapThreshold Then
                                        worldDiffX = 1920.0 - w - objPos.X
                                    End If

                                    ' The vertical check mirrors the horizontal one.
                                    Dim topEdge As Double = objPos.Y + worldDiffY - h
                                    Dim centerY As Double = objPos.Y + worldDiffY
                                    Dim bottomEdge As Double = objPos.Y + worldDiffY + h

                                    ' The top edge is tested first, then the centre, then the
                                    ' bottom.
                                    If Math.Abs(topEdge - 0.0) < snapThreshold Then
                                        worldDiffY = h - objPos.Y
                                    ElseIf Math.Abs(centerY - 540.0) < snapThreshold Then
                                        worldDiffY = 540.0 - objPos.Y
                                    ElseIf Math.Abs(bottomEdge - 1080.0) < snapThreshold Then
                                        worldDiffY = 1080.0 - h - objPos.Y
                                    End If
                                End If

                                ' Every recorded clip moves by the same, possibly snapped, offset,
                                ' so the group keeps its layout.
                                For Each kvp In _previewDragInitialPositions
                                    Dim vClip = kvp.Key

                                    ' スナップ補正も含む _previewDragStartPoint からの差分を適用
                                    Dim startAdjust As Point = _previewDragInitialAdjustPositions(vClip)
                                    ' The new spot is the recorded adjust position plus the
                                    ' offset.
                                    Dim movedLocalPos As New Point(startAdjust.X + worldDiffX, startAdjust.Y + worldDiffY)

                                    ' Text clips move their current slot and clip Position
                                    ' together.
                                    If TypeOf vClip Is TextClip Then
                                        ' TextClip
                                        Dim tClip As TextClip = DirectCast(vClip, TextClip)
                                        Dim targetObj As TextObject = tClip.AllContents(_currentEditIndex)
                                        targetObj.AdjustPosition = movedLocalPos
                                        ' The clip position is kept equal to the slot's
                                        ' AdjustPosition.
                                        tClip.Position = movedLocalPos
                                    Else
                                        ' Shapes and tables also move their content position along
                                        ' with the clip.
                                        vClip.Position = movedLocalPos
                                        If TypeOf vClip Is ShapeClip Then
                                            DirectCast(vClip, ShapeClip).Content.CenterPosition = movedLocalPos
                                        End If

                                        If TypeOf vClip Is TableClip Then
                                            DirectCast(vClip, TableClip).Content.Position = movedLocalPos
                                        End If
                                    End If
                                Next
                            End If

                            ' 表示中の設定パネルの値表示を更新
                            If settingsPanel.IsVisible Then
                                settingsPanel.UpdateUI()
                            ElseIf _shapeSettingsPanel.IsVisible Then
                                _shapeSettingsPanel.UpdateUI()
                            ElseIf tableSettingsPanel.IsVisible Then
                                tableSettingsPanel.UpdateUI()
                            ElseIf _imageSettingsPanel.IsVisible Then
                                _imageSettingsPanel.UpdateUI()
                            End If
                            ' キャンバス上のプレビュー描画を更新
                            OnRenderRequested(Me, EventArgs.Empty)
                        End If

                    End If
                    ' The busy flag is cleared at idle after the render.
                    Me.Dispatcher.BeginInvoke(New Action(Sub() _isProcessingMouseMove = False), System.Windows.Threading.DispatcherPriority.ApplicationIdle)
                Catch ex As Exception
                    ' An exception clears the flag at once so the handler is not left blocked.
                    _isProcessingMouseMove = False

                End Try
            End If
        End Sub

        ''' <summary>
        ''' Ends any drag or resize and releases the mouse; nothing happens without the capture from
        ''' mouse-down.
        ''' </summary>
        Private Sub PreviewCanvas_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
            ' MouseDown でキャプチャされていない場合（スポイトモードで消費された後など）は、リリースも処理しない
            If Not PreviewCanvas.IsMouseCaptured Then Return

            ' All drag and resize state is reset, and the lead clip is cleared.
            _isPreviewDragging = False
            _isResizingPreview = False
            _isPreviewDragging = False
            _resizeGrabMode = 0
            _dragLeadClip = Nothing

            ' The cursor returns to Arrow until the next hover test.
            Me.Cursor = Cursors.Arrow
            PreviewCanvas.ReleaseMouseCapture()


        End Sub

        ''' <summary>
        ''' The resize cursor does not stay after leaving the canvas.
        ''' </summary>
        Private Sub PreviewCanvas_MouseLeave(sender As Object, e As MouseEventArgs) Handles PreviewCanvas.MouseLeave
            Me.Cursor = Cursors.Arrow
        End Sub

        ''' <summary>
        ''' The help window is modeless and owned by this window.
        ''' </summary>
        Private Sub btnOpenHelp_Click(sender As Object, e As RoutedEventArgs) Handles btnOpenHelp.Click
            Dim helpWin As New HelpWindow()
            helpWin.Owner = Me
            helpWin.Show()
        End Sub

        ''' <summary>
        ''' Renders samunecap into a 1920×1080 bitmap at 96 DPI, scales it by 1/6 to 320×180, and
        ''' writes it as samune.png under the project's Temp folder, replacing any earlier file; any
        ''' error is ignored.
        ''' </summary>
        Public Sub SaveProjectThumbnail()
            Try

                ' RenderTargetBitmapを作成
                Dim rtb As New RenderTargetBitmap(1920, 1080, 96, 96, PixelFormats.Pbgra32)
                ' Layout is updated first so the render uses the current layout.
                Me.UpdateLayout()
                ' プレビュー領域全体を描画
                rtb.Render(samunecap)
                ' 320 / 1920 and 180 / 1080 are both 1/6, so the aspect ratio is kept.
                Dim scaleX As Double = 320 / 1920
                Dim scaleY As Double = 180 / 1080
                Dim scaled As New TransformedBitmap(rtb, New ScaleTransform(scaleX, scaleY))
                ' Tempフォルダのパスを取得
                Dim tempFolder As String = System.IO.Path.Combine(projectFolderPath, "Temp")
                ' The Temp folder is created on demand.
                If Not System.IO.Directory.Exists(tempFolder) Then
                    System.IO.Directory.CreateDirectory(tempFolder)
                End If
                ' The file name is fixed, so each save replaces the previous thumbnail.
                Dim savePath As String = System.IO.Path.Combine(tempFolder, "samune.png")
                Dim encoder As New PngBitmapEncoder()
                encoder.Frames.Add(BitmapFrame.Create(scaled))
                Using fs As New FileStream(savePath, FileMode.Create, FileAccess.Write)
                    encoder.Save(fs)
                End Using
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' This is an Async Sub, so WPF reads e.Cancel when the handler first awaits. Every path
        ''' that awaits sets Cancel before doing so. The Yes path saves, then calls Close again;
        ''' that second call finds the project unchanged and goes through the cleanup below.
        ''' </summary>
        Private Async Sub EditorWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)

            ' Runs at most once per close: later Closing events return before the timer or prompt
            ' code.
            If _isFinalSaving Then Return
            ' 確認中に自動保存が走らないようタイマーを止める
            StopAutoSaveTimer()
            ' 保存ボタンが無効（未変更）なら、ダイアログなしでウィンドウを隠して後片付けへ進む
            ' (隠すだけで閉じないと、最後のウィンドウが残りアプリが終了しない)
            Dim result As MessageBoxResult = MessageBoxResult.No
            ' An unchanged project hides the window and skips the prompt; result stays No, so
            ' cleanup follows.
            If Not _timelineControl.btnSaveProject.IsEnabled Then
                Me.Hide()
            Else
                ' The save button's enabled state is the unsaved-changes flag throughout this
                ' file.
                result = MessageBox.Show("終了前にプロジェクトを保存しますか？", "保存確認", MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
            End If

            ' Cancel keeps the window open and restarts auto-save; No goes on to the cleanup.
            Select Case result
                Case MessageBoxResult.Cancel
                    ' Closing is cancelled and the timer stopped above is restarted.
                    e.Cancel = True
                    RestartAutoSaveTimer()
                    Return
                Case MessageBoxResult.No
                    ' No (or an unchanged project) continues into the cleanup and DisposeAllResources below.
                    _isFinalSaving = True ' 保存せずに終了処理へ
                Case MessageBoxResult.Yes
                    ' The thumbnail is written after the save, before the window closes again.
                    e.Cancel = True
                    Await _timelineControl.SaveProject(False, _timelineControl.btnSaveProject)
                    ' プロジェクト保存後にサムネイルを生成
                    SaveProjectThumbnail()
                    ' 保存完了後にウィンドウを閉じる (保存済みなので、再度の Closing で後片付けをして閉じる)
                    Me.Close()
                    ' The second Close runs its own Closing and cleanup, so this call ends here.
                    Return
            End Select

            ' --- 終了時の後片付け ---
            Try
                ' ウィンドウ位置の保存（最小化・最大化中なら通常に戻してから）
                If Me.WindowState <> WindowState.Normal Then
                    ' A minimized or maximized window is hidden and set to Normal first, so the
                    ' saved Left and Top are those of the normal window.
                    Me.Visibility = Visibility.Hidden
                    Me.WindowState = WindowState.Normal
                End If
                ' state.dat in the application folder holds Left=value and Top=value lines, which
                ' EditorWindow_Loaded reads back.
                Dim statePath As String = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "state.dat")
                Using writer As New StreamWriter(statePath, False, System.Text.Encoding.UTF8)
                    ' The values are written with the current culture's number format, and Loaded
                    ' parses them with the same format.
                    writer.WriteLine("Left=" & Me.Left)
                    writer.WriteLine("Top=" & Me.Top)
                End Using
            Catch ex As Exception
            End Try

            ' This removes the <project>/BU_* folders and every <project>/<track>/BU folder, where
            ' DeleteClipDirect moves deleted clip files. Errors are swallowed, and one failure skips
            ' the remaining deletions.
            Try
                ' track関連のバックアップフォルダ削除処理 (トラックフォルダはプロジェクト直下)
                Dim tracksDir As String = Me.projectFolderPath
                ' BU_ folders directly under the project are removed first, then the BU folder
                ' inside every other subfolder.
                If Directory.Exists(tracksDir) Then
                    ' プロジェクト直下の BU_ フォルダ削除
                    Dim backupDirs As String() = Directory.GetDirectories(tracksDir, "BU_*")
                    For Each bdir In backupDirs
                        ' Each folder is removed together with its contents.
                        Directory.Delete(bdir, True)
                    Next
                    ' 各トラック直下の BU フォルダ削除
                    Dim trackDirs As String() = Directory.GetDirectories(tracksDir)
                    For Each tdir In trackDirs
                        Dim dirName As String = Path.GetFileName(tdir)
                        ' BU_ folders themselves are skipped because they were just deleted.
                        If Not dirName.StartsWith("BU_") Then
                            Dim buDir As String = Path.Combine(tdir, "BU")
                            If Directory.Exists(buDir) Then
                                Directory.Delete(buDir, True)
                            End If
                        End If
                    Next
                End If
            Catch
            End Try
            ' --- 終了処理 ---
            _timelineControl.DisposeAllResources()
        End Sub

        ''' <summary>
        ''' Restores the window position, then loads the project or creates a new one, and only then
        ''' rebuilds the media pool, track heights and auto-save timer.
        ''' </summary>
        Private Async Sub EditorWindow_Loaded(sender As Object, e As RoutedEventArgs)
            ' ウィンドウ位置の復元（左上座標）
            Dim statePath As String = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "state.dat")
            ' A missing or unreadable file leaves the window at its default position.
            If File.Exists(statePath) Then
                Try
                    ' The file is read as UTF-8, the same encoding Closing writes.
                    Dim lines() As String = File.ReadAllLines(statePath, System.Text.Encoding.UTF8)
                    For Each line In lines
                        ' "Left=120.5" splits into key and value; lines without "=" are skipped.
                        Dim kvp = line.Split("="c)
                        If kvp.Length >= 2 Then
                            Dim settingKey = kvp(0).Trim()
                            Dim valStr = kvp(1).Trim()
                            Dim val As Double
                            ' Values that do not parse are skipped, and keys other than Left and
                            ' Top are ignored.
                            If Double.TryParse(valStr, val) Then
                                If settingKey = "Left" Then
                                    Me.Left = val
                                ElseIf settingKey = "Top" Then
                                    Me.Top = val
                                End If
                            End If
                        End If
                    Next
                Catch ex As Exception
                End Try
            End If
            ' New projects take their track layout and starting time from app settings; others
            ' load their saved data.
            If _isNewProject Then
                ' 1. アプリ設定（setting.hvedat）からレイヤー開閉状態の初期値を適用
                _timelineControl.IsTrackEnlarged = TimelineControl.AppSettings.DefaultTrackEnlarged

                ' 2. アプリ設定からデフォルト時間を読み込んで新規プロジェクト初期化
                Await _timelineControl.InitializeNewProject()
            Else

                ' 既存プロジェクトの読み込み
                Await _timelineControl.LoadProject()
            End If
            ' The text panel gets the track list after loading, when it is filled.
            settingsPanel.Tracks = _timelineControl.Tracks


            ' メディアプールとトラック表示の初期化
            mediaPoolControl.RebuildUI()
            ' The timer is created only after loading, so no auto-save runs during the load.
            _timelineControl.RefreshTrackHeights()

            ' 自動セーブタイマーの初期化
            InitAutoSaveTimer()

            ' 保留中のUI処理を進める
            _timelineControl.DoEventsWPF()

            ' The right panel is scrolled to the top once loading has finished.
            RightPanelScrollViewer.ScrollToVerticalOffset(0)


        End Sub

        ''' <summary>
        ''' Any change to app settings rebuilds the timer with the current interval.
        ''' </summary>
        Private Sub OnAppSettingsChanged()
            InitAutoSaveTimer()
        End Sub

        ''' <summary>
        ''' Creates the timer once and attaches Tick once, then restarts it with the interval from
        ''' app settings in minutes; an interval of 0 or less leaves it stopped.
        ''' </summary>
        Private Sub InitAutoSaveTimer()
            If _autoSaveTimer Is Nothing Then
                _autoSaveTimer = New System.Windows.Threading.DispatcherTimer()
                AddHandler _autoSaveTimer.Tick, AddressOf AutoSaveTimer_Tick
            End If
            _autoSaveTimer.Stop()

            ' An interval of 5 means 5 minutes between saves.
            Dim interval As Integer = TimelineControl.AppSettings.AutoSaveInterval
            ' Zero or a negative value turns auto-save off.
            If interval > 0 Then
                ' Setting the interval and calling Start begins a full new period.
                _autoSaveTimer.Interval = TimeSpan.FromMinutes(interval)
                _autoSaveTimer.Start()
            End If
        End Sub

        ''' <summary>
        ''' Stopping before the timer exists is a no-op.
        ''' </summary>
        Private Sub StopAutoSaveTimer()
            If _autoSaveTimer IsNot Nothing Then
                _autoSaveTimer.Stop()
            End If
        End Sub

        ''' <summary>
        ''' Restarting rebuilds the timer from the current settings.
        ''' </summary>
        Private Sub RestartAutoSaveTimer()
            InitAutoSaveTimer()
        End Sub

        ''' <summary>
        ''' Saves only when there are unsaved changes; the timer is stopped during the save, the
        ''' save button turns red with a progress label, and the button is restored and the timer
        ''' restarted when the save ends.
        ''' </summary>
        Private Async Sub AutoSaveTimer_Tick(sender As Object, e As EventArgs)
            ' With nothing to save the timer just starts another period.
            If Not _timelineControl.btnSaveProject.IsEnabled Then
                _autoSaveTimer.Start()
                Return
            End If
            ' Stopping prevents another tick from starting a second save while this one is
            ' awaited.
            _autoSaveTimer.Stop()

            ' The button's look is kept so it can be restored after the save.
            Dim originalBg = _timelineControl.btnSaveProject.Background
            Dim originalContent = _timelineControl.btnSaveProject.Content

            _timelineControl.btnSaveProject.Background = Brushes.Red
            _timelineControl.btnSaveProject.Content = "自動保存中..."

            Await _timelineControl.SaveProject(False, _timelineControl.btnSaveProject)

            ' The original background and content are put back once the save returns.
            _timelineControl.btnSaveProject.Background = originalBg
            _timelineControl.btnSaveProject.Content = originalContent
            ' The status bar shows the time of the auto-save.
            txtStatusMessage.Text = $"[{DateTime.Now:HH:mm:ss}] プロジェクトを自動保存しました" ' ログ表示
            ' The next period starts only after this save has finished.
            _autoSaveTimer.Start()
        End Sub

    End Class
End Namespace
