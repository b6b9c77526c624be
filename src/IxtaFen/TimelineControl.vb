' Holds the shared state of a WPF timeline control and loads application settings into a shared
' settings object. Fields keep the visible time window, the playhead, an unmanaged frame buffer
' with its size, the drag, resize and zoom state for the waveform, ruler, clips and tracks, the
' media handle pools and the NAudio mixing objects. The track, clip and media-asset properties
' pass straight through to one project data object. LoadAppSettings hands a key/value callback to
' AppConfigWindow.ReadSettingsFile and stores each value it recognises in the Shared AppSettings.
Option Strict On
Option Explicit On
Option Infer Off

Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Windows.Threading

Namespace IxtaFen
    Partial Public Class TimelineControl
        Inherits UserControl


#Region "変数"

        Private mediaEngine As MediaEngine

        Private projectFolderPath As String
        ''' <summary>
        ''' Tracks, ProjectClips, ProjectMediaAssets and IsTrackEnlarged all read from this
        ''' instance, so assigning a new object here changes what every one of them exposes.
        ''' </summary>
        Private projectData As New TimelineProjectData


        Private currentViewStartTime As Double
        Private currentViewDuration As Double '持ち時間

        ''' <summary>
        ''' A public field with no change notification, so code that writes it directly raises none
        ''' of the events below.
        ''' </summary>
        Public currentPlayheadTime As Double '現在の再生位置
        Private isPlayheadDragging As Boolean

        ''' <summary>
        ''' The size is kept beside the pointer because an IntPtr carries no length; width, height
        ''' and bytes per pixel below describe the same buffer.
        ''' </summary>
        Friend unmanagedBuffer As IntPtr
        Friend unmanagedBufferSize As Integer
        Private bufferWidth As Integer
        Private bufferHeight As Integer
        Private bufferBpp As Integer
        Private previewBitmap As WriteableBitmap

        Public Event ProgressStarted As ProgressStartedEventHandler
        Public Event ProgressFinished As ProgressFinishedEventHandler
        Public Event PreviewImageUpdated As PreviewImageUpdatedEventHandler

        Public Event ClipSelected As ClipSelectedEventHandler
        Public Event TrackSelected As TrackSelectedEventHandler
        Public Event OverlayUpdated As OverlayUpdatedEventHandler
        Public Event RequestLayerRebuild As RequestLayerRebuildEventHandler
        Public Event RenderRequested As EventHandler

        Private mediaPlaybackTimer As New DispatcherTimer
        Public isMediaPlaying As Boolean

        ' フレーム送り・スナップの基準 (書き出しと同じ 30 fps)
        Private timelineFrameRate As Double = 30.0
        Private playbackTimeOffset As Double

        'ウェーブフォームのドラッグ用変数
        Private isWaveformDragging As Boolean
        ''' <summary>
        ''' The start point and start time are captured together so a drag can be measured against
        ''' where it began rather than step by step.
        ''' </summary>
        Private waveformDragStartPoint As Point
        Private waveformDragStartStartTime As Double

        Private currentTotalHeight As Double

        'ルーラードラッグ用フィールド変数
        Private isRulerDragging As Boolean
        ''' <summary>
        ''' The ruler drag keeps both the starting duration and the starting start time, so a drag
        ''' can change the view length and the view position from one origin.
        ''' </summary>
        Private rulerDragStartPoint As Point
        Private rulerDragStartDuration As Double
        Private rulerDragStartStartTime As Double

        'ルーラー拡大ボタン用フィールド変数
        Private isRulerZooming As Boolean

        'ルーラースクロールボタン用フィールド変数
        Private isRulerScrolling As Boolean

        Private unmanagedBuffer_Reserve As IntPtr

        Private preloadedClip As VideoClip


        ''' <summary>
        ''' A list rather than a single field, so one copy can hold several clips.
        ''' </summary>
        Private _clipClipboard As New List(Of TimelineClipBase)

        ' ファイルパスごとにVideoFileStreamを管理する辞書
        Private fileHandlePool As New Dictionary(Of String, List(Of IntPtr))
        ' イメージシーケンスのハンドルを管理するための新しいコレクション
        Private activeClipHandles As New Dictionary(Of VideoClip, IntPtr)

        '初期化数の上限
        Private Const MaxInitializedCount As Integer = 10

        ''' <summary>
        ''' A HashSet, so adding a handle that is already present leaves a single entry.
        ''' </summary>
        Private initializedHandles As New HashSet(Of IntPtr)

        Private isContextMenuOpen As Boolean
        ' 現在右クリックされているポイントを保持するフィールド
        Private rightClickedPoint As Point
        ' 現在右クリックされているトラックを保持するフィールド
        Private rightClickedTrack As TrackInfo

        ''' <summary>
        ''' One instance of each renderer is created with the control and lives as long as it does.
        ''' </summary>
        Private _textRenderer As New TextRenderer
        Private _shapeRenderer As New ShapeRenderer
        Private _tableRenderer As New TableRenderer
        Private _imageRenderer As New ImageRenderer


        ' --- ウェーブフォーム要素に対するクリップ選択・ドラッグ用フィールド ---
        Private _selectedClips As New List(Of TimelineClipBase)

        Private _waveformVisualHost As VisualHost

        ' --- クリップ移動用（ドラッグ）フィールド ---
        Private _isDraggingClip As Boolean
        Private _dragStartMousePoint As Point
        Private _dragStartClipStartTime As Double
        Private _draggedClip As TimelineClipBase
        Private _dragThreshold As Double

        ' --- クリップリサイズ用（ドラッグ）フィールド ---
        Private _isResizingClip As Boolean
        Private _resizeMode As Integer

        ''' <summary>
        ''' A fixed edge width within which a pointer counts as on a clip edge rather than inside
        ''' the clip.
        ''' </summary>
        Private Const ResizeEdgeThreshold As Double = 8.0

        ''' <summary>
        ''' Only stores and returns the backing field, with no notification or side effect.
        ''' </summary>
        Public Property TableHighlightEnabled As Boolean
            Get
                Return _TableHighlightEnabled
            End Get
            Set(value As Boolean)
                _TableHighlightEnabled = value
            End Set
        End Property
        Private _TableHighlightEnabled As Boolean

        Dim _moveAnchorVideoClip As VideoClip

        Public alldraw As Boolean
        Public clipdraw As Boolean
        Public waku As Integer

        ' ビジュアル要素とクリップのマッピング辞書
        Private _visualToClipMap As New Dictionary(Of System.Windows.Media.Visual, VisualClip)

        ' ホイール 1 段あたりの拡大縮小率 (Shift で大きく)
        Private _timelineZoomRateNormal As Double = 0.2
        ''' <summary>
        ''' The Shift rate of 1.0 is five times the normal rate of 0.2 per wheel step.
        ''' </summary>
        Private _timelineZoomRateShift As Double = 1.0

        Private _lastSentVideoVolume As Double

        ''' <summary>
        ''' Like the crop mode below, this property only stores a flag.
        ''' </summary>
        Public Property IsIndividualSelectionMode As Boolean
            Get
                Return _IsIndividualSelectionMode
            End Get
            Set(value As Boolean)
                _IsIndividualSelectionMode = value
            End Set
        End Property
        Private _IsIndividualSelectionMode As Boolean

        Public Property IsCropMode As Boolean
            Get
                Return _IsCropMode
            End Get
            Set(value As Boolean)
                _IsCropMode = value
            End Set
        End Property
        Private _IsCropMode As Boolean

        ' 状態保持用辞書
        Private _resizeStartStates As New Dictionary(Of TimelineClipBase, ResizeState)

        ''' <summary>
        ''' The getter hands out the project's own ObservableCollection reference, so callers that
        ''' add to or remove from it change the project data itself.
        ''' </summary>
        Public ReadOnly Property Tracks As ObservableCollection(Of TrackInfo)
            Get
                Return projectData.Tracks
            End Get
        End Property

        Public ReadOnly Property ProjectClips As ObservableCollection(Of TimelineClipBase)
            Get
                Return projectData.Clips
            End Get
        End Property

        Public ReadOnly Property ProjectMediaAssets As ObservableCollection(Of MediaAsset)
            Get
                Return projectData.MediaAssets
            End Get
        End Property

        ''' <summary>
        ''' The value is stored on the project data rather than in a field here, so it follows that
        ''' object when projectData is replaced.
        ''' </summary>
        Public Property IsTrackEnlarged As Boolean
            Get
                Return projectData.IsTrackEnlarged
            End Get
            Set(value As Boolean)
                projectData.IsTrackEnlarged = value
            End Set
        End Property

        Public Event AppSettingsChanged As AppSettingsChangedEventHandler
        Public Event ExportStarted As ExportStartedEventHandler
        Public Event ExportFinished As ExportFinishedEventHandler

        ''' <summary>
        ''' The WasapiOut output device and the MixingSampleProvider mixer come from NAudio.
        ''' </summary>
        Private _wasapiOut As WasapiOut
        Private _mixer As MixingSampleProvider
        ' --- オーディオミキシング用変数 ---
        Private _activeAudioReaders As New Dictionary(Of Integer, AudioFileReader)
        ' AudioFileReaderがISampleProviderなので、これを基本にします
        Private _activeAudioProviders As New Dictionary(Of Integer, ISampleProvider)
        ''' <summary>
        ''' The reader, provider and track maps are all keyed by Integer, so one key can link a
        ''' reader, its sample provider and a track number.
        ''' </summary>
        Private _activeAudioTrackMap As New Dictionary(Of Integer, Integer)

        ' スレッドセーフのためのロックオブジェクト
        Private ReadOnly _handleLock As New Object
        ' 前回処理したクリップパス
        Friend _lastClipPath As String
        ' 前回処理した動画クリップのフレーム番号
        Friend _lastTargetFrameNum As Long

        ' D3D描画ターゲット
        Private _d2dSource As New System.Windows.Interop.D3DImage
        ' D2D初期化済みフラグ
        Private _isD2DInitialized As Boolean

        ' 前回の動画更新時刻
        Private _lastVideoUpdateTime As Double

        ' 再生開始時のタイムライン時間 (秒)

        ' 前回に描画を完了したスナップ時間を保存

        'デフォルトのわく線
        Public WakuEdges() As Geometry ' 4つの線分 (0:Top, 1:Right, 2:Bottom, 3:Left) §
        ''' <summary>
        ''' A VB declaration with upper bound 3 makes four elements, indexed 0 to 3, while WakuEdges
        ''' stays Nothing until an array is assigned to it.
        ''' </summary>
        Public WakuCorners(3) As Point  ' 4つの頂点 (0:TL, 1:TR, 2:BR, 3:BL) §

        Private _isProcessingTimelineDraw As Boolean
        Private _needsSubsequentTimelineDraw As Boolean

        Private _isDraggingTrack As Boolean
        Private _trackDragStartPoint As Point
        Private _draggedTrackHeader As Border

        Private Const MeshDiv As Integer = 1

        ' 最大ハンドル数を定数化
        Private Const MaxOpenHandles As Integer = 5

        ''' <summary>
        ''' The default comparer of a String-keyed Dictionary is case-sensitive, so two paths that
        ''' differ only in letter case get separate entries.
        ''' </summary>
        Private pathHandleMap As New Dictionary(Of String, IntPtr)

        Private _activeTrackIndex As Integer

        ''' <summary>
        ''' Shared, so every TimelineControl sees the same settings object, and LoadAppSettings on
        ''' any one instance changes it for all of them.
        ''' </summary>
        Public Shared Property AppSettings As New GlobalAppSettings

        ''' <summary>
        ''' 環境設定ダイアログが保存した setting.hvedat の値を AppSettings に読み込む。
        ''' ファイルがなければ既定値のまま。読み取りは AppConfigWindow.ReadSettingsFile を共用する。
        ''' </summary>
        Public Sub LoadAppSettings()
            ' The callback runs once for each key/value pair the reader supplies.
            AppConfigWindow.ReadSettingsFile(
                Sub(key As String, value As String)
                    ' A key that matches none of the cases falls through and changes nothing.
                    Select Case key
                        ' Double.Parse uses the current culture, so "1.5" fails where the decimal
                        ' separator is a comma; any parse failure throws, and only BackgroundColor
                        ' is guarded here.
                        Case "DefaultClipDuration" : AppSettings.DefaultClipDuration = Double.Parse(value)
                        ' Integer.Parse rejects fractional text, so "30.5" throws.
                        Case "AutoSaveInterval" : AppSettings.AutoSaveInterval = Integer.Parse(value)
                        ' Boolean.Parse accepts "True" or "false" in any letter case but throws on
                        ' "1" or "yes".
                        Case "DefaultTrackEnlarged" : AppSettings.DefaultTrackEnlarged = Boolean.Parse(value)
                        ' The path is stored exactly as read, without any check.
                        Case "DefaultExportPath" : AppSettings.DefaultExportPath = value
                        Case "OpenFolderAfterExport" : AppSettings.OpenFolderAfterExport = Boolean.Parse(value)
                        Case "BackgroundColor"
                            ' ダイアログと同じく、不正な色は白にして後続のキーを読み続ける
                            Try
                                ' ConvertFromString takes names such as "White" or hex forms such
                                ' as "#FF000000"; a bad value throws, and that exception is caught
                                ' below.
                                AppSettings.BackgroundColor = CType(System.Windows.Media.ColorConverter.ConvertFromString(value), System.Windows.Media.Color)
                            Catch
                                AppSettings.BackgroundColor = System.Windows.Media.Colors.White
                            End Try
                        ' Parsed the same way as the other Boolean settings, so anything other
                        ' than True or False throws here.
                        Case "HighQualityProxy" : AppSettings.HighQualityProxy = Boolean.Parse(value)
                    End Select
                End Sub)
        End Sub

#End Region

    End Class

End Namespace
