' Defines a shape's editable properties and turns them into WPF geometry and a drawn visual.
' ShapeObject holds the type, size, colours and three shape-dependent option values, and Clone
' copies each property into a new instance. ShapeRenderer.Render picks a geometry builder by
' ShapeType, builds the outline centred on the origin, derives a border band outside it, and draws
' border then fill into a DrawingVisual. CreateGeometry runs the same selection around
' CenterPosition instead of the origin. The speech bubble builder depends on
' GetRoundedRectSurfacePoint to find where its tail meets the body.
Imports System.Windows
Imports System.Windows.Media

Namespace IxtaFen

    ''' <summary>
    ''' シェイプオブジェクトのデータクラス
    ''' </summary>
    Public Class ShapeObject
        ' 基本プロパティ
        Public Property ShapeType As ShapeType = ShapeType.Rectangle
        ''' <summary>
        ''' Position defaults to (960, 540) and CenterPosition to (910, 490), which is 960 − 100/2
        ''' and 540 − 100/2 with the default 100×100 size; Render reads neither.
        ''' </summary>
        Public Property Position As Point = New Point(960, 540)
        Public Property Rotation As Double = 0.0
        Public Property Scale As Double = 1.0
        Public Property Opacity As Double = 1.0

        ' クロップ (%)
        Public Property CropLeft As Double = 0.0
        Public Property CropTop As Double = 0.0
        Public Property CropRight As Double = 0.0
        Public Property CropBottom As Double = 0.0

        ' 色設定
        Public Property FillColor As Color = Colors.White
        ''' <summary>
        ''' Render treats this as a transparency percentage: brush opacity is (100 − FillOpacity) /
        ''' 100, so the default 0 gives a fully opaque fill, 25 gives 0.75, and 100 or more draws no
        ''' fill at all.
        ''' </summary>
        Public Property FillOpacity As Double = 0.0
        Public Property BorderColor As Color = Colors.Black
        ''' <summary>
        ''' Zero or below means Render builds no border geometry or brush; a positive value is the
        ''' width of the visible band outside the shape.
        ''' </summary>
        Public Property BorderThickness As Double = 0.0
        ''' <summary>
        ''' Passed to the widening pen, so it shapes the outer corners of the border band; miter
        ''' corners are limited by MiterLimit, which is set to Penetration (10).
        ''' </summary>
        Public Property LineJoin As PenLineJoin = PenLineJoin.Miter
        ' 個別パラメータ (形状依存)
        Public Property OptionValue1 As Double = 0.0 ' 角丸、鋭さ、頂点数、輪厚み、クロス太さ、吹き出し尻尾位置
        ''' <summary>
        ''' As the renderer reads them: Rectangle uses OptionValue1 as corner radius; Arrow uses 1
        ''' as head length and 2 as shaft height; Star uses 1 as point count and 2 as a 0–100
        ''' inner-radius slider; Ring and Cross use 1 as thickness; SpeechBubble uses 1 as tail
        ''' angle and 2 as tail bend, both in degrees.
        ''' </summary>
        Public Property OptionValue2 As Double = 0.0 ' 矢印太さ、内径率、尻尾整列(吹き出し)
        Public Property OptionValue3 As Double = 0.0 ' 予備

        ' 実体の中心座標
        Public Property CenterPosition As Point = New Point(910, 490)

        ' サイズ同期
        Public Property Width As Double = 100.0
        Public Property Height As Double = 100.0

        Public Property IsSizeSynced As Boolean = False

        ''' <summary>
        ''' Point and Color are structures, so each assignment copies the value and the clone shares
        ''' no mutable state with the source.
        ''' </summary>
        Public Function Clone() As ShapeObject
            Return New ShapeObject With {
                .ShapeType = Me.ShapeType,
                .Position = Me.Position,
                .Rotation = Me.Rotation,
                .Scale = Me.Scale,
                .Opacity = Me.Opacity,
                .CropLeft = Me.CropLeft,
                .CropTop = Me.CropTop,
                .CropRight = Me.CropRight,
                .CropBottom = Me.CropBottom,
                .FillColor = Me.FillColor,
                .FillOpacity = Me.FillOpacity,
                .BorderColor = Me.BorderColor,
                .BorderThickness = Me.BorderThickness,
                .LineJoin = Me.LineJoin,
                .OptionValue1 = Me.OptionValue1,
                .OptionValue2 = Me.OptionValue2,
                .OptionValue3 = Me.OptionValue3,
                .CenterPosition = Me.CenterPosition,
                .IsSizeSynced = Me.IsSizeSynced,
                .Width = Me.Width,
                .Height = Me.Height
            }
        End Function
    End Class

    ''' <summary>
    ''' シェイプ描画ヘルパー
    ''' </summary>
    Public Class ShapeRenderer
        ''' <summary>
        ''' Tail base width for speech bubbles: the two base points sit half of this (20) on either
        ''' side of the surface point.
        ''' </summary>
        Private Const TailWidthBase As Double = 40.0
        ''' <summary>
        ''' Tail length along the bent direction, before the cosine correction.
        ''' </summary>
        Private Const TailLengthBase As Double = 50.0
        ''' <summary>
        ''' Depth by which the tail base is pushed inside the bubble, so the union shows no seam at
        ''' the edge; also reused as the border pen's MiterLimit.
        ''' </summary>
        Private Const Penetration As Double = 10.0
        Public Sub New()

        End Sub

        ''' <summary>
        ''' 静的描画（エクスポート用または静止画描画）
        ''' </summary>
        Public Function Render(shape As ShapeObject) As Visual
            ' Geometry is built around (0,0), so the returned visual is centred on the origin and
            ' carries no position, rotation or scale of its own.
            Dim drawingVisual As New DrawingVisual()
            Using dc As DrawingContext = drawingVisual.RenderOpen()
                Dim bt As Double = shape.BorderThickness
                ' 原点を中心に描画する
                Dim cx As Double = 0.0
                Dim cy As Double = 0.0
                Dim w As Double = shape.Width
                Dim h As Double = shape.Height
                Dim rx As Double = w / 2
                Dim ry As Double = h / 2
                Dim body As Geometry = Nothing

                Select Case shape.ShapeType
                    Case ShapeType.Rectangle
                        ' 左上座標を求める (中心 - 幅/2)
                        Dim rectGrid As New Rect(cx - rx, cy - ry, w, h)
                        ' A positive OptionValue1 rounds both corner radii equally; zero or a
                        ' negative value gives square corners.
                        Dim r As Double = shape.OptionValue1
                        If r > 0 Then
                            body = New RectangleGeometry(rectGrid, r, r)
                        Else
                            body = New RectangleGeometry(rectGrid)
                        End If

                    Case ShapeType.Ellipse
                        body = New EllipseGeometry(New Point(cx, cy), rx, ry)

                    Case ShapeType.Triangle
                        body = CreatePolygonGeometry(cx, cy, rx, ry, 3, 0)

                    Case ShapeType.Arrow
                        body = CreateArrowGeometry(cx, cy, w, h, shape.OptionValue1, shape.OptionValue2)

                    Case ShapeType.Star
                        ' 頂点数最小3
                        Dim points As Integer = Math.Max(3, CInt(shape.OptionValue1))
                        ' 内径率 0.1 ~ 0.9 (OptionValue2: 0 ~ 100)
                        Dim innerRate As Double = 0.1 + (CDbl(shape.OptionValue2) / 100.0) * 0.8
                        ' Point count is OptionValue1 rounded by CInt and raised to at least 3.
                        ' OptionValue2 of 0 maps to an inner radius of 0.1 of the outer, 50 to
                        ' 0.5, and 100 to 0.9; values outside 0–100 are not clamped, so 150 gives
                        ' 1.3.
                        body = CreateStarGeometry(cx, cy, rx, ry, points, innerRate)

                    Case ShapeType.Ring
                        ' 外円から内円をくり抜く
                        Dim thicknessY As Double = shape.OptionValue1
                        ' Inner radii are the outer ones minus OptionValue1, floored at 0. With rx
                        ' 50, ry 30 and thickness 10 the hole has radii 40 and 20; a thickness at
                        ' least as large as a radius collapses the hole on that axis.
                        body = Geometry.Combine(New EllipseGeometry(New Point(cx, cy), rx, ry), New EllipseGeometry(New Point(cx, cy), Math.Max(0, rx - thicknessY), Math.Max(0, ry - thicknessY)), GeometryCombineMode.Exclude, Nothing)

                    Case ShapeType.Cross
                        body = CreateCrossGeometry(cx, cy, w, h, shape.OptionValue1)

                    Case ShapeType.SpeechBubble
                        ' 吹き出し
                        Dim radius As Double = Math.Min(w, h) * 0.1
                        ' Corner radius is 10% of the shorter side, e.g. 20 for a 300×200 bubble.
                        body = CreateSpeechBubbleGeometry(cx, cy, w, h, radius, shape.OptionValue1, shape.OptionValue2)
                End Select

                ' Returning here still closes the drawing context through Using, so an unmatched
                ' ShapeType yields an empty but valid visual.
                If body Is Nothing Then Return drawingVisual

                ' 枠線 (ドーナツ形状)
                Dim borderGeo As Geometry = Nothing
                If bt > 0 Then
                    ' Only the pen's width, join and miter limit matter, because the pen is used
                    ' solely to widen the outline; its black brush is never drawn.
                    Dim strokePen = New System.Windows.Media.Pen(System.Windows.Media.Brushes.Black, bt * 2) With {.LineJoin = shape.LineJoin, .MiterLimit = Penetration}
                    ' Widening by bt*2 spreads bt on each side of the outline, and excluding the
                    ' body removes the inner half. That leaves a band of width bt wholly outside
                    ' the fill, so a 100×100 rectangle with bt 5 gets a border reaching 110×110.
                    borderGeo = Geometry.Combine(body.GetWidenedPathGeometry(strokePen), body, GeometryCombineMode.Exclude, Nothing)
                End If

                Dim fillb As SolidColorBrush = Nothing
                If shape.FillOpacity < 100 Then
                    fillb = New SolidColorBrush(shape.FillColor) With {.Opacity = (100 - shape.FillOpacity) / 100.0}
                    fillb.Freeze()
                End If

                Dim bdb As SolidColorBrush = Nothing
                If bt > 0 Then
                    bdb = New SolidColorBrush(shape.BorderColor)
                    bdb.Freeze()
                End If

                ' The border is drawn first and the fill after it, and since the band lies outside
                ' the body they do not overlap. Brushes and geometry are frozen before drawing,
                ' which makes them unmodifiable from then on.
                If borderGeo IsNot Nothing AndAlso bdb IsNot Nothing Then
                    borderGeo.Freeze()
                    dc.DrawGeometry(bdb, Nothing, borderGeo)
                End If
                If fillb IsNot Nothing Then
                    body.Freeze()
                    dc.DrawGeometry(fillb, Nothing, body)
                End If
            End Using
            Return drawingVisual
        End Function

        ''' <summary>
        ''' Centerを基準にしたFillエリア（中身）のGeometryを作成
        ''' </summary>
        Private Function CreateGeometry(shape As ShapeObject) As Geometry
            ' Uses the same per-type selection as Render, but centres on CenterPosition and
            ' returns the bare fill outline with no border or brushes.
            Dim cx As Double = shape.CenterPosition.X
            Dim cy As Double = shape.CenterPosition.Y

            Dim w As Double = shape.Width
            Dim h As Double = shape.Height
            Dim rx As Double = w / 2
            Dim ry As Double = h / 2

            Select Case shape.ShapeType
                Case ShapeType.Rectangle
                    ' 左上座標を求める (中心 - 幅/2)
                    Dim rectGrid As New Rect(cx - rx, cy - ry, w, h)
                    Dim r As Double = shape.OptionValue1
                    If r > 0 Then Return New RectangleGeometry(rectGrid, r, r)
                    Return New RectangleGeometry(rectGrid)

                Case ShapeType.Ellipse
                    Return New EllipseGeometry(New Point(cx, cy), rx, ry)

                Case ShapeType.Triangle
                    Return CreatePolygonGeometry(cx, cy, rx, ry, 3, 0)

                Case ShapeType.Arrow
                    Return CreateArrowGeometry(cx, cy, w, h, shape.OptionValue1, shape.OptionValue2)

                Case ShapeType.Star
                    ' 頂点数最小3
                    Dim points As Integer = Math.Max(3, CInt(shape.OptionValue1))
                    ' 内径率 0.1 ~ 0.9 (OptionValue2: 0 ~ 100)
                    Dim innerRate As Double = 0.1 + (CDbl(shape.OptionValue2) / 100.0) * 0.8
                    Return CreateStarGeometry(cx, cy, rx, ry, points, innerRate)

                Case ShapeType.Ring
                    ' 外円から内円をくり抜く
                    Dim thicknessY As Double = shape.OptionValue1
                    Dim outerCircle As Geometry = New EllipseGeometry(New Point(cx, cy), rx, ry)
                    Return Geometry.Combine(outerCircle, New EllipseGeometry(New Point(cx, cy), Math.Max(0, rx - thicknessY), Math.Max(0, ry - thicknessY)), GeometryCombineMode.Exclude, Nothing)

                Case ShapeType.Cross
                    Return CreateCrossGeometry(cx, cy, w, h, shape.OptionValue1)

                Case ShapeType.SpeechBubble
                    ' 吹き出し
                    Dim radius As Double = Math.Min(w, h) * 0.1
                    Return CreateSpeechBubbleGeometry(cx, cy, w, h, radius, shape.OptionValue1, shape.OptionValue2)
            End Select

            Return Nothing
        End Function

        Private Function CreatePolygonGeometry(cx As Double, cy As Double, rx As Double, ry As Double, vCount As Integer, startAngleDeg As Double) As StreamGeometry
            Dim geo As New StreamGeometry()
            Using ctx = geo.Open()
                ' Subtracting 90 degrees puts the first vertex straight above the centre, since
                ' sine is −1 and y points down. For the triangle's 3 vertices with rx = ry = 50
                ' this gives (0,−50), (43.3,25) and (−43.3,25) relative to the centre.
                Dim rad0 As Double = (startAngleDeg - 90) * Math.PI / 180.0
                Dim angStep As Double = 2 * Math.PI / vCount

                ' The figure is filled and closed, so the last vertex joins back to the first
                ' without an explicit segment.
                ctx.BeginFigure(New Point(cx + rx * Math.Cos(rad0), cy + ry * Math.Sin(rad0)), True, True)
                For i As Integer = 1 To vCount - 1
                    Dim angle As Double = rad0 + angStep * i
                    ctx.LineTo(New Point(cx + rx * Math.Cos(angle), cy + ry * Math.Sin(angle)), True, False)
                Next
            End Using
            Return geo
        End Function

        ''' <summary>
        ''' headSize is the distance from the tip back to the neck and stickThick is the full shaft
        ''' height; the head always spans the full height h.
        ''' </summary>
        Private Function CreateArrowGeometry(cx As Double, cy As Double, w As Double, h As Double, headSize As Double, stickThick As Double) As StreamGeometry
            ' 右向き矢印の作成
            ' 矢柄は上下対称に stickThick (縦幅)
            ' 矢じりは縦 = h/2
            Dim geo As New StreamGeometry()
            Dim halfH As Double = h / 2.0
            Dim vertStick As Double = stickThick / 2.0

            ' X座標範囲
            Dim xMin As Double = cx - w / 2.0
            Dim xMax As Double = cx + w / 2.0

            ' 矢じり開始位置 (先端から headSize 分)
            Dim xNeck As Double = xMax - headSize
            ' The clamp keeps the neck inside the box when headSize exceeds w; the shaft then
            ' vanishes and the head alone fills the width.
            If xNeck < xMin Then xNeck = xMin

            ' With w 200, h 100, headSize 60, stickThick 40 and a zero centre, the seven points
            ' are (−100,−20), (40,−20), (40,−50), (100,0), (40,50), (40,20) and (−100,20).
            Using ctx = geo.Open()
                ' 始点: 左上の矢柄付け根上部
                ctx.BeginFigure(New Point(xMin, cy - vertStick), True, True)

                ' 左の矢柄上部 -> 矢じりへの接点
                ctx.LineTo(New Point(xNeck, cy - vertStick), True, False)

                ' 矢じり上部 -> 先端上端 (h/2)
                ctx.LineTo(New Point(xNeck, cy - halfH), True, False)

                ' 先端
                ctx.LineTo(New Point(xMax, cy), True, False)

                ' 矢じり下部 <- 先端下端 (h/2)
                ctx.LineTo(New Point(xNeck, cy + halfH), True, False)

                ' 左の矢柄下部 <- 矢じり下部
                ctx.LineTo(New Point(xNeck, cy + vertStick), True, False)

                ' 始点へ
                ctx.LineTo(New Point(xMin, cy + vertStick), True, False)
            End Using

            Return geo
        End Function

        Private Function CreateStarGeometry(cx As Double, cy As Double, rx As Double, ry As Double, points As Integer, innerRate As Double) As StreamGeometry
            ' star
            Dim geo As New StreamGeometry()
            Using ctx = geo.Open()
                ' Outer and inner vertices alternate, so there are twice as many vertices as
                ' points, spaced π/points apart; 5 points gives 10 vertices 36 degrees apart.
                Dim vCount As Integer = points * 2
                Dim rad0 As Double = -Math.PI / 2.0
                Dim angStep As Double = Math.PI / points

                ctx.BeginFigure(New Point(cx + rx * Math.Cos(rad0), cy + ry * Math.Sin(rad0)), True, True)
                For i As Integer = 1 To vCount - 1
                    Dim angle As Double = rad0 + angStep * i
                    ' Even indices, including the starting vertex at the top, use the full radii;
                    ' odd indices are scaled by innerRate.
                    Dim currentRX As Double = If(i Mod 2 = 0, rx, rx * innerRate)
                    Dim currentRY As Double = If(i Mod 2 = 0, ry, ry * innerRate)
                    ctx.LineTo(New Point(cx + currentRX * Math.Cos(angle), cy + currentRY * Math.Sin(angle)), True, False)
                Next
            End Using
            Return geo
        End Function

        Private Function CreateCrossGeometry(cx As Double, cy As Double, w As Double, h As Double, thickness As Double) As Geometry
            ' 回転された2本の長方形を合成して十字にする
            Dim rot As Double = Math.Atan2(h, w) * 180 / Math.PI
            ' Each bar is as long as the box diagonal and is rotated by plus or minus the
            ' diagonal's angle, so the union forms an X running corner to corner. A 100×100 box
            ' gives ±45 degrees and bars 141.4 long.
            Dim lineLen As Double = Math.Sqrt(w * w + h * h)
            Dim yHalf As Double = thickness / 2.0

            Dim rectGeo As New Rect(cx - lineLen / 2, cy - yHalf, lineLen, thickness)

            ' 2本作り、回転させて結合する
            Dim rg1 As New RectangleGeometry(rectGeo)
            Dim rg2 As New RectangleGeometry(rectGeo)

            ' Rotating about (cx, cy) keeps both bars crossing at the shape centre; Combine
            ' applies each transform when building the union.
            rg1.Transform = New RotateTransform(rot, cx, cy)
            rg2.Transform = New RotateTransform(-rot, cx, cy)

            Return Geometry.Combine(rg1, rg2, GeometryCombineMode.Union, Nothing)
        End Function


        Private Function CreateSpeechBubbleGeometry(cx As Double, cy As Double, w As Double, h As Double, radius As Double, tailPosAngle As Double, tailBend As Double) As Geometry
            ' 2. 吹き出し本体（角丸長方形）
            Dim left As Double = cx - w / 2
            Dim top As Double = cy - h / 2
            Dim bodyRect As New Rect(left, top, w, h)
            Dim bodyGeo As New RectangleGeometry(bodyRect, radius, radius)

            ' 3. しっぽの生成
            ' 角度計算: -90度(上)を0度とするように補正
            Dim rad As Double = (tailPosAngle - 90) * Math.PI / 180
            ' Subtracting 90 makes tailPosAngle count from straight up. With y pointing down,
            ' increasing angles move clockwise, so 90 places the tail on the right edge and 180 on
            ' the bottom.
            Dim c As Point = GetRoundedRectSurfacePoint(cx, cy, w, h, radius, rad)

            ' 3-2. しっぽ法線（円カーブの逆方向）の計算
            ' 角丸部分(corner)では中心から点へ、直線部分では垂直方向
            Dim normal As Vector
            ' Tolerance that still counts a point within 0.1 beyond either end of a straight edge
            ' as lying on that edge.
            Dim closeDist As Double = 0.1
            Dim straightLeft As Double = cx - w / 2 + radius
            Dim straightRight As Double = cx + w / 2 - radius
            Dim straightTop As Double = cy - h / 2 + radius
            Dim straightBottom As Double = cy + h / 2 - radius

            ' Top/bottom is tested before left/right, so a point matching both ranges gets a
            ' vertical normal; this happens when the radius is zero and the point sits on a
            ' corner.
            If c.X >= straightLeft - closeDist AndAlso c.X <= straightRight + closeDist Then
                ' 上下の直線部
                If c.Y < cy Then normal = New Vector(0, -1) Else normal = New Vector(0, 1)
            ElseIf c.Y >= straightTop - closeDist AndAlso c.Y <= straightBottom + closeDist Then
                ' 左右の直線部
                If c.X < cx Then normal = New Vector(-1, 0) Else normal = New Vector(1, 0)
            Else
                ' 角丸部 (法線 = 点 - 中心角付近の中心座標)
                Dim cnX As Double = If(c.X < cx, straightLeft, straightRight)
                Dim cnY As Double = If(c.Y < cy, straightTop, straightBottom)
                Dim cornerCenter As New Point(cnX, cnY)
                ' On an arc the outward normal runs from the arc's centre to the point; Normalize
                ' makes it unit length, so the later offsets are in pixels.
                normal = c - cornerCenter
                normal.Normalize()
            End If

            ' 座標と方向の取得
            Dim tan As New Vector(-normal.Y, normal.X)
            ' The tangent is the normal turned a quarter turn, so the base points lie 20 on either
            ' side of c along the edge, and each is then moved 10 inward. At the top edge the
            ' normal is (0,−1), which gives base points (c.X ± 20, c.Y + 10).
            Dim basePtA As Point = c + tan * (TailWidthBase / 2)
            Dim basePtB As Point = c - tan * (TailWidthBase / 2)
            basePtA -= normal * Penetration
            basePtB -= normal * Penetration

            ' 3-3. しっぽの先端（角度補正付き）
            Dim bendRad As Double = tailBend * Math.PI / 180
            ' Rotates the normal by tailBend degrees. With y pointing down, a positive bend turns
            ' the tail clockwise: normal (0,−1) bent 90 degrees becomes (1,0).
            Dim ux As Double = normal.X * Math.Cos(bendRad) - normal.Y * Math.Sin(bendRad)
            Dim vy As Double = normal.X * Math.Sin(bendRad) + normal.Y * Math.Cos(bendRad)
            Dim bentNormal As New Vector(ux, vy)

            ' 角度が大きいと突出し、水平に近いと身長が小さくなるので、cos(角度)で割って補正
            Dim tailLenCorrection As Double = Math.Cos(bendRad)
            ' Dividing by the cosine keeps the tip's reach along the unbent normal at 50, so a
            ' bend of 60 gives a length of 100. The clamp caps the length at 500 near ±90 degrees,
            ' where the cosine approaches zero.
            If Math.Abs(tailLenCorrection) < 0.1 Then tailLenCorrection = 0.1
            Dim currentTailLen As Double = TailLengthBase / tailLenCorrection
            Dim tipPt As Point = c + bentNormal * currentTailLen

            ' 合成
            Dim tailGeo As New StreamGeometry()
            Using ctx = tailGeo.Open()
                ctx.BeginFigure(basePtA, True, True)
                ctx.LineTo(tipPt, True, False)
                ctx.LineTo(basePtB, True, False)
            End Using
            ' The tail triangle's base sits inside the body, so the union gives a single outline
            ' with the tail attached.
            Return Geometry.Combine(bodyGeo, tailGeo, GeometryCombineMode.Union, Nothing)
        End Function

        ''' <summary>
        ''' Finds where a ray from the centre at angle rad meets the rounded rectangle. It tries the
        ''' straight parts of the left/right sides first, then the top/bottom sides, and otherwise
        ''' falls back to a corner arc.
        ''' </summary>
        Private Function GetRoundedRectSurfacePoint(cx As Double, cy As Double, w As Double, h As Double, r As Double, rad As Double) As Point
            Dim cosA As Double = Math.Cos(rad)
            Dim sinA As Double = Math.Sin(rad)
            Dim hw As Double = w / 2 - r
            Dim hh As Double = h / 2 - r

            ' 直線部との交差を計算
            If Math.Abs(cosA) > 0.001 Then
                ' k is the ray's y offset where it reaches the side x = ±w/2, accepted only within
                ' the straight span ±hh. The 0.001 guards skip near-zero cosines and sines so the
                ' code never divides by almost nothing.
                Dim k As Double = (w / 2 * Math.Sign(cosA)) / cosA * sinA
                If Math.Abs(k) <= hh Then Return New Point(cx + (w / 2 * Math.Sign(cosA)), cy + k)
            End If
            If Math.Abs(sinA) > 0.001 Then
                ' With w 200, h 100, r 10 and tailPosAngle 0, the cosine check is skipped and k
                ' here is about 0, within hw 90, so the point is the top centre (cx, cy − 50).
                Dim k As Double = (h / 2 * Math.Sign(sinA)) / sinA * cosA
                If Math.Abs(k) <= hw Then Return New Point(cx + k, cy + (h / 2 * Math.Sign(sinA)))
            End If

            ' 角丸部との交差を計算
            Dim ox As Double = hw * If(cosA > 0, 1, -1)
            Dim oy As Double = hh * If(sinA > 0, 1, -1)
            Dim corner As New Point(cx + ox, cy + oy)
            ' For a corner hit, the point is the arc centre (±hw, ±hh) pushed r along the ray
            ' direction, which lies on that corner's arc.
            Return New Point(corner.X + r * cosA, corner.Y + r * sinA)
        End Function
    End Class

End Namespace
