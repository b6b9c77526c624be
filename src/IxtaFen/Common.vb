' Holds the data model for timeline clips (text, image, shape, table and audio), for per-track
' settings and for app-wide settings. TextClip keeps its text states in a dictionary keyed by slot
' number. Slot 100 is the main state, slot 0 is the start of the in-animation and slot 299 is the
' end of the out-animation. GetInterpolatedState blends between these slots frame by frame to
' produce what is shown at a given time. TrackInfo and GlobalAppSettings raise PropertyChanged
' from their notifying setters, so UI bound to those properties updates when they are assigned.
Namespace IxtaFen

    ''' <summary>
    ''' A visual clip whose text appearance can animate between keyframe slots, with read-aloud
    ''' (TTS) settings kept alongside it.
    ''' </summary>
    Public Class TextClip
        Inherits VisualClip

        Private _YomiageText As String = ""
        Public Property YomiageText As String
            Get
                Return _YomiageText
            End Get
            Set(value As String)
                _YomiageText = value
            End Set
        End Property

        ' --- 読み上げ設定プロパティ ---
        Private _IsYomiageEnabled As Boolean = False
        Public Property IsYomiageEnabled As Boolean
            Get
                Return _IsYomiageEnabled
            End Get
            Set(value As Boolean)
                _IsYomiageEnabled = value
            End Set
        End Property

        Private _HasYomiageFile As Boolean = False
        Public Property HasYomiageFile As Boolean
            Get
                Return _HasYomiageFile
            End Get
            Set(value As Boolean)
                _HasYomiageFile = value
            End Set
        End Property

        ''' <summary>
        ''' The TTS setters store any integer as given, with no range check, and each defaults to 0.
        ''' </summary>
        Private _TtsPitch As Integer = 0
        Public Property TtsPitch As Integer
            Get
                Return _TtsPitch
            End Get
            Set(value As Integer)
                _TtsPitch = value
            End Set
        End Property

        Private _TtsTempo As Integer = 0
        Public Property TtsTempo As Integer
            Get
                Return _TtsTempo
            End Get
            Set(value As Integer)
                _TtsTempo = value
            End Set
        End Property

        Private _TtsVoiceIndex As Integer = 0
        Public Property TtsVoiceIndex As Integer
            Get
                Return _TtsVoiceIndex
            End Get
            Set(value As Integer)
                _TtsVoiceIndex = value
            End Set
        End Property

        ' 内部的に生成した音声クリップ（保存はせず、実行時のみ持つ）
        <Xml.Serialization.XmlIgnore>
        Public Property InternalAudio As AudioClip = Nothing

        ' _contents を封印し、アクセス制限つきにする
        Private _contents As New Dictionary(Of Integer, TextObject)

        ''' <summary>
        ''' The getter creates slot 100 on first read, so reading Content never fails on a missing
        ''' key. If Nothing is assigned, the key still exists, and later reads return Nothing
        ''' instead of a fresh object.
        ''' </summary>
        Public Property Content As TextObject
            Get
                If Not _contents.ContainsKey(100) Then
                    _contents(100) = New TextObject()
                End If
                Return _contents(100)
            End Get
            Set(value As TextObject)
                _contents(100) = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the live dictionary itself, so callers that add, replace or remove entries
        ''' change this clip's keyframes directly.
        ''' </summary>
        Public ReadOnly Property AllContents As Dictionary(Of Integer, TextObject)
            Get
                Return _contents
            End Get
        End Property

        ''' <summary>
        ''' A new slot starts as a clone of the main state (slot 100), which reading Content creates
        ''' first if needed. An existing slot is left untouched, so calling this twice is harmless.
        ''' </summary>
        Public Sub EnsureSlot(index As Integer)
            If Not _contents.ContainsKey(index) Then
                _contents(index) = Content.Clone()
            End If
        End Sub

        ''' <summary>
        ''' Returns the text state and opacity at an absolute time in seconds. Opacity is always
        ''' passed through as Me.Opacity, and only the text object is blended.
        ''' </summary>
        Public Function GetInterpolatedState(time As Double) As (TextObject, Double)
            ' Reading Content here creates slot 100 as a side effect, so a first call returns a
            ' fresh default object.
            If Not _contents.ContainsKey(100) Then Return (Content, Opacity)

            ' Times become frame numbers at a fixed 30 per second, rounded. For example, StartTime
            ' 2.0 and time 2.5 give frame 15, and a Duration of 4.0 gives 120 frames with last
            ' index 119.
            Dim currentFrame As Double = Math.Round((time - StartTime) * 30.0)
            Dim durationFrames As Double = Math.Round(Duration * 30.0)
            ' Clamped to 0 so that clips shorter than one frame do not produce a negative last
            ' index.
            Dim endFrameIndex As Double = Math.Max(0.0, durationFrames - 1.0)

            Dim targetState As TextObject = _contents(100)
            Dim tOpacity As Double = Me.Opacity

            Dim progress As Double = 0.0
            Dim startObj As TextObject = Nothing
            Dim endObj As TextObject = Nothing
            Dim inAnim As Boolean = False

            ' The in-animation needs an easing other than None, a positive AnimInDuration counted
            ' in frames, and slot 0. It is checked first, so when the in and out windows overlap,
            ' the in-animation wins.
            If AnimInEasing <> AnimEasing.None AndAlso AnimInDuration > 0 AndAlso _contents.ContainsKey(0) Then
                If currentFrame < AnimInDuration Then
                    startObj = _contents(0)
                    endObj = _contents(100)
                    ' The raw rate is the frame divided by the in length. With AnimInDuration 10,
                    ' frame 5 gives 0.5 before easing, and frame 10 already falls outside the
                    ' window.
                    progress = CalculateEasing(currentFrame / AnimInDuration, AnimInEasing)
                    inAnim = True
                End If
            End If

            If Not inAnim Then
                ' The out window starts AnimOutDuration frames before the end. With 120 frames and
                ' an out length of 15, it starts at frame 105.
                Dim animOutStart As Double = durationFrames - AnimOutDuration
                If AnimOutEasing <> AnimEasing.None AndAlso AnimOutDuration > 0 AndAlso _contents.ContainsKey(299) Then
                    If currentFrame >= animOutStart Then
                        startObj = _contents(100)
                        endObj = _contents(299)

                        ' The rate is measured against the last frame index, not the frame count,
                        ' so the final frame reaches exactly 1.0. Continuing the example, frame
                        ' 105 gives 0 and frame 119 gives 14/14 = 1.
                        Dim denom = endFrameIndex - animOutStart
                        ' The denominator equals AnimOutDuration minus 1, so an out length of 1
                        ' frame gives 0 here and the rate jumps straight to 1.0 instead of
                        ' dividing by zero.
                        Dim rate = If(denom > 0, (currentFrame - animOutStart) / denom, 1.0)
                        progress = CalculateEasing(rate, AnimOutEasing)
                        inAnim = True
                    End If
                End If
            End If

            If inAnim AndAlso startObj IsNot Nothing AndAlso endObj IsNot Nothing Then
                ' Working on a clone leaves the stored keyframes unchanged. Fields not set below
                ' keep the values cloned from the start keyframe.
                Dim tempObj = startObj.Clone()
                tempObj.AdjustPosition = New System.Windows.Point(Lerp(startObj.AdjustPosition.X, endObj.AdjustPosition.X, progress), Lerp(startObj.AdjustPosition.Y, endObj.AdjustPosition.Y, progress))
                tempObj.Rotation = Lerp(startObj.Rotation, endObj.Rotation, progress)
                tempObj.DefaultFontSize = Lerp(startObj.DefaultFontSize, endObj.DefaultFontSize, progress)
                tempObj.GlobalKerning = Lerp(startObj.GlobalKerning, endObj.GlobalKerning, progress)

                ' Characters are blended only up to the shorter count. Extra characters in the
                ' start state keep their start values, and extra characters in the end state are
                ' ignored.
                Dim minChars = Math.Min(tempObj.Characters.Count, endObj.Characters.Count)
                For i = 0 To minChars - 1
                    Dim sChar = startObj.Characters(i)
                    Dim eChar = endObj.Characters(i)
                    Dim tChar = tempObj.Characters(i)
                    tChar.Offset = New System.Windows.Point(Lerp(sChar.Offset.X, eChar.Offset.X, progress), Lerp(sChar.Offset.Y, eChar.Offset.Y, progress))
                    tChar.RotationAngle = Lerp(sChar.RotationAngle, eChar.RotationAngle, progress)
                    tChar.FontSize = Lerp(sChar.FontSize, eChar.FontSize, progress)
                    tChar.Scale = New System.Windows.Point(Lerp(sChar.Scale.X, eChar.Scale.X, progress), Lerp(sChar.Scale.Y, eChar.Scale.Y, progress))
                Next

                ' Font size, kerning and per-character sizes may have changed, so the blended
                ' object is flagged for layout.
                tempObj.NeedsLayout = True
                Return (tempObj, tOpacity)
            End If

            ' Outside both animation windows, the stored slot-100 object itself is returned rather
            ' than a copy, so editing the result edits the keyframe.
            Return (targetState, tOpacity)
        End Function
    End Class

    ''' <summary>
    ''' Each of these clip types gets its own content object when the clip is created.
    ''' </summary>
    Public Class ImageClip : Inherits VisualClip
        Public Property Content As New ImageObject()

    End Class

    Public Class ShapeClip : Inherits VisualClip
        Public Property Content As New ShapeObject()

    End Class

    Public Class TableClip : Inherits VisualClip
        Public Property Content As New TableObject()

    End Class

    ''' <summary>
    ''' Fades are counted in frames, while the start offset is a Double. Volume defaults to 1.0.
    ''' </summary>
    Public Class AudioClip : Inherits TimelineClipBase
        Public Property FilePath As String
        Public Property WaveformData As Short()
        Public Property Volume As Double = 1.0
        Public Property AudioFadeInFrames As Integer = 0
        Public Property AudioFadeOutFrames As Integer = 0
        Public Property SourceStartTime As Double = 0.0
    End Class

    ''' <summary>
    ''' Only TrackID, Name, Height, IsVisible, IsLocked and MasterVolume notify on change. Type,
    ''' Index, the paths, TextItems, IsMuted and DefaultTextSetting are plain properties, so
    ''' bindings do not see changes to them.
    ''' </summary>
    Public Class TrackInfo : Implements ComponentModel.INotifyPropertyChanged
        Private _TrackID As Integer
        Public Property TrackID As Integer
            Get
                Return _TrackID
            End Get
            Set(value As Integer)
                _TrackID = value
                OnPropertyChanged("TrackID")
            End Set
        End Property
        Public Property Type As TrackType
        ' projectData.Tracks 内の位置 (RebuildTrackUI が更新する)
        Public Property Index As Integer
        Public Property PresetPath As String = ""
        Public Property TextSourcePath As String = ""
        Public Property TextItems As New List(Of String)
        ''' <summary>
        ''' TextSourcePath のテキストを TextItems に読み込む (プロジェクト読込とテキストトラックのヘッダーメニューが共用)。
        ''' Line endings are normalised to LF first, so CRLF and CR files split the same way. Items
        ''' are separated by blank lines. "A\r\n\r\nB" gives ["A","B"]. Empty pieces are removed
        ''' before trimming, so a piece holding only spaces survives as an empty item.
        ''' </summary>
        Public Sub LoadTextItems()
            ' An empty path or a missing file exits without touching TextItems, so any previously
            ' loaded items stay in place.
            If String.IsNullOrEmpty(TextSourcePath) OrElse Not IO.File.Exists(TextSourcePath) Then Exit Sub
            Dim rawText As String = IO.File.ReadAllText(TextSourcePath).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
            ' Odd runs of newlines leave a leading newline on the next piece, which Trim then
            ' removes. For example, "A\n\n\nB" splits into "A" and "\nB", giving ["A","B"].
            TextItems = rawText.Split(New String() {vbLf & vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Trim()).ToList()
        End Sub
        ''' <summary>
        ''' Starts at -1, which is below every valid TextItems index.
        ''' </summary>
        Public Property LastTextSelectedIndex As Integer = -1
        Private _Name As String
        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(value As String)
                _Name = value
                OnPropertyChanged("Name")
            End Set
        End Property
        Private _Height As Double = 25.0 ' Trackアイコンのheight
        Public Property Height As Double
            Get
                Return _Height
            End Get
            Set(value As Double)
                _Height = value
                OnPropertyChanged("Height")
            End Set
        End Property
        Private _IsVisible As Boolean = True
        Public Property IsVisible As Boolean
            Get
                Return _IsVisible
            End Get
            Set(value As Boolean)
                _IsVisible = value
                OnPropertyChanged("IsVisible")
            End Set
        End Property
        Private _IsLocked As Boolean = False
        Public Property IsLocked As Boolean
            Get
                Return _IsLocked
            End Get
            Set(value As Boolean)
                _IsLocked = value
                OnPropertyChanged("IsLocked")
            End Set
        End Property
        Public Property DefaultTextSetting As TextObject
        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Raised on every assignment, even when the new value equals the old one.
        ''' </summary>
        Protected Sub OnPropertyChanged(name As String)
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(name))
        End Sub
        Public Property IsMuted As Boolean = False
        ''' <summary>
        ''' Defaults to 100.0, a different scale from the 1.0 default of AudioClip.Volume.
        ''' </summary>
        Private _MasterVolume As Double = 100.0
        Public Property MasterVolume As Double
            Get
                Return _MasterVolume
            End Get
            Set(value As Double)
                _MasterVolume = value
                OnPropertyChanged("MasterVolume")
            End Set
        End Property

    End Class
    ''' <summary>
    ''' Every property here raises PropertyChanged with its own name on assignment, and no setter
    ''' validates its value, for example a negative AutoSaveInterval or an empty export path.
    ''' </summary>
    Public Class GlobalAppSettings : Implements ComponentModel.INotifyPropertyChanged
        ' デフォルトの尺
        Private _DefaultClipDuration As Double = 5.0
        Public Property DefaultClipDuration As Double
            Get
                Return _DefaultClipDuration
            End Get
            Set(value As Double)
                _DefaultClipDuration = value
                OnPropertyChanged("DefaultClipDuration")
            End Set
        End Property

        ' 自動保存間隔（分）0はオフ
        Private _AutoSaveInterval As Integer = 0
        Public Property AutoSaveInterval As Integer
            Get
                Return _AutoSaveInterval
            End Get
            Set(value As Integer)
                _AutoSaveInterval = value
                OnPropertyChanged("AutoSaveInterval")
            End Set
        End Property

        ' デフォルトのトラック拡大表示
        Private _DefaultTrackEnlarged As Boolean = False
        Public Property DefaultTrackEnlarged As Boolean
            Get
                Return _DefaultTrackEnlarged
            End Get
            Set(value As Boolean)
                _DefaultTrackEnlarged = value
                OnPropertyChanged("DefaultTrackEnlarged")
            End Set
        End Property

        ' エクスポート時デフォルト保存先
        Private _DefaultExportPath As String = ""
        Public Property DefaultExportPath As String
            Get
                Return _DefaultExportPath
            End Get
            Set(value As String)
                _DefaultExportPath = value
                OnPropertyChanged("DefaultExportPath")
            End Set
        End Property
        ' エクスポート後にフォルダを開く
        Private _OpenFolderAfterExport As Boolean = True
        Public Property OpenFolderAfterExport As Boolean
            Get
                Return _OpenFolderAfterExport
            End Get
            Set(value As Boolean)
                _OpenFolderAfterExport = value
                OnPropertyChanged("OpenFolderAfterExport")
            End Set
        End Property

        ''' <summary>
        ''' Defaults to opaque black.
        ''' </summary>
        Private _BackgroundColor As System.Windows.Media.Color = System.Windows.Media.Colors.Black
        Public Property BackgroundColor As System.Windows.Media.Color
            Get
                Return _BackgroundColor
            End Get
            Set(value As System.Windows.Media.Color)
                _BackgroundColor = value
                OnPropertyChanged("BackgroundColor")
            End Set
        End Property

        ' --- 変更通知の実装 ---
        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
        Protected Sub OnPropertyChanged(name As String)
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(name))
        End Sub
        Private _HighQualityProxy As Boolean = False
        Public Property HighQualityProxy As Boolean
            Get
                Return _HighQualityProxy
            End Get
            Set(value As Boolean)
                _HighQualityProxy = value
                OnPropertyChanged("HighQualityProxy")
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Coordinates are public mutable fields rather than properties, so they can be changed in
    ''' place and do not raise change notifications.
    ''' </summary>
    Public Class Point3D
        Public X As Double, Y As Double, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Class

End Namespace
