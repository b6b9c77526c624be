' Lays out a TextObject's characters into lines, measures glyphs with WPF FormattedText, and
' writes page-space positions, colors, font names and a base-box rectangle into export fields.
' Render drives it: CalculateLineInfos places characters within lines, UpdateGeometryCache builds
' or reuses per-character outlines, and Render then makes positions text-absolute, unions the
' glyph bounds, grows them for decorations and base shape, and aligns them on the canvas. Layout
' is cached on the TextObject until NeedsLayout is set again. The glyph cache and pixels-per-DIP
' belong to the renderer and are shared by every object it handles. DrawTelopBase fills and frames
' the base shapes.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

Namespace IxtaFen
''' <summary>
''' One instance keeps its glyph cache across calls, so reusing the same renderer for many text
''' objects reuses their measured outlines.
''' </summary>
Public Class TextRenderer
    ''' <summary>
    ''' One laid-out line. Width is the pen position after its last character, kerning included.
    ''' MaxAscent and MaxDescent are the largest above-baseline and below-baseline heights among its
    ''' characters, and stay 0 for an empty line.
    ''' </summary>
    Private Class LineInfo
        Public Property Characters As New List(Of CharacterInfo)
        Public Property Width As Double
        Public Property MaxAscent As Double
        Public Property MaxDescent As Double
    End Class

    ''' <summary>
    ''' Keyed by the CharacterInfo itself, so lookups follow that type's equality. Entries are never
    ''' removed here. An entry is rebuilt only when its character, resolved family name, size or
    ''' skew no longer match.
    ''' </summary>
    Private ReadOnly _geometryCache As New Dictionary(Of CharacterInfo, GeometryCacheEntry)()
    ''' <summary>
    ''' Passed as the pixelsPerDip argument to every FormattedText that measures or builds a glyph.
    ''' </summary>
    Private _pixelsPerDip As Double = 1.0

    ''' <summary>
    ''' Glyph outline with its baseline at y = 0, plus the inputs it was built from, so
    ''' UpdateGeometryCache can detect when it is stale.
    ''' </summary>
    Private Structure GeometryCacheEntry
        Public Geometry As Geometry
        ''' <summary>
        ''' Bounds relative to the character's own baseline origin, taken after skew is applied.
        ''' Render offsets a copy of them by the character's absolute position.
        ''' </summary>
        Public BaseBounds As Rect
        Public Character As Char
        Public FontFamilyName As String
        Public FontSize As Double
        Public SkewAngle As Double
        Public RotationAngle As Double
    End Structure

    Private _timelineControl As TimelineControl

    Public Sub SetTimelineControl(tc As TimelineControl)
        _timelineControl = tc
    End Sub

    ''' <summary>
    ''' The value is stored unchanged and used for later measurements. Layouts already cached on a
    ''' TextObject keep their old metrics until its NeedsLayout is set.
    ''' </summary>
    Public Sub SetDpi(dpi As Double)
        _pixelsPerDip = dpi
    End Sub


    ''' <summary>
    ''' When styleSource is given, decorations, base settings, alignment and
    ''' IsLayoutIncludingDecoration come from it, while text, layout, AdjustPosition and the pivot
    ''' come from textObject. The results are side effects: positions and export fields on each
    ''' CharacterInfo, the layout cache on textObject, and the base export rectangle on the style
    ''' object's BaseSettings.
    ''' </summary>
    Public Sub Render(
        textObject As TextObject,
        canvasWidth As Double,
        canvasHeight As Double,
        Optional styleSource As TextObject = Nothing)

        Dim targetForStyle = If(styleSource, textObject)

        Dim lineInfos As New List(Of LineInfo)
        Dim textBounds As Rect
        Dim totalDecorationOffsets As List(Of Double)
        Dim totalOutlineSize As Double
        Dim finalBounds As Rect

        ' A full layout starts from CalculateLineInfos, which reassigns every Position, so the
        ' absolute positions written below never accumulate across layouts.
        If textObject.NeedsLayout Then
            ' レイアウト計算が必要な場合
            CalculateLineInfos(lineInfos, textObject)

            ' 配置用の横幅計算（全体の横幅）
            Dim layoutTotalWidth As Double = 0
            If lineInfos.Any() Then layoutTotalWidth = lineInfos.Max(Function(l) l.Width)

            ' 描画用ジオメトリと境界ボックス(Bounds)の作成
            UpdateGeometryCache(lineInfos)

            ' 各文字の絶対座標を計算し、textBounds（描画上の全体ボックス）を算出
            textBounds = Rect.Empty
            ' Top of the current line in text-local coordinates. The first line's top is 0.
            Dim currentY As Double = 0

            For Each lineInfo As LineInfo In lineInfos
                Dim x As Double = CalculateLineX(lineInfo, textObject, layoutTotalWidth)
                Dim y As Double

                ' Vertical text is referenced to the middle of the line box, horizontal text to
                ' its baseline. For MaxAscent 30 and MaxDescent 10, horizontal y = 30 and vertical
                ' y = 20.
                If textObject.IsVertical Then
                    y = currentY + (lineInfo.MaxAscent + lineInfo.MaxDescent) / 2
                Else
                    y = currentY + lineInfo.MaxAscent
                End If

                ' Before this loop Position holds line-relative values from CalculateLineInfos.
                ' Afterwards it holds text-absolute values, which the export loop and the cache
                ' both rely on.
                For Each ci As CharacterInfo In lineInfo.Characters
                    Dim absX As Double = x + ci.Position.X
                    Dim absY As Double = y + ci.Position.Y

                    ' CharacterInfo.Position を絶対座標で上書きします
                    ci.Position = New Point(absX, absY)

                    ' 半角スペース以外はBoundsを計算してユニオンする
                    If Not Char.IsWhiteSpace(ci.Character) AndAlso _geometryCache.ContainsKey(ci) Then
                        ' Rect and the cache entry are structures, so Offset moves only this local
                        ' copy and the cached BaseBounds stay baseline-relative.
                        Dim localBounds As Rect = _geometryCache(ci).BaseBounds
                        localBounds.Offset(absX, absY)
                        ' Unioning with the initial Rect.Empty yields the other rect, so the first
                        ' glyph sets the bounds. If every character is whitespace, textBounds
                        ' stays empty.
                        textBounds.Union(localBounds)
                    End If
                Next

                ' For MaxAscent 30, MaxDescent 10 and LineSpacing 5, the next line starts 45
                ' lower.
                currentY += lineInfo.MaxAscent + lineInfo.MaxDescent + textObject.LineSpacing
            Next

            ' キャッシュに結果を保存
            textObject.CachedLineInfos = lineInfos
            ' Only the bare glyph bounds are cached. Decoration and base growth are recomputed on
            ' every call, so style changes need no new layout.
            textObject.CachedActualBounds = textBounds

            ' From here on, positions and bounds are reused. Any change to text, fonts, sizes or
            ' kerning must set NeedsLayout again to take effect.
            textObject.NeedsLayout = False
        Else
            ' レイアウト計算が不要な場合、キャッシュから取得
            lineInfos = textObject.CachedLineInfos
            textBounds = textObject.CachedActualBounds

            ' キャッシュがなければ再計算
            If lineInfos Is Nothing Then
                ' Without cached lines the layout is rebuilt, and the recursive call renders with
                ' the same style source.
                textObject.NeedsLayout = True
                Render(textObject, canvasWidth, canvasHeight, styleSource)
                Return
            End If

        End If
        ' Decoration sizes are summed in order, and the first layer of type None ends the list.
        ' Sizes 4, 6, None, 8 give offsets [4, 10] and a total of 10.
        totalDecorationOffsets = New List(Of Double)()
        totalOutlineSize = 0
        For i As Integer = 0 To targetForStyle.Decorations.Count - 1
            Dim currentDecoration As DecorationLayer = targetForStyle.Decorations(i)

            If currentDecoration.Type = DecorationType.None Then
                Exit For
            End If

            totalOutlineSize += currentDecoration.Size

            totalDecorationOffsets.Add(totalOutlineSize)
        Next

        ' 0 when there are no layers or the first one is None.
        Dim maxOutlineSize As Double = If(totalDecorationOffsets.Count > 0, totalDecorationOffsets.Last(), 0)
        finalBounds = textBounds
        ' 空・空白だけのテキストでは textBounds は Rect.Empty のままで、Inflate も下の New Rect も例外になる
        If Not finalBounds.IsEmpty Then finalBounds.Inflate(maxOutlineSize, maxOutlineSize)

        ' テロップの当てはめ基準の矩形（文字と装飾のみ）
        Dim outlineBounds As Rect = finalBounds

        ' The base only grows the bounds when there is visible text to surround.
        If targetForStyle.BaseSettings.IsVisible AndAlso Not finalBounds.IsEmpty Then
            Dim bs = targetForStyle.BaseSettings
            Dim borderThickness As Double = bs.BorderThickness

            ' Padding grows each side separately. finalBounds (10, 20, 100, 40) with padding 5 on
            ' all sides gives (5, 15, 110, 50).
            Dim bgBounds As New Rect(finalBounds.Left - bs.PaddingLeft, finalBounds.Top - bs.PaddingTop, finalBounds.Width + bs.PaddingLeft + bs.PaddingRight, finalBounds.Height + bs.PaddingTop + bs.PaddingBottom)
            Select Case bs.Shape
                ' Rectangle-type bases carry the border on all four sides.
                Case AppClipboard.TelopBaseShape.Rectangle, AppClipboard.TelopBaseShape.RoundedRectangle
                    bgBounds.Inflate(borderThickness, borderThickness)
                ' Only top and bottom bars exist, so only the height grows, by the border on each
                ' side.
                Case AppClipboard.TelopBaseShape.TopBottomBorder
                    bgBounds = New Rect(bgBounds.Left, bgBounds.Top - borderThickness, bgBounds.Width, bgBounds.Height + borderThickness * 2)
                ' The slant is taken as an absolute value, so either lean widens both sides.
                ' ShapeOption -8 with border 2 adds 20 to the width.
                Case AppClipboard.TelopBaseShape.Parallelogram
                    Dim bg1offsetL = Math.Abs(bs.ShapeOption)
                    bgBounds = New Rect(bgBounds.Left - bg1offsetL - borderThickness, bgBounds.Top - borderThickness, bgBounds.Width + (bg1offsetL + borderThickness) * 2, bgBounds.Height + borderThickness * 2)
                ' Each side gains the fixed bar offset, the slant and the border. The height is
                ' unchanged.
                Case AppClipboard.TelopBaseShape.SideBorderParallelogram
                    ' This must stay equal to sideBaseSize in DrawTelopBase, or the bounds will
                    ' not cover the drawn side bars.
                    Dim sideBaseSize = 15.0  '左右の太さのオフセット
                    Dim sideBaseL = Math.Abs(bs.ShapeOption)

                    bgBounds = New Rect(bgBounds.Left - sideBaseSize - sideBaseL - borderThickness, bgBounds.Top, bgBounds.Width + (sideBaseSize + sideBaseL + borderThickness) * 2, bgBounds.Height)
            End Select

            finalBounds = bgBounds
        End If

        ' Chooses whether alignment fits the whole base box or only the glyphs and their
        ' decorations.
        Dim layoutBounds As Rect = If(targetForStyle.IsLayoutIncludingDecoration, finalBounds, outlineBounds)

        Dim layoutX As Double = 0
        Dim layoutY As Double = 0
        ' Shifts the chosen box so its edge or center meets the canvas edge or center. Canvas
        ' width 1920 with bounds Left 10 and Right 110 under Center gives 960 − 60 = 900. Any
        ' other value leaves the shift at 0.
        Select Case targetForStyle.HorizontalAlignment
            Case HorizontalAlignment.Left
                layoutX = -layoutBounds.Left
            Case HorizontalAlignment.Center
                layoutX = canvasWidth / 2 - (layoutBounds.Left + layoutBounds.Right) / 2
            Case HorizontalAlignment.Right
                layoutX = canvasWidth - layoutBounds.Right
        End Select

        ' Same rule vertically. Canvas height 1080 with bounds Top 20 and Bottom 80 under Center
        ' gives 540 − 50 = 490.
        Select Case targetForStyle.VerticalAlignment
            Case VerticalAlignment.Top
                layoutY = -layoutBounds.Top
            Case VerticalAlignment.Center
                layoutY = canvasHeight / 2 - (layoutBounds.Top + layoutBounds.Bottom) / 2
            Case VerticalAlignment.Bottom
                layoutY = canvasHeight - layoutBounds.Bottom
        End Select


        ' AdjustPosition is applied after alignment, so it moves the text relative to its aligned
        ' place.
        Dim pageX As Double = layoutX + textObject.AdjustPosition.X
        Dim pageY As Double = layoutY + textObject.AdjustPosition.Y


        ' 各文字のエクスポート用情報を書き出す
        For Each lineInfo As LineInfo In lineInfos
            For Each ci As CharacterInfo In lineInfo.Characters
                If Not Char.IsWhiteSpace(ci.Character) Then
                    If _geometryCache.ContainsKey(ci) Then
                        'ベースとなるtypefaceとフォント名の解決
                        Dim resolved As (Typeface As Typeface, Name As String) = GetResolvedTypeface(ci.FontFamily, FontWeights.Normal)
                        Dim geometryBase As Rect = _geometryCache(ci).BaseBounds
                        ' Page position = alignment shift + text-absolute position + the
                        ' character's own Offset.
                        ci.ExportAbsPosX = pageX + ci.Position.X + ci.Offset.X
                        ci.ExportAbsPosY = pageY + ci.Position.Y + ci.Offset.Y
                        ci.FontFamilyName = resolved.Name
                        ci.ExportAbsRotation = ci.RotationAngle
                        ci.ExportAbsScaleX = ci.Scale.X
                        ci.ExportAbsScaleY = ci.Scale.Y

                        ' The center is the middle of the skewed glyph bounds relative to the
                        ' character's baseline origin. No page offset is added.
                        ci.ExportAbsCenterX = geometryBase.X + geometryBase.Width / 2
                        ci.ExportAbsCenterY = geometryBase.Y + geometryBase.Height / 2

                        ' Other brush types leave the RGBA fields unchanged. Channels are scaled
                        ' to 0–1, so 255 gives 1.0 and 128 about 0.502.
                        If TypeOf ci.Brush Is SolidColorBrush Then
                            Dim brushColor = DirectCast(ci.Brush, SolidColorBrush).Color
                            ci.ExportAbsR = brushColor.R / 255.0F
                            ci.ExportAbsG = brushColor.G / 255.0F
                            ci.ExportAbsB = brushColor.B / 255.0F
                            ci.ExportAbsA = brushColor.A / 255.0F

                        End If
                    End If
                End If
            Next
        Next

        ' For empty or whitespace-only text, the pivot and base export values keep their previous
        ' contents.
        If Not textBounds.IsEmpty Then
            ' The pivot is the center of the bare glyph bounds in page space, ignoring decorations
            ' and base.
            textObject.ExportGlobalPivotX = pageX + textBounds.X + textBounds.Width / 2
            textObject.ExportGlobalPivotY = pageY + textBounds.Y + textBounds.Height / 2
            Dim bs = targetForStyle.BaseSettings
            ' The exported base box is the glyph bounds grown by the decoration total and the
            ' padding, without border or shape extents. With pageX 100, textBounds.X 50,
            ' decoration 10 and left padding 5, X = 100 + 40 − 5 = 135.
            bs.ExportBaseAbsX = pageX + (textBounds.X - maxOutlineSize) - bs.PaddingLeft
            bs.ExportBaseAbsY = pageY + (textBounds.Y - maxOutlineSize) - bs.PaddingTop
            bs.ExportBaseAbsW = textBounds.Width + maxOutlineSize * 2 + bs.PaddingLeft + bs.PaddingRight
            bs.ExportBaseAbsH = textBounds.Height + maxOutlineSize * 2 + bs.PaddingTop + bs.PaddingBottom
        End If

    End Sub


    ''' <summary>
    ''' Maps a family to an installed family name and returns a Typeface built from it, plus a
    ''' display name for export. Lookup tries an exact case-insensitive match first, then the first
    ''' installed name beginning with the target and a space, and otherwise keeps the given name.
    ''' </summary>
    Private Function GetResolvedTypeface(family As FontFamily, weight As FontWeight) As (Typeface As Typeface, Name As String)
        ' システムにインストールされている全フォント名を取得
        Static systemFontNames As List(Of String) = System.Windows.Media.Fonts.SystemFontFamilies.Select(Function(f) f.Source).ToList()

        Dim targetName As String = family.Source
        Dim foundName As String = Nothing
        ' 1. 完全一致を最優先
        foundName = systemFontNames.FirstOrDefault(Function(n) n.Equals(targetName, StringComparison.OrdinalIgnoreCase))

        ' 2. 部分一致（例：「〇〇 Regular」「〇〇 R」など）
        If foundName Is Nothing Then
            ' 前方一致で再検索
            foundName = systemFontNames.FirstOrDefault(Function(n) n.StartsWith(targetName & " ", StringComparison.OrdinalIgnoreCase))
        End If

        ' 見つかった方の名前に更新
        Dim finalFontName As String = If(foundName IsNot Nothing, foundName, targetName)

        ' 生成
        Dim tf As New Typeface(New FontFamily(finalFontName), FontStyles.Normal, weight, FontStretches.Normal)

        ' エクスポート用の日本語名（Win32FamilyName）を取得する
        Dim exportName As String = finalFontName ' デフォルトは今の名前
        ' Any failure leaves exportName as the resolved family name. The Win32 name is preferred
        ' in Japanese, then US English, then the first name in enumeration order.
        Try
            Dim g As GlyphTypeface = Nothing
            ' GetGlyphTypeface()は環境依存が強いため、Try-Catchで囲む
            If tf.TryGetGlyphTypeface(g) Then
                ' g.Win32FamilyNames は Dictionary(Of CultureInfo, String)
                ' キーにCultureInfoがあるので、それを直接使うのが安全です。
                Dim jp = CultureInfo.GetCultureInfo("ja-jp")
                Dim en = CultureInfo.GetCultureInfo("en-us")
                If g.Win32FamilyNames.ContainsKey(jp) Then
                    exportName = g.Win32FamilyNames(jp)
                ElseIf g.Win32FamilyNames.ContainsKey(en) Then
                    exportName = g.Win32FamilyNames(en)
                ElseIf g.Win32FamilyNames.Count > 0 Then
                    ' 優先言語がない場合は、辞書の最初の値を採用
                    exportName = g.Win32FamilyNames.Values(0)
                End If

            End If
        Catch
            ' 取得失敗時は生成時と同じ名前を使用
        End Try

        Return (tf, exportName)
    End Function
    ''' <summary>
    ''' Offset of a line inside the widest line. Left and any other alignment give 0, Right gives
    ''' the full difference and Center half of it.
    ''' </summary>
    Private Function CalculateLineX(line As LineInfo, obj As TextObject, totalWidth As Double) As Double
        Select Case obj.TextAlignment
            Case TextAlignment.Right
                Return totalWidth - line.Width
            Case TextAlignment.Center
                Return (totalWidth - line.Width) / 2
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Fills and frames a base around text bounds translated by pageX and pageY. The rectangle is
    ''' the bounds grown by outlineSize and then by padding, with width and height clamped at 0.
    ''' </summary>
    Private Sub DrawTelopBase(dc As DrawingContext, obj As TextObject, textBounds As Rect, pageX As Double, pageY As Double, outlineSize As Double)
        'ベースボックスとベース色指定
        Dim bs = obj.BaseSettings

        ' 3. 背景色矩形の描画
        ' 表示用ベース矩形、文字オフセット領域を考慮する。
        Dim textLeft As Double = pageX + textBounds.X - outlineSize
        Dim textTop As Double = pageY + textBounds.Y - outlineSize
        Dim textRight As Double = pageX + textBounds.Right + outlineSize
        Dim textBottom As Double = pageY + textBounds.Bottom + outlineSize


        Dim bgX As Double = textLeft - bs.PaddingLeft
        Dim bgY As Double = textTop - bs.PaddingTop
        Dim bgWidth As Double = Math.Max(0, textRight - textLeft + bs.PaddingLeft + bs.PaddingRight)
        Dim bgHeight As Double = Math.Max(0, textBottom - textTop + bs.PaddingTop + bs.PaddingBottom)

        Dim baseRect As New Rect(bgX, bgY, bgWidth, bgHeight)

        Dim bgBrush As Brush = Nothing
        ' FillOpacity acts as a transparency percentage. 25 gives opacity 0.75, and 100 or more
        ' draws no fill at all.
        If bs.FillOpacity < 100 Then
            bgBrush = New SolidColorBrush(bs.FillColor) With {.Opacity = (100 - bs.FillOpacity) / 100.0}
            ' Frozen brushes and geometries are immutable, so the recorded drawing does not track
            ' later changes to them.
            bgBrush.Freeze()
        End If

        Dim borderBrush As SolidColorBrush = Nothing
        If bs.BorderThickness > 0 Then
            borderBrush = New SolidColorBrush(bs.BorderColor)
            borderBrush.Freeze()
        End If

        '背景色の描画 (オフセットされたbaseRectを使用)
        If bgBrush IsNot Nothing Then
            Select Case bs.Shape
                Case AppClipboard.TelopBaseShape.Rectangle, AppClipboard.TelopBaseShape.TopBottomBorder
                    dc.DrawRectangle(bgBrush, Nothing, baseRect)
                ' The top edge extends right by ShapeOption and the bottom edge extends left by
                ' it, using its signed value. The side-bar shape shares this fill and adds its
                ' bars in the border pass.
                Case AppClipboard.TelopBaseShape.Parallelogram, AppClipboard.TelopBaseShape.SideBorderParallelogram
                    Dim bg1offsetL = bs.ShapeOption
                    Dim geometry As New StreamGeometry()
                    Using ctx As StreamGeometryContext = geometry.Open()
                        ctx.BeginFigure(New Point(baseRect.Left, baseRect.Top), True, True)
                        ctx.LineTo(New Point(baseRect.Right + bg1offsetL, baseRect.Top), True, False)
                        ctx.LineTo(New Point(baseRect.Right, baseRect.Bottom), True, False)
                        ctx.LineTo(New Point(baseRect.Left - bg1offsetL, baseRect.Bottom), True, False)
                    End Using
                    geometry.Freeze()
                    dc.DrawGeometry(bgBrush, Nothing, geometry)
                Case AppClipboard.TelopBaseShape.RoundedRectangle
                    dc.DrawRoundedRectangle(bgBrush, Nothing, baseRect, bs.ShapeOption, bs.ShapeOption)
            End Select
        End If

        '枠線の描画 (オフセットされたbaseRectを使用)
        If borderBrush IsNot Nothing Then
            Dim frameThickness As Double = bs.BorderThickness ' 枠の太さ

            Select Case bs.Shape
                ' The frame is the rectangle grown by the thickness minus the fill rectangle, so
                ' the border sits entirely outside the fill.
                Case AppClipboard.TelopBaseShape.Rectangle
                    ' 枠線を描画する際は baseRect にさらに枠の太さを乗せたものを使う
                    Dim borderRect = New RectangleGeometry(
                        New Rect(baseRect.Left - frameThickness, baseRect.Top - frameThickness,
                                 baseRect.Width + (frameThickness * 2), baseRect.Height + (frameThickness * 2)))
                    Dim innerRect = New RectangleGeometry(baseRect)
                    Dim frameGeo = Geometry.Combine(borderRect, innerRect, GeometryCombineMode.Exclude, Nothing)

                    dc.DrawGeometry(borderBrush, Nothing, frameGeo)

                Case AppClipboard.TelopBaseShape.RoundedRectangle
                    Dim radius As Double = bs.ShapeOption
                    ' An outer radius of radius + thickness keeps the ring's width constant around
                    ' the corners.
                    Dim borderRect = New RectangleGeometry(
                        New Rect(baseRect.Left - frameThickness, baseRect.Top - frameThickness,
                                 baseRect.Width + (frameThickness * 2), baseRect.Height + (frameThickness * 2)),
                        radius + frameThickness, radius + frameThickness)
                    Dim innerRect = New RectangleGeometry(baseRect, radius, radius)
                    Dim frameGeo = Geometry.Combine(borderRect, innerRect, GeometryCombineMode.Exclude, Nothing)
                    dc.DrawGeometry(borderBrush, Nothing, frameGeo)

                Case AppClipboard.TelopBaseShape.TopBottomBorder
                    ' Bars lie above and below the base at its exact width, with no side bars.
                    dc.DrawRectangle(borderBrush, Nothing, New Rect(baseRect.Left, baseRect.Top - frameThickness, baseRect.Width, frameThickness))
                    dc.DrawRectangle(borderBrush, Nothing, New Rect(baseRect.Left, baseRect.Bottom, baseRect.Width, frameThickness))

                Case AppClipboard.TelopBaseShape.Parallelogram
                    Dim bg1offsetL = bs.ShapeOption

                    ' 外側の平行四辺形のオフセットは高さの比率で拡大する
                    Dim extendScaleY As Double = If(baseRect.Height > 0, bg1offsetL * (baseRect.Height + frameThickness * 2) / baseRect.Height, bg1offsetL)

                    Dim borderRect As New StreamGeometry()
                    Using ctx As StreamGeometryContext = borderRect.Open()
                        ctx.BeginFigure(New Point(baseRect.Left - frameThickness, baseRect.Top - frameThickness), True, True)
                        ctx.LineTo(New Point(baseRect.Right + extendScaleY + frameThickness, baseRect.Top - frameThickness), True, False)
                        ctx.LineTo(New Point(baseRect.Right + frameThickness, baseRect.Bottom + frameThickness), True, False)
                        ctx.LineTo(New Point(baseRect.Left - extendScaleY - frameThickness, baseRect.Bottom + frameThickness), True, False)
                    End Using
                    borderRect.Freeze()

                    Dim innerRect As New StreamGeometry()
                    Using ctx As StreamGeometryContext = innerRect.Open()
                        ctx.BeginFigure(New Point(baseRect.Left, baseRect.Top), True, True)
                        ctx.LineTo(New Point(baseRect.Right + bg1offsetL, baseRect.Top), True, False)
                        ctx.LineTo(New Point(baseRect.Right, baseRect.Bottom), True, False)
                        ctx.LineTo(New Point(baseRect.Left - bg1offsetL, baseRect.Bottom), True, False)
                    End Using
                    innerRect.Freeze()

                    ' Subtracting the inner shape from the outer one leaves a slanted ring of the
                    ' border color.
                    dc.DrawGeometry(borderBrush, Nothing, Geometry.Combine(borderRect, innerRect, GeometryCombineMode.Exclude, Nothing))

                Case AppClipboard.TelopBaseShape.SideBorderParallelogram
                    Dim bg1offsetL = bs.ShapeOption
                    Dim sideBaseSize As Double = 15.0

                    ' Two separate closed figures form slanted bars, each frameThickness wide,
                    ' placed beyond each base edge and shifted by the slant. No top or bottom
                    ' border is drawn.
                    Dim borderGeo As New StreamGeometry()
                    Using ctx As StreamGeometryContext = borderGeo.Open()
                        ctx.BeginFigure(New Point(baseRect.Left - sideBaseSize - frameThickness, baseRect.Top), True, True)         '左上
                        ctx.LineTo(New Point(baseRect.Left - sideBaseSize, baseRect.Top), True, False)
                        ctx.LineTo(New Point(baseRect.Left - sideBaseSize - bg1offsetL, baseRect.Bottom), True, False)
                        ctx.LineTo(New Point(baseRect.Left - sideBaseSize - bg1offsetL - frameThickness, baseRect.Bottom), True, False)

                        ctx.BeginFigure(New Point(baseRect.Right + sideBaseSize + bg1offsetL, baseRect.Top), True, True)
                        ctx.LineTo(New Point(baseRect.Right + sideBaseSize + bg1offsetL + frameThickness, baseRect.Top), True, False)
                        ctx.LineTo(New Point(baseRect.Right + sideBaseSize + frameThickness, baseRect.Bottom), True, False)
                        ctx.LineTo(New Point(baseRect.Right + sideBaseSize, baseRect.Bottom), True, False)
                    End Using
                    borderGeo.Freeze()
                    dc.DrawGeometry(borderBrush, Nothing, borderGeo)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Builds a baseline-origin outline for each non-whitespace character, reusing the entry when
    ''' its inputs still match. The font is resolved on every pass because its name is part of that
    ''' check.
    ''' </summary>
    Private Sub UpdateGeometryCache(lineInfos As List(Of LineInfo))
        For Each lineInfo As LineInfo In lineInfos
            For Each ci As CharacterInfo In lineInfo.Characters
                If Not Char.IsWhiteSpace(ci.Character) Then
                    Dim resolved = GetResolvedTypeface(ci.FontFamily, FontWeights.Normal)
                    Dim familyName As String = resolved.Name
                    Dim cached As New GeometryCacheEntry()
                    If Not _geometryCache.TryGetValue(ci, cached) OrElse
                       cached.Character <> ci.Character OrElse
                       cached.FontFamilyName <> familyName OrElse
                       cached.FontSize <> ci.FontSize OrElse
                       cached.SkewAngle <> ci.SkewAngle Then

                        Dim formattedText As New FormattedText(
                            ci.Character.ToString(),
                            CultureInfo.CurrentCulture,
                            FlowDirection.LeftToRight,
                            resolved.Typeface,
                            ci.FontSize,
                            Brushes.Black,
                            _pixelsPerDip)

                        ' Placing the origin at −Baseline puts the baseline at y = 0, so bounds
                        ' above the baseline are negative and line up with the baseline-based y
                        ' that Render adds.
                        Dim geo As Geometry = formattedText.BuildGeometry(New Point(0, -formattedText.Baseline))

                        Dim baseBounds As Rect
                        ' Only the bounds are measured on a skewed clone, and the stored outline
                        ' stays unskewed. Points on the baseline stay put, and points above it
                        ' shift right for positive angles: at 10°, a point 30 above the baseline
                        ' moves about 5.3.
                        If ci.SkewAngle <> 0 Then
                            Dim clone = geo.Clone()
                            Dim centerX As Double = geo.Bounds.X + geo.Bounds.Width / 2
                            clone.Transform = New SkewTransform(-ci.SkewAngle, 0, centerX, 0)
                            baseBounds = clone.Bounds
                        Else
                            baseBounds = geo.Bounds
                        End If
                        ' Freezing happens after the clone is transformed, and the stored outline
                        ' is immutable from here on.
                        geo.Freeze()

                        _geometryCache(ci) = New GeometryCacheEntry() With {.Geometry = geo, .BaseBounds = baseBounds, .Character = ci.Character, .FontFamilyName = familyName, .FontSize = ci.FontSize, .SkewAngle = ci.SkewAngle, .RotationAngle = ci.RotationAngle}
                    End If
                End If
            Next
        Next


    End Sub


    ''' <summary>
    ''' Splits Characters into lines on CR, LF or a CR LF pair and gives each character a
    ''' line-relative position. Null or empty Text yields no lines, so Render's bounds stay empty.
    ''' </summary>
    Private Sub CalculateLineInfos(lineInfos As List(Of LineInfo), textObject As TextObject)
        lineInfos.Clear()
        If String.IsNullOrEmpty(textObject.Text) Then
            Return
        End If
        Dim currentX As Double = 0
        Dim currentLine As New LineInfo()
        ' The first line exists before any character is read, so text starting with a break has an
        ' empty first line with zero width and metrics. "A" CR LF "B" gives two lines, and a lone
        ' LF gives two empty lines.
        lineInfos.Add(currentLine)

        For i As Integer = 0 To textObject.Characters.Count - 1
            Dim ci As CharacterInfo = textObject.Characters(i)

            If ci.Character = vbCr OrElse ci.Character = vbLf Then
                ' A CR LF pair counts as one break because the LF is skipped. A lone CR or LF each
                ' start a new line.
                If ci.Character = vbCr AndAlso i + 1 < textObject.Characters.Count AndAlso textObject.Characters(i + 1).Character = vbLf Then
                    i += 1
                End If
                currentX = 0
                currentLine = New LineInfo()
                lineInfos.Add(currentLine)
                Continue For
            End If
            Dim resolved = GetResolvedTypeface(ci.FontFamily, FontWeights.Normal)
            Dim formattedText As New FormattedText(ci.Character.ToString(), CultureInfo.CurrentCulture, FlowDirection.LeftToRight, resolved.Typeface, ci.FontSize, Brushes.Black, _pixelsPerDip)
            If textObject.IsVertical Then
                ' For vertical text, Y is offset by the difference between the glyph's height
                ' midpoint and its baseline. Baseline 24 and height 32 give Y = −8.
                ci.Position = New Point(currentX, -(formattedText.Baseline - formattedText.Height / 2))
            Else
                ci.Position = New Point(currentX, 0)
            End If

            currentLine.Characters.Add(ci)
            ' Line metrics take the largest glyph. Glyphs with baselines 20 and 40 give MaxAscent
            ' 40.
            currentLine.MaxAscent = Math.Max(currentLine.MaxAscent, formattedText.Baseline)
            currentLine.MaxDescent = Math.Max(currentLine.MaxDescent, formattedText.Height - formattedText.Baseline)
            ' The advance includes trailing whitespace, so spaces take up width. Both kernings are
            ' added after every character, the last one included, so Width carries them too. Width
            ' 20 with global 2 and character −1 advances 21.
            currentX += formattedText.WidthIncludingTrailingWhitespace + textObject.GlobalKerning + ci.Kerning
            currentLine.Width = currentX
        Next

    End Sub

    Private Function IsNoRotateChar(c As Char) As Boolean
        Return "ー―…（）［］｛｝〈〉《》「」『』".Contains(c)
    End Function

    Private Function IsSmallOrPunc(c As Char) As Boolean
        Return "、。ぁぃぅぇぉっゃゅょゎァィゥェォッャュョヮ".Contains(c)
    End Function

End Class


End Namespace
