' Defines the XML-serializable base for clips drawn on the canvas and the video clip built on it.
' VisualClip holds position, scale, crop, fade, animation and effect settings, and gives
' subclasses easing and interpolation helpers. UpdateTransformedPoints turns either 3D-rotation
' settings or four corner points into four canvas corners, stores them in TransformedPoints, and
' derives a homography and its inverse into private arrays. GetTransformedPoint and
' InverseTransform only read those arrays, so they reflect the last successful update. VideoClip
' adds source-file, audio, solid-colour and transition settings, with the colour round-tripped
' through a string for XML.
Imports System.Windows
Imports System.Xml.Serialization

Namespace IxtaFen
    ''' <summary>
    ''' XmlInclude lets XmlSerializer write and read these derived clip types when they are held
    ''' through a VisualClip-typed member or list; a new subclass needs its own attribute here to
    ''' serialize that way.
    ''' </summary>
    <XmlInclude(GetType(VideoClip))>
    <XmlInclude(GetType(TextClip))>
    <XmlInclude(GetType(ImageClip))>
    <XmlInclude(GetType(ShapeClip))>
    <XmlInclude(GetType(TableClip))>
    Public MustInherit Class VisualClip
        Inherits TimelineClipBase

        ''' <summary>
        ''' These backing fields sit behind setters that call OnPropertyChanged on every assignment,
        ''' including when the new value equals the old one; no setter clamps its value.
        ''' </summary>
        Private _Position As System.Windows.Point
        Private _Scale As Double = 1.0
        Private _Rotation As Double = 0.0
        Private _Opacity As Double = 1.0

        Public Property Position As System.Windows.Point
            Get
                Return _Position
            End Get
            Set(value As System.Windows.Point)
                _Position = value
                OnPropertyChanged("Position")
            End Set
        End Property

        Public Property Scale As Double
            Get
                Return _Scale
            End Get
            Set(value As Double)
                _Scale = value
                OnPropertyChanged("Scale")
            End Set
        End Property

        Public Property Rotation As Double
            Get
                Return _Rotation
            End Get
            Set(value As Double)
                _Rotation = value
                OnPropertyChanged("Rotation")
            End Set
        End Property

        Public Property Opacity As Double
            Get
                Return _Opacity
            End Get
            Set(value As Double)
                _Opacity = value
                OnPropertyChanged("Opacity")
            End Set
        End Property

        ''' <summary>
        ''' Unlike the properties above, the crop, fade and animation auto-properties from here down
        ''' have setters that call nothing, and their values are not range-checked.
        ''' </summary>
        Public Property CropLeft As Double = 0.0
        Public Property CropTop As Double = 0.0
        Public Property CropRight As Double = 0.0
        Public Property CropBottom As Double = 0.0
        Public Property FadeInFrames As Integer = 0
        Public Property FadeOutFrames As Integer = 0

        ' --- アニメーション ---
        Public Property AnimInDuration As Integer = 0 ' 入りアニメーションの長さ (フレーム)
        Public Property AnimOutDuration As Integer = 0 ' 出アニメーションの長さ (フレーム)
        Public Property AnimInEasing As AnimEasing = AnimEasing.Linear
        Public Property AnimOutEasing As AnimEasing = AnimEasing.Linear

        ''' <summary>
        ''' XmlIgnore keeps this flag out of saved XML, so a deserialized clip starts with False.
        ''' </summary>
        <XmlIgnore>
        Public Property IsLockedAtRuntime As Boolean = False

        ' --- 映像エフェクト ---
        Private _EffectType As Integer = 0
        ''' <summary>
        ''' Effect area defaults to 0,0 with size 100 by 100; the setters below store whatever is
        ''' given and notify by name.
        ''' </summary>
        Private _EffectStrength As Double = 0.0
        Private _EffectX As Double = 0.0
        Private _EffectY As Double = 0.0
        Private _EffectWidth As Double = 100.0
        Private _EffectHeight As Double = 100.0

        Public Property EffectType As Integer
            Get
                Return _EffectType
            End Get
            Set(value As Integer)
                _EffectType = value
                OnPropertyChanged("EffectType")
            End Set
        End Property

        Public Property EffectStrength As Double
            Get
                Return _EffectStrength
            End Get
            Set(value As Double)
                _EffectStrength = value
                OnPropertyChanged("EffectStrength")
            End Set
        End Property

        Public Property EffectX As Double
            Get
                Return _EffectX
            End Get
            Set(value As Double)
                _EffectX = value
                OnPropertyChanged("EffectX")
            End Set
        End Property

        Public Property EffectY As Double
            Get
                Return _EffectY
            End Get
            Set(value As Double)
                _EffectY = value
                OnPropertyChanged("EffectY")
            End Set
        End Property

        Public Property EffectWidth As Double
            Get
                Return _EffectWidth
            End Get
            Set(value As Double)
                _EffectWidth = value
                OnPropertyChanged("EffectWidth")
            End Set
        End Property

        Public Property EffectHeight As Double
            Get
                Return _EffectHeight
            End Get
            Set(value As Double)
                _EffectHeight = value
                OnPropertyChanged("EffectHeight")
            End Set
        End Property

        ' --- アニメーションの補間 (Interpolation) ---
        Protected Function CalculateEasing(ByVal t As Double, ByVal type As AnimEasing) As Double
            ' t = 0.0 から 1.0 までの進行率
            t = Math.Max(0.0, Math.Min(1.0, t)) ' 範囲を制限
            ' The progress is clamped first, so 1.3 acts as 1.0 and -0.2 as 0.0. At t = 0.5 the
            ' cases give Linear 0.5, EaseIn 0.25, EaseOut 0.75 and Smooth 0.5; at t = 0.25 Smooth
            ' gives 0.0625 * 2.5 = 0.15625. Each case maps 0 to 0 and 1 to 1, and an unlisted
            ' easing value falls back to linear.
            Select Case type
                Case AnimEasing.Linear : Return t
                Case AnimEasing.EaseIn : Return t * t ' ゆっくり始まり、加速
                Case AnimEasing.EaseOut : Return 1.0 - (1.0 - t) * (1.0 - t) ' 速く始まり、減速
                Case AnimEasing.Smooth : Return t * t * (3.0 - 2.0 * t) ' なめらかな S 字カーブ
                Case Else : Return t
            End Select
        End Function

        ' 2つの数値の間の補間 (線形補間)
        Protected Function Lerp(ByVal start As Double, ByVal [end] As Double, ByVal t As Double) As Double
            ' t is not clamped, so values outside 0..1 extrapolate: Lerp(10, 20, 0.25) = 12.5 and
            ' Lerp(10, 20, 1.5) = 25.
            Return start + ([end] - start) * t
        End Function


        ' --- 3D 回転と行列 (Homography) の計算 ---
        Private _DeformEditMode As Integer = 0

        ''' <summary>
        ''' Zero selects the 3D-rotation path in UpdateTransformedPoints; any other value selects
        ''' the corner-point path.
        ''' </summary>
        Public Property DeformEditMode As Integer
            Get
                Return _DeformEditMode
            End Get
            Set(value As Integer)
                _DeformEditMode = value
                OnPropertyChanged("DeformEditMode")
            End Set
        End Property

        ''' <summary>
        ''' RotX, RotY and the inherited Rotation are degrees converted to radians below;
        ''' DeformScale is a percentage (100 means unscaled); FocalLength is floored at 1 when used;
        ''' EulerOrder 0, 1 and 2 pick fixed rotation orders and any other value uses X, Y, Z.
        ''' </summary>
        Public Property RotX As Double = 0.0
        Public Property RotY As Double = 0.0
        Public Property DeformScale As Double = 100.0
        Public Property FocalLength As Double = 1500.0
        Public Property EulerOrder As Integer = 0
        Public Property PivotOffsetX As Double = 0.0
        Public Property PivotOffsetY As Double = 0.0

        ''' <summary>
        ''' Defaults form the unit square. These points are read only on the corner-point path,
        ''' where their average is subtracted, so only their positions relative to each other
        ''' matter.
        ''' </summary>
        Public Property PointTL As System.Windows.Point = New System.Windows.Point(0, 0)
        Public Property PointTR As System.Windows.Point = New System.Windows.Point(1, 0)
        Public Property PointBL As System.Windows.Point = New System.Windows.Point(0, 1)
        Public Property PointBR As System.Windows.Point = New System.Windows.Point(1, 1)

        Public Property ManualOffsetX As Double = 0.0
        Public Property ManualOffsetY As Double = 0.0
        Public Property ManualScale As Double = 100.0

        ''' <summary>
        ''' Not saved to XML; starts as four zero points until UpdateTransformedPoints fills it in
        ''' the order top-left, top-right, bottom-left, bottom-right.
        ''' </summary>
        <XmlIgnore>
        Public Property TransformedPoints As System.Windows.Point() = New System.Windows.Point() {
            New System.Windows.Point(0.0, 0.0),
            New System.Windows.Point(0.0, 0.0),
            New System.Windows.Point(0.0, 0.0),
            New System.Windows.Point(0.0, 0.0)
        }

        ''' <summary>
        ''' Recomputes the four canvas corners and the unit-square homography from the current
        ''' properties. The _isUpdatingTransformedPoints flag ignores nested calls made while this one runs, and Finally
        ''' clears it even if a step throws.
        ''' </summary>
        Public Sub UpdateTransformedPoints(ByVal baseWidth As Double, ByVal baseHeight As Double)
            ' 再入防止
            If Me._isUpdatingTransformedPoints Then Return
            Me._isUpdatingTransformedPoints = True
            Try
                Dim array As System.Windows.Point() = New System.Windows.Point(3) {}
                Dim halfWidth As Double = baseWidth / 2.0
                Dim halfHeight As Double = baseHeight / 2.0
                Dim offsetX As Double = 0.0
                Dim offsetY As Double = 0.0
                Dim adjustX As Double = 0.0
                Dim adjustY As Double = 0.0
                ' For text clips the canvas centre depends on alignment, with a fixed 1920 by 1080
                ' canvas. With Position.X = 100 and a width of 400: Left gives 0 + 100 + 200 =
                ' 300, Center gives 960 + 100 + 0 = 1060, Right gives 1920 + 100 - 200 = 1820. An
                ' alignment not listed leaves both offset and adjustment at zero.
                Dim tClip = TryCast(Me, TextClip)
                If tClip IsNot Nothing Then
                    Select Case tClip.Content.HorizontalAlignment
                        Case System.Windows.HorizontalAlignment.Left
                            offsetX = 0.0
                            adjustX = halfWidth
                        Case System.Windows.HorizontalAlignment.Center
                            offsetX = 1920.0 / 2.0
                            adjustX = 0.0
                        Case System.Windows.HorizontalAlignment.Right
                            offsetX = 1920.0
                            adjustX = -halfWidth
                    End Select

                    Select Case tClip.Content.VerticalAlignment
                        Case System.Windows.VerticalAlignment.Top
                            offsetY = 0.0
                            adjustY = halfHeight
                        Case System.Windows.VerticalAlignment.Center
                            offsetY = 1080.0 / 2.0
                            adjustY = 0.0
                        Case System.Windows.VerticalAlignment.Bottom
                            offsetY = 1080.0
                            adjustY = -halfHeight
                    End Select
                Else
                    ' Non-text clips: center is offset by half the clip size
                    offsetX = 0.0
                    offsetY = 0.0
                    adjustX = halfWidth
                    adjustY = halfHeight
                End If

                ' For a non-text clip at Position (50, 20) and size 400 by 300, the centre is
                ' (250, 170).
                Dim canvasCenterX As Double = offsetX + Me.Position.X + adjustX
                Dim canvasCenterY As Double = offsetY + Me.Position.Y + adjustY

                If Me.DeformEditMode = 0 Then
                    ' MODE 0: 3D 回転 (RotX, RotY, Rotation, DeformScale, FocalLength)
                    Dim cornersLocal As Point3D() = New Point3D() {
                        New Point3D(-halfWidth, -halfHeight, 0.0),
                        New Point3D(halfWidth, -halfHeight, 0.0),
                        New Point3D(-halfWidth, halfHeight, 0.0),
                        New Point3D(halfWidth, halfHeight, 0.0)
                    }

                    ' Corners are scaled about the clip centre before rotating, so DeformScale 50
                    ' on a 400-wide clip puts the corners at x = -100 and 100.
                    Dim mScale As Double = Me.DeformScale / 100.0
                    Dim radRotX As Double = Me.RotX * Math.PI / 180.0
                    Dim radRotY As Double = Me.RotY * Math.PI / 180.0
                    Dim radRotZ As Double = Me.Rotation * Math.PI / 180.0
                    Dim focalLen As Double = Math.Max(1.0, Me.FocalLength)

                    ' Each corner starts on the z = 0 plane and goes through the same scale, three
                    ' rotations and projection.
                    For k As Integer = 0 To 3
                        Dim cx As Double = cornersLocal(k).X * mScale
                        Dim cy As Double = cornersLocal(k).Y * mScale
                        Dim cz As Double = 0.0

                        Dim tmpX As Double
                        Dim tmpY As Double
                        Dim tmpZ As Double

                        ' Rotation orders: case 0 applies Z, then Y, then X; case 1 applies Z, X,
                        ' Y; case 2 applies Y, X, Z; the else branch applies X, Y, Z. Changing
                        ' EulerOrder with the same angles can therefore move the corners.
                        Select Case Me.EulerOrder
                            Case 0
                                tmpX = cx * Math.Cos(radRotZ) - cy * Math.Sin(radRotZ)
                                tmpY = cx * Math.Sin(radRotZ) + cy * Math.Cos(radRotZ)
                                cx = tmpX : cy = tmpY

                                tmpX = cx * Math.Cos(radRotY) + cz * Math.Sin(radRotY)
                                tmpZ = -cx * Math.Sin(radRotY) + cz * Math.Cos(radRotY)
                                cx = tmpX : cz = tmpZ

                                tmpY = cy * Math.Cos(radRotX) - tmpZ * Math.Sin(radRotX)
                                tmpZ = cy * Math.Sin(radRotX) + tmpZ * Math.Cos(radRotX)
                                cy = tmpY : cz = tmpZ

                            Case 1
                                tmpX = cx * Math.Cos(radRotZ) - cy * Math.Sin(radRotZ)
                                tmpY = cx * Math.Sin(radRotZ) + cy * Math.Cos(radRotZ)
                                cx = tmpX : cy = tmpY

                                tmpY = cy * Math.Cos(radRotX) - cz * Math.Sin(radRotX)
                                tmpZ = cy * Math.Sin(radRotX) + cz * Math.Cos(radRotX)
                                cy = tmpY : cz = tmpZ

                                tmpX = cx * Math.Cos(radRotY) + tmpZ * Math.Sin(radRotY)
                                tmpZ = -cx * Math.Sin(radRotY) + tmpZ * Math.Cos(radRotY)
                                cx = tmpX : cz = tmpZ

                            Case 2
                                tmpX = cx * Math.Cos(radRotY) + cz * Math.Sin(radRotY)
                                tmpZ = -cx * Math.Sin(radRotY) + cz * Math.Cos(radRotY)
                                cx = tmpX : cz = tmpZ

                                tmpY = cy * Math.Cos(radRotX) - tmpZ * Math.Sin(radRotX)
                                tmpZ = cy * Math.Sin(radRotX) + tmpZ * Math.Cos(radRotX)
                                cy = tmpY : cz = tmpZ

                                tmpX = cx * Math.Cos(radRotZ) - cy * Math.Sin(radRotZ)
                                tmpY = cx * Math.Sin(radRotZ) + cy * Math.Cos(radRotZ)
                                cx = tmpX : cy = tmpY

                            Case Else
                                tmpY = cy * Math.Cos(radRotX) - cz * Math.Sin(radRotX)
                                tmpZ = cy * Math.Sin(radRotX) + cz * Math.Cos(radRotX)
                                cy = tmpY : cz = tmpZ

                                tmpX = cx * Math.Cos(radRotY) + cz * Math.Sin(radRotY)
                                tmpZ = -cx * Math.Sin(radRotY) + cz * Math.Cos(radRotY)
                                cx = tmpX : cz = tmpZ

                                tmpX = cx * Math.Cos(radRotZ) - cy * Math.Sin(radRotZ)
                                tmpY = cx * Math.Sin(radRotZ) + cy * Math.Cos(radRotZ)
                                cx = tmpX : cy = tmpY
                        End Select

                        ' 透視投影 (原点 0,0,0 基準)
                        ' A corner turned to focalLen or more toward the viewer (a 3840-wide clip
                        ' past about 51 degrees of RotY at 1500) would give a zero or negative
                        ' denominator, so it is held at 1: the corner is pushed far out instead of
                        ' being mirrored through the centre or made infinite.
                        Dim persFactor As Double = focalLen / Math.Max(1.0, focalLen + cz)
                        ' Positive cz shrinks a corner toward the centre: with focalLen 1500 and
                        ' cz = 500 the factor is 1500 / 2000 = 0.75, so a corner 200 right of
                        ' centre lands 150 right.
                        array(k) = New System.Windows.Point(canvasCenterX + cx * persFactor, canvasCenterY + cy * persFactor)
                    Next
                Else
                    ' MODE 1: HOMOGRAPHY / 手動ドラッグ
                    Dim baseLocal As System.Windows.Point() = New System.Windows.Point() {
                        Me.PointTL, Me.PointTR, Me.PointBL, Me.PointBR
                    }

                    ' Corners are placed relative to their own average, so moving all four points
                    ' together does nothing here; ManualOffsetX and ManualOffsetY move the result
                    ' instead. With the default unit-square points and ManualScale 100, each
                    ' corner lands 0.5 from the canvas centre.
                    Dim bCx As Double = (baseLocal(0).X + baseLocal(1).X + baseLocal(2).X + baseLocal(3).X) / 4.0
                    Dim bCy As Double = (baseLocal(0).Y + baseLocal(1).Y + baseLocal(2).Y + baseLocal(3).Y) / 4.0
                    Dim mScale As Double = Me.ManualScale / 100.0

                    For k As Integer = 0 To 3
                        ' ManualScale is a percentage applied around the centroid, then the manual
                        ' offset is added unscaled; clip width, height and Rotation do not enter
                        ' this path except through the centre.
                        Dim ax As Double = canvasCenterX + (baseLocal(k).X - bCx) * mScale + Me.ManualOffsetX
                        Dim ay As Double = canvasCenterY + (baseLocal(k).Y - bCy) * mScale + Me.ManualOffsetY
                        array(k) = New System.Windows.Point(ax, ay)
                    Next
                End If

                ' A new array replaces the old one on each call, so a reference taken earlier
                ' keeps the earlier corners.
                Me.TransformedPoints = array

                ' 2D Homography (Direct Linear Transformation) の行列を計算
                Dim u0 As Double = array(0).X : Dim v0 As Double = array(0).Y
                Dim u1 As Double = array(1).X : Dim v1 As Double = array(1).Y
                Dim u3 As Double = array(3).X : Dim v3 As Double = array(3).Y
                Dim u2 As Double = array(2).X : Dim v2 As Double = array(2).Y

                ' These terms build the square-to-quad mapping in which unit coordinates (0,0),
                ' (1,0), (0,1), (1,1) land on array(0), array(1), array(2), array(3). For any
                ' parallelogram, such as an unrotated rectangle, dx3 and dy3 are zero, so g13 and
                ' g23 come out zero and the mapping is purely affine.
                Dim dx1 As Double = u1 - u3
                Dim dx2 As Double = u2 - u3
                Dim dy1 As Double = v1 - v3
                Dim dy2 As Double = v2 - v3

                Dim dx3 As Double = u0 - u1 + u3 - u2
                Dim dy3 As Double = v0 - v1 + v3 - v2

                Dim det As Double = dx1 * dy2 - dx2 * dy1
                ' det is near zero when TR, BL and BR are collinear. In that case _h and _hInv
                ' keep their previous contents, which are all zeros before the first successful
                ' update.
                If Not (Math.Abs(det) < 0.0001) Then
                    ' g13 and g23 are the perspective terms that become the bottom row of the
                    ' matrix.
                    Dim g13 As Double = (dx3 * dy2 - dx2 * dy3) / det
                    Dim g23 As Double = (dx1 * dy3 - dx3 * dy1) / det

                    ' With these entries, (u, v) = (1, 0) gives w = 1 + g13 and x = (u1 - u0 + g13
                    ' * u1 + u0) / (1 + g13) = u1, so each unit corner reproduces its canvas
                    ' corner.
                    Me._h(0) = u1 - u0 + g13 * u1 ' a
                    Me._h(1) = u2 - u0 + g23 * u2 ' b
                    Me._h(2) = u0                 ' c
                    Me._h(3) = v1 - v0 + g13 * v1 ' d
                    Me._h(4) = v2 - v0 + g23 * v2 ' e
                    Me._h(5) = v0                 ' f
                    Me._h(6) = g13                ' g
                    Me._h(7) = g23                ' h
                    Me._h(8) = 1.0                ' i

                    ' 逆行列を計算
                    Dim hA As Double = Me._h(0), hB As Double = Me._h(1), hC As Double = Me._h(2)
                    Dim hD As Double = Me._h(3), hE As Double = Me._h(4), hF As Double = Me._h(5)
                    Dim hG As Double = Me._h(6), hH As Double = Me._h(7), hI As Double = Me._h(8)

                    ' Determinant of the 3 by 3 matrix by cofactor expansion along the first row;
                    ' when it is near zero the inverse keeps its previous contents.
                    Dim invDet As Double = hA * (hE * hI - hF * hH) - hB * (hD * hI - hF * hG) + hC * (hD * hH - hE * hG)
                    If Not (Math.Abs(invDet) < 0.0001) Then
                        Dim invInvDet As Double = 1.0 / invDet
                        ' Each entry is a cofactor of the transposed matrix divided by the
                        ' determinant, giving the inverse that maps canvas points back to
                        ' unit-square coordinates.
                        Me._hInv(0) = (hE * hI - hF * hH) * invInvDet
                        Me._hInv(1) = (hC * hH - hB * hI) * invInvDet
                        Me._hInv(2) = (hB * hF - hC * hE) * invInvDet
                        Me._hInv(3) = (hF * hG - hD * hI) * invInvDet
                        Me._hInv(4) = (hA * hI - hC * hG) * invInvDet
                        Me._hInv(5) = (hC * hD - hA * hF) * invInvDet
                        Me._hInv(6) = (hD * hH - hE * hG) * invInvDet
                        Me._hInv(7) = (hB * hG - hA * hH) * invInvDet
                        Me._hInv(8) = (hA * hE - hB * hD) * invInvDet
                        Me._isUpdatingTransformedPoints = False
                    End If
                End If
            Finally
                Me._isUpdatingTransformedPoints = False
            End Try
        End Sub

        ''' <summary>
        ''' Both matrices are stored row by row and are all zeros until the first update with a
        ''' usable determinant.
        ''' </summary>
        <XmlIgnore>
        Private _h(8) As Double
        <XmlIgnore>
        Private _hInv(8) As Double
        Private _isUpdatingTransformedPoints As Boolean = False

        ''' <summary>
        ''' Divides by the projective weight from the inverse's bottom row. When that weight is near
        ''' zero, including before any successful update when every entry is zero, the result is
        ''' (-1, -1), which lies outside the unit square.
        ''' </summary>
        Public Function InverseTransform(ByVal p As System.Windows.Point) As System.Windows.Point
            Dim w As Double = (Me._hInv(6) * p.X + Me._hInv(7) * p.Y) + Me._hInv(8)
            If Math.Abs(w) < 0.0001 Then Return New System.Windows.Point(-1.0, -1.0)
            Return New System.Windows.Point(((Me._hInv(0) * p.X + Me._hInv(1) * p.Y) + Me._hInv(2)) / w, ((Me._hInv(3) * p.X + Me._hInv(4) * p.Y) + Me._hInv(5)) / w)
        End Function

        ''' <summary>
        ''' Maps unit-square coordinates to canvas coordinates, so (0.5, 0.5) gives the point where
        ''' the quad's diagonals cross. Before the first successful update w is zero and the
        ''' division yields NaN.
        ''' </summary>
        Public Function GetTransformedPoint(ByVal u As Double, ByVal v As Double) As System.Windows.Point
            Dim w As Double = (Me._h(6) * u + Me._h(7) * v) + Me._h(8)
            Return New System.Windows.Point(((Me._h(0) * u + Me._h(1) * v) + Me._h(2)) / w, ((Me._h(3) * u + Me._h(4) * v) + Me._h(5)) / w)
        End Function
    End Class

    ''' <summary>
    ''' Clip backed by a media file or a solid colour, adding source timing, size, volume, audio
    ''' fades and in and out transitions to the visual settings it inherits.
    ''' </summary>
    Public Class VideoClip
        Inherits VisualClip
        ' --- 動画クリップのプロパティ ---
        Public Property FilePath As String
        Public Property OriginalFilePath As String
        Public Property FPS As Double
        Public Property TotalFrames As Long

        ' 波形データ (音声のピーク値)
        Public Property WaveformData As Short()

        Public Property SourceStartTime As Double = 0.0 ' 動画内の切り出し開始位置 (秒)
        Public Property IsStillImage As Boolean = False
        Public Property ThumbnailPath As String = ""
        ''' <summary>
        ''' Size defaults to 1920 by 1080 and is stored as given; nothing here keeps it in step with
        ''' the source file.
        ''' </summary>
        Public Property Width As Double = 1920 ' 既定の幅
        Public Property Height As Double = 1080 ' 既定の高さ
        Public Property Volume As Double = 1.0

        ' --- 音声のプロパティ ---
        Public Property AudioFadeInFrames As Integer = 0  ' 音声のフェードイン (フレーム)
        Public Property AudioFadeOutFrames As Integer = 0 ' 音声のフェードアウト (フレーム)

        ''' <summary>
        ''' Marks the clip as drawn in SolidColor; the serialized colour is kept whether or not this
        ''' is set.
        ''' </summary>
        Public Property IsSolidColor As Boolean = False

        ''' <summary>
        ''' XmlIgnore keeps the Color struct out of XML; it is saved and loaded through
        ''' SolidColorHtml under the element name SolidColor.
        ''' </summary>
        <XmlIgnore>
        Public Property SolidColor As System.Windows.Media.Color = System.Windows.Media.Colors.Black

        ''' <summary>
        ''' Getter writes the colour's string form, such as "#FF000000" for black; the setter parses
        ''' it back.
        ''' </summary>
        <XmlElement("SolidColor")>
        Public Property SolidColorHtml As String
            Get
                Return Me.SolidColor.ToString()
            End Get
            Set(ByVal value As String)
                Try
                    ' 文字列 (例: "#FF0000") から Color に変換
                    Dim col As Object = System.Windows.Media.ColorConverter.ConvertFromString(value)
                    ' A Nothing result becomes a Color with every channel zero, which is fully
                    ' transparent and not the opaque black used when parsing throws.
                    Me.SolidColor = If(col IsNot Nothing, CType(col, System.Windows.Media.Color), New System.Windows.Media.Color())
                Catch
                    ' 不正なデータなら黒にする
                    Me.SolidColor = System.Windows.Media.Colors.Black
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Transitions start as None with zero length; like the visual properties, their setters
        ''' notify by name on every assignment without checking the value.
        ''' </summary>
        Private _TransInType As TransitionType = TransitionType.None
        Private _TransInDuration As Integer = 0
        Private _TransOutType As TransitionType = TransitionType.None
        Private _TransOutDuration As Integer = 0

        Public Property TransInType As TransitionType
            Get
                Return _TransInType
            End Get
            Set(value As TransitionType)
                _TransInType = value
                OnPropertyChanged("TransInType")
            End Set
        End Property

        Public Property TransInDuration As Integer
            Get
                Return _TransInDuration
            End Get
            Set(value As Integer)
                _TransInDuration = value
                OnPropertyChanged("TransInDuration")
            End Set
        End Property

        Public Property TransOutType As TransitionType
            Get
                Return _TransOutType
            End Get
            Set(value As TransitionType)
                _TransOutType = value
                OnPropertyChanged("TransOutType")
            End Set
        End Property

        Public Property TransOutDuration As Integer
            Get
                Return _TransOutDuration
            End Get
            Set(value As Integer)
                _TransOutDuration = value
                OnPropertyChanged("TransOutDuration")
            End Set
        End Property

        ' 終了時刻 (StartTime + Duration)
        Public Function GetEndTime() As Double
            ' Adds the inherited StartTime and Duration, so a start of 30 with a duration of 45
            ' gives 75.
            Return StartTime + Duration
        End Function

    End Class

End Namespace
