' Declares the shared types of the timeline editor: event signatures and a resize snapshot nested
' in TimelineControl, Visual subclasses that keep a reference to the VisualClip they draw, a
' shadow settings holder, the project data holder and the abstract clip base. The project and clip
' classes raise PropertyChanged from their setters, passing the property name as a literal string,
' so bound views refresh. TimelineClipBase lists its subclasses with XmlInclude, so XmlSerializer
' can read and write a Clips collection that holds mixed clip kinds.
Imports IxtaFen.IxtaFen
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Xml.Serialization
Imports System.IO.Compression
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Effects
Imports System.Collections.Concurrent

Namespace IxtaFen

    Partial Public Class TimelineControl
        Inherits UserControl

        Public Delegate Sub AppSettingsChangedEventHandler()
        Public Delegate Sub ClipSelectedEventHandler(clip As TimelineClipBase)
        Public Delegate Sub ExportFinishedEventHandler()
        Public Delegate Sub ExportStartedEventHandler()
        ''' <summary>
        ''' Shadow settings, opacity and visuals are passed as separate dictionaries keyed by
        ''' TrackInfo, so a handler looks up each track's entry in each map. wakuVisual is one extra
        ''' visual passed on its own.
        ''' </summary>
        Public Delegate Sub OverlayUpdatedEventHandler(visuals As Dictionary(Of TrackInfo, Visual), shadowDict As Dictionary(Of TrackInfo, ShadowInfo), wakuVisual As Visual, opacityDict As Dictionary(Of TrackInfo, Double))
        Public Delegate Sub PreviewImageUpdatedEventHandler(bmp As Visual)
        Public Delegate Sub ProgressFinishedEventHandler()
        Public Delegate Sub ProgressStartedEventHandler(message As String)
        Public Delegate Sub RequestLayerRebuildEventHandler()

        ''' <summary>
        ''' Because this is a Structure, each assignment copies StartTime, Duration and
        ''' SourceStartTime by value. A saved copy keeps its numbers even after the clip it was
        ''' taken from is changed.
        ''' </summary>
        Private Structure ResizeState
            Public StartTime As Double
            Public Duration As Double
            Public SourceStartTime As Double
        End Structure

        Public Delegate Sub TrackSelectedEventHandler(track As TrackInfo)
    End Class

    ''' <summary>
    ''' 画像や動画など、キャッシュを持たせるVisual
    ''' </summary>
    Public Class ClipDrawingVisual
        Inherits DrawingVisual

        ' 呼び出し元のクリップ情報
        Public Property vClip As VisualClip

        Public Sub New(c As VisualClip)
            Me.vClip = c
        End Sub
    End Class

    ''' <summary>
    ''' As a ContainerVisual it can hold child visuals. It also keeps a second Visual for hit
    ''' testing and the bounds of the source image. Until they are set, these are Nothing and a
    ''' default Rect with zero position and size.
    ''' </summary>
    Public Class ClipContainerVisual
        Inherits ContainerVisual
        Public Property vClip As VisualClip
        Public Property rawVisualForHitTest As Visual
        Public Property sourceBounds As Rect ' 元画像のサイズ

        Public Sub New(c As VisualClip)
            vClip = c
        End Sub
    End Class

    ''' <summary>
    ''' This holds plain auto-properties with no change notification, so code that edits a
    ''' ShadowInfo must trigger a redraw itself.
    ''' </summary>
    Public Class ShadowInfo
        Public Property Color As Color
        Public Property BlurRadius As Double
        Public Property Direction As Double
        Public Property ShadowDepth As Double
    End Class

End Namespace

Namespace IxtaFen
    ' 1. プロジェクト全体の設定を管理するクラス
    Public Class TimelineProjectData
        Implements INotifyPropertyChanged
        ''' <summary>
        ''' This is a public field, not a property, so it raises no PropertyChanged and cannot be a
        ''' WPF binding source. XmlSerializer still writes it, because it handles public fields.
        ''' </summary>
        Public ProjectBackgroundColor As Color = Colors.Black
        Private _IsTrackEnlarged As Boolean = False
        Public Property IsTrackEnlarged As Boolean
            Get
                Return _IsTrackEnlarged
            End Get
            Set(value As Boolean)
                ' The event is raised on every set, even when the new value equals the old one.
                _IsTrackEnlarged = value
                OnPropertyChanged("IsTrackEnlarged")
            End Set
        End Property
        ''' <summary>
        ''' These are created inline, so a new project starts with empty collections, never Nothing.
        ''' Adding or removing items raises collection events. Replacing a whole collection through
        ''' its setter raises no PropertyChanged.
        ''' </summary>
        Public Property MediaAssets As New ObservableCollection(Of MediaAsset)() ' 各ファイルのパスや情報を格納
        Public Property Clips As New ObservableCollection(Of TimelineClipBase)() ' プロパティ名をTimeLineControlから修正
        Public Property Tracks As New ObservableCollection(Of TrackInfo)()       ' プロパティ名をTimeLineControlから修正
        ''' <summary>
        ''' A single TrackInfo is created together with each project instance.
        ''' </summary>
        Public Property VideoTrack As New TrackInfo ' プロパティ追加 今んとこ動画素材は一個しか持てない（ウケるw）

        ' INotifyPropertyChanged の実装が必要で
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ' 必要に応じてプロパティ変更通知を実装:
        Protected Sub OnPropertyChanged(name As String)
            ' プロパティ変更時に呼び出すイベントを発火
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub
    End Class

    ' 2. 個々のクリップのベースとなる抽象クラス
    ' （すべてのクリップは、このクラスを継承します）
    <XmlInclude(GetType(VisualClip))>
    <XmlInclude(GetType(AudioClip))>
    <XmlInclude(GetType(VideoClip))>
    <XmlInclude(GetType(TextClip))>
    <XmlInclude(GetType(ImageClip))>
    <XmlInclude(GetType(ShapeClip))>
    <XmlInclude(GetType(TableClip))>
    Public MustInherit Class TimelineClipBase
        Implements INotifyPropertyChanged

        Public Property ClipID As Integer
            Get
                Return _ClipID
            End Get
            Set(ByVal value As Integer)
                ' The setter stores the value first and then notifies. A handler therefore reads
                ' the new value, even if the value did not change.
                _ClipID = value
                OnPropertyChanged("ClipID")
            End Set
        End Property
        Private _ClipID As Integer
        Public Property StartTime As Double
            Get
                Return _StartTime
            End Get
            Set(ByVal value As Double)
                _StartTime = value
                OnPropertyChanged("StartTime")
            End Set
        End Property
        Private _StartTime As Double
        Public Property Duration As Double
            Get
                Return _Duration
            End Get
            Set(ByVal value As Double)
                _Duration = value
                OnPropertyChanged("Duration")
            End Set
        End Property
        Private _Duration As Double
        Public Property TrackIndex As Integer
            Get
                Return _TrackIndex
            End Get
            Set(ByVal value As Integer)
                _TrackIndex = value
                OnPropertyChanged("TrackIndex")
            End Set
        End Property
        Private _TrackIndex As Integer

        Public Property IsSelected As Boolean
            Get
                Return _IsSelected
            End Get
            Set(ByVal value As Boolean)
                _IsSelected = value
                OnPropertyChanged("IsSelected")
            End Set
        End Property
        Private _IsSelected As Boolean
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' This is Protected, so subclasses can raise the same event for their own properties by
        ''' passing the property name.
        ''' </summary>
        Protected Sub OnPropertyChanged(ByVal name As String) 'このメソッドを作った
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub

        '　ヒットテスト用
        ' すべてのクリップに共通で、実際の描画サイズと位置をここに集約
        Public Property HitWidth As Double = 0
        ''' <summary>
        ''' Like HitWidth, these auto-properties start at 0 and raise no PropertyChanged. Updating
        ''' them does not, on its own, refresh anything bound to the clip.
        ''' </summary>
        Public Property HitHeight As Double = 0
        Public Property HitX As Double = 0
        Public Property HitY As Double = 0
        Public Property HitPivot As New Point(0, 0)

    End Class

End Namespace
