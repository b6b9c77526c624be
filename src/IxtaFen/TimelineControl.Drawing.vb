Imports IxtaFen.IxtaFen
Imports NAudio.Wave
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports System.Xml.Serialization

Namespace IxtaFen
    Partial Public Class TimelineControl
        Inherits UserControl

#Region "Private Fields"

        '最終的に描画が確定した再生バーの時刻を保持する変数。


#End Region

        ''' <summary>
        ''' Computes a clip's box as a centre (cx, cy) and half extents (hw, hh) in the 1920x1080
        ''' preview space, before rotation. Text clips build it from the rendered text, decorations,
        ''' base shape and alignment. Tables build it from column and row sizes plus the title.
        ''' Shapes, images and videos build it from Position and size. A visual clip of any other
        ''' type leaves the ByRef outputs as the caller passed them. UpdateWakuOnly uses the result
        ''' both for the drawn frame and for the stored hit box.
        ''' </summary>
        Friend Sub GetClipMetrics(ByVal c As VisualClip, ByRef cx As Double, ByRef cy As Double, ByRef hw As Double, ByRef hh As Double, Optional targetSlot As Integer = -1)
            ' w and h hold the displayed size of an image or video so the crop step at the end can
            ' scale by it. For the other clip types they stay 0.
            Dim w As Double = 0.0
            Dim h As Double = 0.0
            If TypeOf c Is TextClip Then
                Dim tc As TextClip = CType(c, TextClip)
                Dim obj As TextObject
                ' targetSlot picks a stored slot (the frame drawing passes 0 and 299). Any other
                ' value, or a slot that is absent, falls back to the state interpolated at the
                ' playhead.
                If targetSlot >= 0 AndAlso tc.AllContents.ContainsKey(targetSlot) Then
                    obj = tc.AllContents(targetSlot)
                Else
                    ' Item1 of the returned tuple is the TextObject used for the rest of the
                    ' measurement; the other tuple items are not read here.
                    obj = tc.GetInterpolatedState(currentPlayheadTime).Item1
                End If
                ' Missing or empty text yields a zero box centred at 0,0.
                If obj Is Nothing OrElse String.IsNullOrEmpty(obj.Text) Then
                    cx = 0.0 : cy = 0.0 : hw = 0.0 : hh = 0.0
                    Return
                End If
                ' Render has to run first because it fills CachedActualBounds, which the next line
                ' reads. The 1920x1080 size is the same frame space the alignment below uses.
                Me._textRenderer.Render(obj, 1920.0, 1080.0, Nothing)
                ' The bounds are treated as local to the text's own origin. The alignment step
                ' below supplies the offset that places them in the frame.
                Dim textRect As Rect = obj.CachedActualBounds
                Dim totalDecorSize As Double = 0
                For Each deco As DecorationLayer In obj.Decorations
                    ' Layers are summed only up to the first one whose Type is 0; layers after it
                    ' do not enlarge the box. Example: sizes 4 and 6 before a Type 0 layer inflate
                    ' each side by 10, so the width grows by 20.
                    If deco.Type = 0 Then Exit For
                    totalDecorSize += deco.Size
                Next
                ' Rect is a structure, so this assignment copies it, and the Inflate on the next
                ' line leaves textRect as rendered.
                Dim textWithDeco As Rect = textRect
                textWithDeco.Inflate(totalDecorSize, totalDecorSize)
                ' inflatedRect starts as the decorated text box and is replaced by the base box
                ' only when the base is visible.
                Dim inflatedRect As Rect = textWithDeco
                Dim baseSettings As AppClipboard.TelopBaseSettings = obj.BaseSettings
                ' With the base hidden, its padding, border and shape settings have no effect on
                ' the size at all.
                If baseSettings.IsVisible Then
                    Dim borderThick As Double = baseSettings.BorderThickness
                    Dim shapeParam As Double = baseSettings.ShapeOption
                    ' Padding is applied per side to the decorated text box. Example: a 200x50 box
                    ' with padding 10 on every side becomes 220x70, starting 10 px further up and
                    ' left.
                    Dim baseRect As New Rect(textWithDeco.Left - baseSettings.PaddingLeft, textWithDeco.Top - baseSettings.PaddingTop, textWithDeco.Width + baseSettings.PaddingLeft + baseSettings.PaddingRight, textWithDeco.Height + baseSettings.PaddingTop + baseSettings.PaddingBottom)
                    Select Case baseSettings.Shape
                        ' Both rectangle shapes grow by the border on all four sides; the rounding
                        ' adds nothing to the box.
                        Case AppClipboard.TelopBaseShape.Rectangle, AppClipboard.TelopBaseShape.RoundedRectangle
                            baseRect.Inflate(borderThick, borderThick)
                        ' Only the top and bottom receive the border here, so the width stays the
                        ' padded width and the height grows by twice the border.
                        Case AppClipboard.TelopBaseShape.TopBottomBorder
                            baseRect = New Rect(baseRect.Left, baseRect.Top - borderThick, baseRect.Width, baseRect.Height + (borderThick * 2))
                        Case AppClipboard.TelopBaseShape.Parallelogram
                            ' Math.Abs makes a negative skew widen the box exactly as much as a
                            ' positive one of the same size.
                            Dim skewOffset As Double = Math.Abs(shapeParam)
                            ' The skew is added on both sides. Example: width 200, skew 10 and
                            ' border 2 give 200 + (12 * 2) = 224.
                            baseRect = New Rect(baseRect.Left - skewOffset - borderThick, baseRect.Top - borderThick, baseRect.Width + ((skewOffset + borderThick) * 2), baseRect.Height + (borderThick * 2))
                        Case AppClipboard.TelopBaseShape.SideBorderParallelogram
                            Dim fixedWidth As Double = 15.0
                            Dim skewOffset As Double = Math.Abs(shapeParam)
                            ' This adds a fixed 15 px side bar plus skew and border on each side.
                            ' Unlike the other shapes, the height is left unchanged.
                            baseRect = New Rect(baseRect.Left - fixedWidth - skewOffset - borderThick, baseRect.Top, baseRect.Width + ((fixedWidth + skewOffset + borderThick) * 2), baseRect.Height)
                    End Select
                    ' A Shape value not listed in the Select keeps the padded box with no border
                    ' added.
                    inflatedRect = baseRect
                End If
                ' contentArea is what gets aligned to the frame, and baseArea is what gets sized
                ' and centred. They differ only when the base is visible but
                ' IsLayoutIncludingDecoration is false; then the text box is aligned and the base
                ' extends past it.
                Dim contentArea As Rect = If(obj.IsLayoutIncludingDecoration AndAlso baseSettings.IsVisible, inflatedRect, textWithDeco)
                Dim baseArea As Rect = If(baseSettings.IsVisible, inflatedRect, textWithDeco)
                ' Half extents come from the base box whenever it is visible, so the frame
                ' encloses the base even when alignment was done on the text box alone.
                hw = baseArea.Width / 2.0
                hh = baseArea.Height / 2.0
                ' posX and posY stay 0 for alignment values other than the three handled, such as
                ' Stretch, so the box keeps its local position.
                Dim posX As Double = 0.0
                Select Case obj.HorizontalAlignment
                    ' Left alignment moves the content's left edge to x = 0. Example: content
                    ' starting at 30 gives posX = -30.
                    Case System.Windows.HorizontalAlignment.Left : posX = -contentArea.Left
                    ' Centre alignment moves the content's midpoint to the frame centre. Example:
                    ' content spanning 100..300 gives posX = 960 - 200 = 760.
                    Case System.Windows.HorizontalAlignment.Center : posX = (1920.0 / 2.0) - ((contentArea.Left + contentArea.Right) / 2.0)
                    ' Right alignment puts the content's right edge on 1920. Example: content
                    ' ending at 400 gives posX = 1520.
                    Case System.Windows.HorizontalAlignment.Right : posX = 1920.0 - contentArea.Right
                End Select
                Dim posY As Double = 0.0
                Select Case obj.VerticalAlignment
                    Case System.Windows.VerticalAlignment.Top : posY = -contentArea.Top
                    ' The vertical cases follow the same three rules against the 1080 height.
                    ' Example: content spanning 50..150 centred gives posY = 540 - 100 = 440.
                    Case System.Windows.VerticalAlignment.Center : posY = (1080.0 / 2.0) - ((contentArea.Top + contentArea.Bottom) / 2.0)
                    Case System.Windows.VerticalAlignment.Bottom : posY = 1080.0 - contentArea.Bottom
                End Select
                ' The centre is the base box's local centre moved by the alignment offset and by
                ' AdjustPosition. Example: posX 760, AdjustPosition.X 20 and a base spanning
                ' 90..310 give cx = 760 + 20 + 200 = 980.
                cx = posX + (obj.AdjustPosition.X) + ((baseArea.Left + baseArea.Right) / 2.0)
                cy = posY + (obj.AdjustPosition.Y) + ((baseArea.Top + baseArea.Bottom) / 2.0)
                ' Text clips return here, so the crop step at the end never applies to them.
                Return
            End If
            If TypeOf c Is ShapeClip Then
                Dim sc As ShapeClip = CType(c, ShapeClip)
                Dim borderRadius As Double = sc.Content.BorderThickness
                If sc.Content.ShapeType = ShapeType.ConcentratedLines Then
                    borderRadius = 0.0
                End If
                ' The full BorderThickness is added to each half extent, so the box grows by twice
                ' the border in each direction. ConcentratedLines ignore the border.
                hw = (sc.Content.Width / 2) + borderRadius
                hh = (sc.Content.Height / 2) + borderRadius
                ' Shape Position is taken as the centre, unlike tables below, where Position is
                ' the grid's top-left corner.
                cx = c.Position.X : cy = c.Position.Y
            ElseIf TypeOf c Is TableClip Then
                Dim tc As TableClip = CType(c, TableClip)
                Dim tbl As TableObject = tc.Content
                Dim dataW As Double = 0.0
                ' The grid width is the sum of the column widths and the height the sum of the row
                ' heights; empty lists give 0 for that axis.
                For Each cw As Double In tbl.ColumnWidths
                    dataW += cw
                Next
                Dim dataH As Double = 0.0
                For Each rh As Double In tbl.RowHeights
                    dataH += rh
                Next
                ' The border straddles the grid edge, so only half of it lies outside. Example: a
                ' 300x100 grid with border 2 spans -1..301 by -1..101.
                Dim b As Double = tbl.BorderThickness / 2.0
                Dim localLeft As Double = -b
                Dim localTop As Double = -b
                Dim localRight As Double = dataW + b
                Dim localBottom As Double = dataH + b
                ' The title is measured with normal style, weight and stretch at its FontFamily
                ' and FontSize, with 1.0 as pixels per dip.
                If Not String.IsNullOrEmpty(tbl.TitleCell.Text) Then
                    Dim t = tbl.TitleCell
                    Dim ft As New FormattedText(t.Text, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface(t.FontFamily, FontStyles.Normal, FontWeights.Normal, FontStretches.Normal), t.FontSize, Brushes.Black, 1.0)
                    ' WidthIncludingTrailingWhitespace counts trailing spaces, so a title ending
                    ' in spaces widens the box.
                    Dim tw As Double = ft.WidthIncludingTrailingWhitespace
                    Dim th As Double = ft.Height
                    ' tx and ty start at 0, so a title with left alignment sits at the grid's left
                    ' edge. A vertical alignment outside the three handled keeps the title at the
                    ' grid's top-left.
                    Dim tx As Double = 0
                    Dim ty As Double = 0
                    Select Case t.VerticalAlignment
                        Case System.Windows.VerticalAlignment.Top
                            ' A top title ends 5 px above the grid. Right or Center alignment
                            ' places it against dataW; any other value leaves it at x = 0.
                            ty = -th - 5
                            Select Case t.HorizontalAlignment
                                Case TextAlignment.Right : tx = dataW - tw
                                Case TextAlignment.Center : tx = (dataW - tw) / 2
                            End Select
                        Case System.Windows.VerticalAlignment.Bottom
                            ' A bottom title starts 5 px below the grid and follows the same
                            ' horizontal rules as the top case.
                            ty = dataH + 5
                            Select Case t.HorizontalAlignment
                                Case TextAlignment.Right : tx = dataW - tw
                                Case TextAlignment.Center : tx = (dataW - tw) / 2
                            End Select
                        ' A vertically centred title sits 10 px left of the grid. Its
                        ' HorizontalAlignment then sets the vertical placement: Right aligns it to
                        ' the grid bottom, Center centres it, and anything else keeps it at the
                        ' top.
                        Case System.Windows.VerticalAlignment.Center
                            tx = -tw - 10
                            Select Case t.HorizontalAlignment
                                Case TextAlignment.Right : ty = dataH - th
                                Case TextAlignment.Center : ty = (dataH - th) / 2
                            End Select
                    End Select
                    ' This takes the union of the grid box and the title box. A title wider than
                    ' the grid, or placed left of it, stretches the bounds past the grid on that
                    ' side.
                    localLeft = Math.Min(localLeft, tx)
                    localTop = Math.Min(localTop, ty)
                    localRight = Math.Max(localRight, tx + tw)
                    localBottom = Math.Max(localBottom, ty + th)
                End If
                Dim finalW As Double = localRight - localLeft
                Dim finalH As Double = localBottom - localTop
                hw = finalW / 2.0 : hh = finalH / 2.0
                ' Table Position is the grid's top-left corner, so the centre comes from the union
                ' box. Example: a 300x100 grid with border 2 and a 20 px top title gives localTop
                ' -25 and height 126, so cy = Position.Y + 38.
                cx = tc.Position.X + localLeft + hw
                cy = tc.Position.Y + localTop + hh
            ElseIf TypeOf c Is ImageClip Then
                ' Images use Content.Width and Height as their displayed size and Position as
                ' their centre.
                w = CType(c, ImageClip).Content.Width : h = CType(c, ImageClip).Content.Height
                cx = c.Position.X : cy = c.Position.Y : hw = w / 2.0 : hh = h / 2.0
            ElseIf TypeOf c Is VideoClip Then
                ' Videos read their displayed size from the clip itself rather than from a content
                ' object.
                w = CType(c, VideoClip).Width : h = CType(c, VideoClip).Height
                cx = c.Position.X : cy = c.Position.Y : hw = w / 2.0 : hh = h / 2.0
            End If
            ' Crop values are in the asset's original pixels and are scaled to the displayed size.
            ' Example: a 1000 px original shown 500 wide (scale 0.5) with CropLeft 100 and
            ' CropRight 300 keeps 600 source px, so hw = 150 and the centre moves by (100 - 300) *
            ' 0.5 / 2 = -50.
            If IsCropMode AndAlso (TypeOf c Is VideoClip OrElse TypeOf c Is ImageClip) Then
                ' The asset supplies the original pixel size. When none is found, or OriginalWidth
                ' is 0, the uncropped box computed above stays.
                Dim asset = GetMediaAsset(c)
                If asset IsNot Nothing AndAlso asset.OriginalWidth > 0 Then
                    Dim scaleX As Double = w / asset.OriginalWidth
                    Dim scaleY As Double = h / asset.OriginalHeight
                    Dim croppedW As Double = (asset.OriginalWidth - c.CropLeft - c.CropRight) * scaleX
                    Dim croppedH As Double = (asset.OriginalHeight - c.CropTop - c.CropBottom) * scaleY
                    Dim shiftX As Double = ((c.CropLeft - c.CropRight) * scaleX) / 2.0
                    Dim shiftY As Double = ((c.CropTop - c.CropBottom) * scaleY) / 2.0
                    hw = croppedW / 2.0
                    hh = croppedH / 2.0
                    cx = c.Position.X + shiftX
                    cy = c.Position.Y + shiftY
                End If
            End If
        End Sub

        ''' <summary>
        ''' Rotates the four corners of the box about its centre and writes them into the clip's
        ''' TransformedPoints, where UpdateWakuOnly reads them to draw the frame.
        ''' </summary>
        Private Sub UpdatePointsArray(ByVal c As VisualClip, cx As Double, cy As Double, hw As Double, hh As Double, rad As Double)
            ' Example: a rotation of pi/2 takes the top-left corner (-hw, -hh) to (cx + hh, cy -
            ' hw).
            Dim cos As Double = Math.Cos(rad)
            Dim sin As Double = Math.Sin(rad)
            ' Corners are ordered top-left, top-right, bottom-left, bottom-right, so outlines walk
            ' 0, 1, 3, 2. TransformedPoints must already hold at least four elements.
            Dim localPts As Point() = {New Point(-hw, -hh), New Point(hw, -hh), New Point(-hw, hh), New Point(hw, hh)}
            For i As Integer = 0 To 3
                ' Each corner is rotated about the centre; with Y pointing down, a positive angle
                ' turns clockwise on screen.
                c.TransformedPoints(i) = New Point(cx + (localPts(i).X * cos - localPts(i).Y * sin), cy + (localPts(i).X * sin + localPts(i).Y * cos))
            Next
        End Sub

        ''' <summary>
        ''' Copies an image clip's bitmap into a pinned byte buffer. It then passes the engine the
        ''' pixels, the target size, position, rotation, scale, faded opacity, and the crop
        ''' rectangle converted to the bitmap's own pixel scale.
        ''' </summary>
        Friend Sub RenderImageToD2D(ByVal slot As Integer, ByVal clip As ImageClip, ByVal fadeMult As Double)
            Dim img As ImageObject = clip.Content
            ' The id comes from the path string, so the same path gives the same id within a run.
            Dim assetId As Integer = img.FilePath.GetHashCode()

            ' When no bitmap source is returned, nothing is sent to the engine for this slot.
            Dim bitmapSource As BitmapSource = ImageRenderer.GetImageSource(img.FilePath)
            If bitmapSource IsNot Nothing Then
                ' Integer division turns bits into whole bytes. Example: 32 bits per pixel gives
                ' 4.
                Dim bpp As Integer = bitmapSource.Format.BitsPerPixel \ 8
                Dim w As Integer = bitmapSource.PixelWidth
                Dim h As Integer = bitmapSource.PixelHeight
                ' Stride is width times bytes per pixel with no row padding, and the buffer is
                ' sized to match.
                Dim stride As Integer = w * bpp
                ' VB array bounds are inclusive, so h * stride - 1 yields exactly h * stride
                ' bytes. Example: 100x50 at 4 bytes per pixel gives a stride of 400 and 20000
                ' bytes.
                Dim pixelBytes(h * stride - 1) As Byte
                ' CopyPixels with offset 0 fills the buffer row by row at the stride given.
                bitmapSource.CopyPixels(pixelBytes, stride, 0)

                ' The buffer is pinned so the address handed to the engine stays fixed until Free.
                ' The pointer is valid only during DrawImageFrame.
                Dim handle As GCHandle = GCHandle.Alloc(pixelBytes, GCHandleType.Pinned)

                ' The clip shows a thumbnail (FilePath); the asset is keyed by the original file.
                Dim asset As MediaAsset = projectData.MediaAssets.FirstOrDefault(Function(a) a.FilePath = img.OriginalFilePath)


                Dim scaleX As Double = 1.0
                Dim scaleY As Double = 1.0
                ' Without a matching asset of known width nothing is drawn, though the pixels are
                ' still copied and released.
                If asset IsNot Nothing AndAlso asset.OriginalWidth > 0 Then
                    ' The scale maps original-file pixels to the bitmap actually loaded. Example:
                    ' an original 4000 wide and a bitmap 1000 wide give scaleX 0.25, so CropLeft
                    ' 400 becomes 100 bitmap px.
                    scaleX = w / asset.OriginalWidth
                    scaleY = h / asset.OriginalHeight

                    ' The last four arguments give the cropped source rectangle in bitmap pixels.
                    ' Example: original width 4000, crops 400 and 600 and scale 0.25 give x 100
                    ' and width 750. Width and height are kept at least 1 even when the crops
                    ' meet.
                    MediaEngine.DrawImageFrame(slot,
                           handle.AddrOfPinnedObject(),
                           assetId,
                           0,
                           w, h,
                           CSng(img.Width), CSng(img.Height),
                           CSng(clip.Position.X), CSng(clip.Position.Y),
                           CSng(clip.Rotation), CSng(clip.Scale),
                           CSng(clip.Opacity * fadeMult),
                           bpp,
                           CSng(clip.CropLeft * scaleX),
                           CSng(clip.CropTop * scaleY),
                           CSng(Math.Max(1, (asset.OriginalWidth - clip.CropLeft - clip.CropRight) * scaleX)),
                           CSng(Math.Max(1, (asset.OriginalHeight - clip.CropTop - clip.CropBottom) * scaleY)))
                End If

                handle.Free()
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the preview overlay. For each selected visual clip under the playhead it
        ''' computes the box and stores the hit area. It decides the runtime lock, then draws the
        ''' dashed frame, any entry and exit guides, a centre crosshair and the selected character
        ''' squares. Finally it raises OverlayUpdated.
        ''' </summary>
        Public Sub UpdateWakuOnly()
            Dim overlayVisual As Visual = Nothing

            ' During playback, or with nothing selected, the event still fires with a Nothing
            ' overlay, which clears any earlier frame.
            If Not isMediaPlaying AndAlso _selectedClips.Count > 0 Then
                Dim drawingVisual As New DrawingVisual()
                Using dc As DrawingContext = drawingVisual.RenderOpen()
                    ' The 9 px white pen lies under the 5 px red or green pens to form the entry
                    ' and exit guides.
                    Dim selectionPen As New Pen(Brushes.White, 9.0) : selectionPen.Freeze()
                    Dim evenPen As New Pen(Brushes.Red, 5.0) : evenPen.Freeze()
                    Dim oddPen As New Pen(Brushes.LimeGreen, 5.0) : oddPen.Freeze()

                    Dim frontBrush = If(IsIndividualSelectionMode, Brushes.Red, Brushes.White)
                    Dim backBrush = If(IsCropMode, Brushes.Orange, Brushes.Black)

                    Dim framePen1 As New Pen(backBrush, 2.0) With {.DashStyle = New DashStyle({4, 6}, 0)} : framePen1.Freeze()
                    Dim framePen2 As New Pen(frontBrush, 2.0) With {.DashStyle = New DashStyle({6, 6}, 6)} : framePen2.Freeze()
                    Dim crosshairPen1 As New Pen(Brushes.White, 1.0) : crosshairPen1.Freeze()
                    Dim crosshairPen2 As New Pen(Brushes.Black, 3.0) : crosshairPen2.Freeze()
                    ' The two character pens share a 4-on, 4-off dash with offsets 0 and 4, so
                    ' dark and light green alternate along each edge.
                    Dim charBackPen As New Pen(Brushes.DarkGreen, 2.0) With {.DashStyle = New DashStyle({4, 4}, 0)} : charBackPen.Freeze()
                    Dim charFrontPen As New Pen(Brushes.LightGreen, 2.0) With {.DashStyle = New DashStyle({4, 4}, 4)} : charFrontPen.Freeze()

                    ' Clips that are not VisualClip come back Nothing from TryCast and are
                    ' skipped.
                    For Each clip As TimelineClipBase In _selectedClips
                        Dim vc = TryCast(clip, VisualClip)
                        If vc IsNot Nothing Then
                            Dim cx As Double, cy As Double, hw As Double, hh As Double
                            ' No slot is passed, so a text box here reflects the state at the
                            ' playhead, while its rotation below may come from slot 0 or 299.
                            Call GetClipMetrics(vc, cx, cy, hw, hh)
                            ' 描いた枠 (1920x1080 のプレビュー座標) をヒットテスト・ドラッグ用に残す
                            vc.HitX = cx - hw : vc.HitY = cy - hh : vc.HitWidth = hw * 2.0 : vc.HitHeight = hh * 2.0
                            ' Non-text clips turn their frame by the clip's Rotation, in degrees.
                            Dim rot As Double = vc.Rotation
                            Dim tObj As TextObject = Nothing
                            ' ConcentratedLines frames are always drawn unrotated.
                            If TypeOf vc Is ShapeClip AndAlso DirectCast(vc, ShapeClip).Content.ShapeType = ShapeType.ConcentratedLines Then
                                rot = 0.0
                            End If

                            Dim cFrame1 As Pen
                            Dim cFrame2 As Pen

                            ' The editor window holds _currentEditIndex. Here 0 and 299 are read
                            ' as AllContents slots, and 100 is the value the lock logic treats on
                            ' its own.
                            Dim mainForm = TryCast(Window.GetWindow(Me), EditorWindow)

                            If TypeOf vc Is TextClip Then
                                Dim tc As TextClip = CType(vc, TextClip)
                                If (mainForm._currentEditIndex = 0 OrElse mainForm._currentEditIndex = 299) AndAlso tc.AllContents.ContainsKey(mainForm._currentEditIndex) Then   ' 登場時または退場時の場合 (その枠がないクリップは再生ヘッドの状態)
                                    tObj = tc.AllContents(mainForm._currentEditIndex)
                                Else
                                    tObj = tc.GetInterpolatedState(currentPlayheadTime).Item1
                                End If

                                ' Text frames follow the rotation of the active text state, not
                                ' the clip's Rotation.
                                rot = tObj.Rotation
                            End If

                            ' Degrees become radians here; the rotated corners land in
                            ' vc.TransformedPoints.
                            UpdatePointsArray(vc, cx, cy, hw, hh, rot * Math.PI / 180.0)
                            cFrame1 = New Pen(If(IsCropMode, Brushes.Orange, Brushes.Black), 2.0) With {.DashStyle = New DashStyle({4, 6}, 0)}
                            cFrame2 = New Pen(If(IsIndividualSelectionMode, Brushes.Red, Brushes.White), 2.0) With {.DashStyle = New DashStyle({6, 6}, 6)}

                            ' With no editor window the index defaults to 100, so the lock follows
                            ' the animation rule.
                            Dim cEditIndex As Integer = If(mainForm IsNot Nothing, mainForm._currentEditIndex, 100)
                            Dim isClipLocked As Boolean = False

                            If TypeOf vc Is TextClip Then
                                Dim tc As TextClip = CType(vc, TextClip)
                                ' Times become frame counts at a fixed 30 per second, rounded, so
                                ' they compare directly with AnimInDuration and AnimOutDuration.
                                ' Example: start 2.0 s, playhead 2.5 s and duration 4.0 s give
                                ' relTime 15 and totalDur 120; with AnimOutDuration 15 the exit
                                ' range starts at frame 105.
                                Dim relTime As Double = Math.Round((Me.currentPlayheadTime - vc.StartTime) * 30)
                                Dim totalDur As Double = Math.Round(vc.Duration * 30)

                                ' When the playhead sits between the entry and exit animations
                                ' while another slot is being edited, the editor is sent back to
                                ' the main tab.
                                If relTime >= tc.AnimInDuration AndAlso relTime < totalDur - tc.AnimOutDuration AndAlso mainForm._currentEditIndex <> 100 Then
                                    mainForm.EffectTab_MouseLeftButtonDown(mainForm.ReturnMain, Nothing)
                                End If

                                ' cEditIndex was read before the tab switch above, so if that
                                ' switch changes _currentEditIndex, this pass still decides the
                                ' lock from the earlier index. Index 100 locks only while an eased
                                ' entry or exit is running. Index 0 leaves the clip editable on
                                ' frame 0 only. Index 299 leaves it editable on the last frame
                                ' (totalDur - 1) only.
                                Select Case cEditIndex

                                    Case 100
                                        ' The entry lock needs easing set, a positive duration,
                                        ' and relTime before the end of the entry. Example:
                                        ' AnimInDuration 15 locks frames 0 through 14.
                                        Dim isAnimIn As Boolean = tc.AnimInEasing <> AnimEasing.None AndAlso tc.AnimInDuration > 0 AndAlso relTime < tc.AnimInDuration
                                        Dim isAnimOut As Boolean = tc.AnimOutEasing <> AnimEasing.None AndAlso tc.AnimOutDuration > 0 AndAlso relTime >= totalDur - tc.AnimOutDuration

                                        If isAnimIn OrElse isAnimOut Then isClipLocked = True
                                    Case 0
                                        If relTime = 0 Then
                                        Else
                                            isClipLocked = True
                                        End If
                                    Case 299

                                        '退場じゃない場合にロック
                                        If relTime <> totalDur - 1 Then
                                            isClipLocked = True
                                        End If
                                End Select
                            End If


                            ' The lock is recomputed on every redraw and only for text clips;
                            ' every other selected visual clip is reset to unlocked here.
                            vc.IsLockedAtRuntime = isClipLocked

                            ' A locked clip gets a tight Goldenrod and DarkCyan 2-on, 2-off dash
                            ' in place of the normal frame, whatever the crop or selection mode.
                            If isClipLocked Then
                                cFrame1 = New Pen(Brushes.Goldenrod, 2.0) With {.DashStyle = New DashStyle({2, 2}, 0)}
                                cFrame2 = New Pen(Brushes.DarkCyan, 2.0) With {.DashStyle = New DashStyle({2, 2}, 2)}
                            Else
                                ' The normal pens interleave: black or orange dashes of 4 with
                                ' gaps of 6, and white or red dashes of 6 shifted by 6. They are
                                ' drawn on the inner and outer outlines.
                                cFrame1 = New Pen(If(IsCropMode, Brushes.Orange, Brushes.Black), 2.0) With {.DashStyle = New DashStyle({4, 6}, 0)}
                                cFrame2 = New Pen(If(IsIndividualSelectionMode, Brushes.Red, Brushes.White), 2.0) With {.DashStyle = New DashStyle({6, 6}, 6)}
                            End If
                            ' Frozen pens cannot change after this point and need no change
                            ' tracking while the drawing is rendered.
                            cFrame1.Freeze() : cFrame2.Freeze()

                            ' A waku of 2 or more draws no frames, and only 0 adds the entry and
                            ' exit guides.
                            If waku < 2 Then
                                ' The end time is exclusive: a clip is framed from StartTime up
                                ' to, but not including, StartTime + Duration.
                                If currentPlayheadTime >= vc.StartTime AndAlso currentPlayheadTime < vc.StartTime + vc.Duration Then

                                    ' A text clip whose active text is empty draws nothing, not
                                    ' even the crosshair.
                                    If TypeOf vc Is TextClip AndAlso String.IsNullOrEmpty(tObj.Text) Then
                                    Else
                                        ' The guides are drawn before the clip frame, so the frame
                                        ' lies on top of them.
                                        If waku = 0 AndAlso TypeOf vc Is TextClip Then
                                            Dim tc As TextClip = TryCast(vc, TextClip)
                                            ' The exit guide (green) and entry guide (red) show
                                            ' where the text sits in slots 299 and 0. Each is
                                            ' drawn over a wider white stroke so it stays visible
                                            ' on any background.
                                            If tc IsNot Nothing AndAlso tc.AnimOutEasing <> AnimEasing.None AndAlso tc.AnimOutDuration > 0 AndAlso tc.AllContents.ContainsKey(299) Then
                                                Dim exOutCx As Double, exOutCy As Double, exOutHw As Double, exOutHh As Double
                                                ' Slot 299 is passed so the guide box uses that
                                                ' stored state; its rotation comes from the same
                                                ' slot.
                                                GetClipMetrics(tc, exOutCx, exOutCy, exOutHw, exOutHh, 299)
                                                Dim exOutRad As Double = tc.AllContents(299).Rotation * Math.PI / 180.0
                                                ' Dim exPts(3) creates four points, which
                                                ' CalculateTransformedPoints then fills.
                                                Dim exPts(3) As Point
                                                CalculateTransformedPoints(exPts, exOutCx, exOutCy, exOutHw, exOutHh, exOutRad)
                                                DrawGuidelineBox(dc, exPts, selectionPen, oddPen)
                                            End If

                                            If tc IsNot Nothing AndAlso tc.AnimInEasing <> AnimEasing.None AndAlso tc.AnimInDuration > 0 AndAlso tc.AllContents.ContainsKey(0) Then
                                                Dim exInCx As Double, exInCy As Double, exInHw As Double, exInHh As Double
                                                GetClipMetrics(tc, exInCx, exInCy, exInHw, exInHh, 0)
                                                Dim exInRad As Double = tc.AllContents(0).Rotation * Math.PI / 180.0
                                                Dim exPts(3) As Point
                                                CalculateTransformedPoints(exPts, exInCx, exInCy, exInHw, exInHh, exInRad)
                                                DrawGuidelineBox(dc, exPts, selectionPen, evenPen)
                                            End If
                                        End If

                                        ' The frame is drawn only when the clip holds exactly four
                                        ' corners.
                                        If vc.TransformedPoints IsNot Nothing AndAlso vc.TransformedPoints.Length = 4 Then
                                            ' WakuCorners receives the corners in perimeter order,
                                            ' with 2 and 3 swapped, and must hold at least four
                                            ' points.
                                            WakuCorners(0) = vc.TransformedPoints(0)
                                            WakuCorners(1) = vc.TransformedPoints(1)
                                            WakuCorners(2) = vc.TransformedPoints(3)
                                            WakuCorners(3) = vc.TransformedPoints(2)

                                            Dim geo1 As New StreamGeometry()
                                            Using gc As StreamGeometryContext = geo1.Open()
                                                gc.BeginFigure(vc.TransformedPoints(0), True, True)
                                                gc.LineTo(vc.TransformedPoints(1), True, False)
                                                gc.LineTo(vc.TransformedPoints(3), True, False)
                                                gc.LineTo(vc.TransformedPoints(2), True, False)
                                            End Using
                                            geo1.Freeze()
                                            ' The inner outline takes the back pen and the outer
                                            ' one the front pen, which gives the two-tone frame.
                                            dc.DrawGeometry(Nothing, cFrame1, geo1)

                                            Dim geo2 As New StreamGeometry()
                                            Using gc As StreamGeometryContext = geo2.Open()
                                                ' The outer outline is pushed 2 px out along the
                                                ' screen axes, so the gap is even only when the box
                                                ' is unrotated.
                                                gc.BeginFigure(New Point(vc.TransformedPoints(0).X - 2.0, vc.TransformedPoints(0).Y - 2.0), True, True)
                                                gc.LineTo(New Point(vc.TransformedPoints(1).X + 2.0, vc.TransformedPoints(1).Y - 2.0), True, False)
                                                gc.LineTo(New Point(vc.TransformedPoints(3).X + 2.0, vc.TransformedPoints(3).Y + 2.0), True, False)
                                                gc.LineTo(New Point(vc.TransformedPoints(2).X - 2.0, vc.TransformedPoints(2).Y + 2.0), True, False)
                                            End Using
                                            geo2.Freeze()
                                            dc.DrawGeometry(Nothing, cFrame2, geo2)

                                            ' Each crosshair arm reaches 20 px from the centre,
                                            ' and the crosshair is not rotated with the frame.
                                            Dim sz As Double = 20
                                            ' The thick black strokes go first so the thin white
                                            ' lines sit on top.
                                            dc.DrawLine(crosshairPen2, New Point(cx - sz, cy), New Point(cx + sz, cy))
                                            dc.DrawLine(crosshairPen2, New Point(cx, cy - sz), New Point(cx, cy + sz))
                                            dc.DrawLine(crosshairPen1, New Point(cx - sz, cy), New Point(cx + sz, cy))
                                            dc.DrawLine(crosshairPen1, New Point(cx, cy - sz), New Point(cx, cy + sz))

                                            ' Character frames are drawn last so they sit above
                                            ' the clip frame.
                                            If TypeOf vc Is TextClip Then DrawIndividualCharWaku(dc, tObj, rot, charBackPen, charFrontPen)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next

                End Using
                ' overlayVisual stays Nothing outside this branch.
                overlayVisual = drawingVisual
            End If
            ' The three dictionaries are passed empty; only the overlay visual carries data from
            ' this method.
            RaiseEvent OverlayUpdated(New Dictionary(Of TrackInfo, Visual)(), New Dictionary(Of TrackInfo, ShadowInfo)(), overlayVisual, New Dictionary(Of TrackInfo, Double)())
        End Sub

        ''' <summary>
        ''' The back pen is drawn first and the front pen over it. Points go 0, 1, 3, 2 to match the
        ''' corner order of CalculateTransformedPoints.
        ''' </summary>
        Private Sub DrawGuidelineBox(dc As DrawingContext, pts As Point(), backPen As Pen, frontPen As Pen)
            Dim geo As New StreamGeometry()
            Using gc As StreamGeometryContext = geo.Open()
                gc.BeginFigure(pts(0), True, True) : gc.LineTo(pts(1), True, False) : gc.LineTo(pts(3), True, False) : gc.LineTo(pts(2), True, False)
            End Using
            geo.Freeze()
            ' The same figure is stroked twice, first with the wide pen and then with the narrow
            ' one, so a border of the wide pen shows on both sides of the narrow line.
            dc.DrawGeometry(Nothing, backPen, geo)
            dc.DrawGeometry(Nothing, frontPen, geo)
        End Sub

        ''' <summary>
        ''' Same corner math as UpdatePointsArray, but written into the caller's four-point array,
        ''' leaving the clip untouched.
        ''' </summary>
        Private Sub CalculateTransformedPoints(ByRef pts As Point(), cx As Double, cy As Double, hw As Double, hh As Double, rad As Double)
            ' Example: rad 0 leaves the corners at cx plus or minus hw and cy plus or minus hh.
            Dim cos As Double = Math.Cos(rad)
            Dim sin As Double = Math.Sin(rad)
            Dim localPts As Point() = {New Point(-hw, -hh), New Point(hw, -hh), New Point(-hw, hh), New Point(hw, hh)}
            For i As Integer = 0 To 3
                pts(i) = New Point(cx + (localPts(i).X * cos - localPts(i).Y * sin), cy + (localPts(i).X * sin + localPts(i).Y * cos))
            Next
        End Sub

        ''' <summary>
        ''' Draws a square for each selected character of the given text state, using a two-step
        ''' rotation. Both pens are stroked over the same outline.
        ''' </summary>
        Private Sub DrawIndividualCharWaku(dc As DrawingContext, obj As TextObject, rotation As Double, p1 As Pen, p2 As Pen)
            Dim rad As Double = rotation * Math.PI / 180.0
            Dim cos As Double = Math.Cos(rad)
            Dim sin As Double = Math.Sin(rad)
            ' Each selected character gets a square of side FontSize. It is turned by the
            ' character's own angle about its centre, then by the text rotation about the shared
            ' pivot.
            Dim pivot As New Point(obj.ExportGlobalPivotX, obj.ExportGlobalPivotY)

            For Each ch In obj.Characters
                If ch.IsSelected Then
                    ' The centre is the character's exported absolute position plus its centre
                    ' offset. Both are Single and widen to Double in the maths below.
                    Dim centerX As Single = ch.ExportAbsPosX + ch.ExportAbsCenterX
                    Dim centerY As Single = ch.ExportAbsPosY + ch.ExportAbsCenterY
                    ' FontSize sets both sides, so a wide or narrow glyph still gets a square box.
                    Dim hw As Double = ch.FontSize / 2.0
                    Dim hh As Double = ch.FontSize / 2.0
                    Dim chRad As Double = ch.RotationAngle * Math.PI / 180.0
                    Dim chCos As Double = Math.Cos(chRad)
                    Dim chSin As Double = Math.Sin(chRad)

                    Dim locPts(3) As Point
                    ' Unlike the other corner arrays, these are already in perimeter order.
                    locPts(0) = New Point(-hw, -hh) : locPts(1) = New Point(hw, -hh) : locPts(2) = New Point(hw, hh) : locPts(3) = New Point(-hw, hh)

                    Dim trPts(3) As Point
                    For i As Integer = 0 To 3
                        ' First the corner is rotated by the character's own angle around the
                        ' character centre.
                        Dim rx As Double = (locPts(i).X * chCos - locPts(i).Y * chSin)
                        Dim ry As Double = (locPts(i).X * chSin + locPts(i).Y * chCos)
                        Dim cRotX As Double = centerX + rx
                        Dim cRotY As Double = centerY + ry
                        ' Then the point is rotated by the text rotation around the shared pivot.
                        ' Example: rotation 90 with pivot (960, 540) takes (1000, 540) to (960,
                        ' 580).
                        Dim dx As Double = cRotX - pivot.X
                        Dim dy As Double = cRotY - pivot.Y
                        trPts(i) = New Point(pivot.X + (dx * cos - dy * sin), pivot.Y + (dx * sin + dy * cos))
                    Next

                    Dim geo As New StreamGeometry()
                    Using gc As StreamGeometryContext = geo.Open()
                        gc.BeginFigure(trPts(0), True, True)
                        gc.LineTo(trPts(1), True, False)
                        gc.LineTo(trPts(2), True, False)
                        gc.LineTo(trPts(3), True, False)
                    End Using
                    dc.DrawGeometry(Nothing, p1, geo)
                    dc.DrawGeometry(Nothing, p2, geo)
                End If
            Next
        End Sub

        Public Sub RefreshPreview()
            UpdateClip(False)
        End Sub

        ''' <summary>
        ''' Redraws the ruler, waveforms, clip bars, range markers and playhead. Calls are throttled
        ''' so bursts collapse into at most one extra draw per idle cycle of the dispatcher.
        ''' </summary>
        Public Sub DrawAllClips(Optional ByVal forceImmediate As Boolean = False)
            ' forceImmediate skips the gate and leaves both flags untouched.
            If forceImmediate Then
                DrawAllClipsInternal()
                Return
            End If

            ' Calls that arrive while a draw is pending only set a flag. The gate reopens at
            ' ApplicationIdle and then runs one more draw, so a burst of calls collapses into at
            ' most one follow-up.
            If _isProcessingTimelineDraw Then
                _needsSubsequentTimelineDraw = True
                Return
            End If

            _isProcessingTimelineDraw = True
            _needsSubsequentTimelineDraw = False

            Try
                DrawAllClipsInternal()
            Catch ex As Exception
                ' A failing draw shows its message in the editor's status text instead of
                ' propagating. The Finally block still reopens the gate.
                Dim mainWin = TryCast(Window.GetWindow(Me), EditorWindow)
                If mainWin IsNot Nothing Then mainWin.txtStatusMessage.Text = $"タイムラインの描画に失敗しました: {ex.Message}"
            Finally
                ' The reset is queued at ApplicationIdle, so the gate stays closed while work of
                ' higher priority, such as input and layout, runs first.
                Me.Dispatcher.BeginInvoke(Sub()
                                              _isProcessingTimelineDraw = False
                                              If _needsSubsequentTimelineDraw Then
                                                  ' The follow-up goes through the same gate, so it
                                                  ' closes it again and queues its own reset.
                                                  DrawAllClips(False)
                                              End If
                                          End Sub, DispatcherPriority.ApplicationIdle)
            End Try
        End Sub
        ''' <summary>
        ''' The waveform and ruler are drawn before the bars, and every step reads the same view
        ''' start and duration.
        ''' </summary>
        Private Sub DrawAllClipsInternal()
            DrawWaveform()
            DrawTimeRuler()

            UpdateAllClipLayouts()
            UpdateClipRangeIndicators()
            UpdatePlayheadVisualPosition()
        End Sub
        ''' <summary>
        ''' Places the playhead, then updates the seek slider, the time readout and the clip length
        ''' from the current playhead and selection.
        ''' </summary>
        Private Sub UpdatePlayheadVisualPosition()
            ' Before layout ActualWidth is 0, and then the playhead and both readouts keep their
            ' previous state.
            If timelineContentGrid.ActualWidth <= 0 Then Exit Sub
            ' Example: view start 10 s, duration 20 s, playhead 15 s and width 800 give x = 200.
            ' Positions outside the view hide the playhead instead of clamping it.
            Dim unclampedPlayheadX = ((currentPlayheadTime - currentViewStartTime) / currentViewDuration) * timelineContentGrid.ActualWidth
            If unclampedPlayheadX < 0 OrElse unclampedPlayheadX > timelineContentGrid.ActualWidth Then
                playheadContainer.Visibility = Visibility.Hidden
            Else
                playheadContainer.Visibility = Visibility.Visible
                playheadTransform.X = unclampedPlayheadX
            End If
            Dim totalDuration As Double = 0.0
            ' Total length counts only video clips, taken as the latest end time, and is 0 when
            ' there are none.
            Dim videoClips = projectData.Clips.OfType(Of VideoClip)()
            If videoClips.Any() Then
                ' Example: video clips ending at 12 s and 30 s give a total of 30 s, even with a
                ' gap between them.
                totalDuration = videoClips.Max(Function(v) v.StartTime + v.Duration)
            End If
            ' シークスライダーはつかまれていない間、再生ヘッドと全長に合わせる
            If Not isPlayheadDragging Then sldVideoSeek_Timeline.Maximum = totalDuration : sldVideoSeek_Timeline.Value = currentPlayheadTime
            Dim currentTimeFormatted As TimeSpan = TimeSpan.FromSeconds(currentPlayheadTime)
            Dim totalDurationFormatted As TimeSpan = TimeSpan.FromSeconds(totalDuration)
            ' The hh specifier shows only the hours component, so lengths of 24 hours or more drop
            ' the days.
            txtTimelineTimeDisplay.Text = $"{currentTimeFormatted:hh\:mm\:ss\.fff} / {totalDurationFormatted:hh\:mm\:ss\.fff}"
            ' The length shown is that of the last selected clip.
            Dim lastselected As TimelineClipBase = _selectedClips.LastOrDefault
            If lastselected IsNot Nothing Then
                Dim clipDurationFormatted As TimeSpan = TimeSpan.FromSeconds(lastselected.Duration)
                txtClipLength_Timeline.Text = $"クリップ長 {clipDurationFormatted:hh\:mm\:ss\.fff}"
            Else
                txtClipLength_Timeline.Text = ""
            End If
        End Sub

#Region "トラックUI・タイムライン描画"

        ''' <summary>
        ''' 表示範囲の時刻をタイムライン上の X 座標に変換する
        ''' </summary>
        Private Function TimeToX(t As Double, width As Double) As Double
            ' Example: view start 10 s, duration 20 s and width 800 map t = 20 s to 400 and t = 5
            ' s to -200, so times left of the view come out negative.
            Return (t - currentViewStartTime) / currentViewDuration * width
        End Function

        ''' <summary>
        ''' projectData.Tracks からトラックヘッダーとトラック Canvas (Tag = TrackInfo) を作り直し、クリップバーを描き直す
        ''' </summary>
        Private Sub RebuildTrackUI()
            ' Both panels are emptied and rebuilt from projectData.Tracks. This drops every track
            ' canvas with its bars and labels, and the DrawAllClips call at the end recreates
            ' them.
            trackHeadersPanel.Children.Clear()
            trackContentPanel.Children.Clear()

            ' 動画トラック (EditorWindow は videoTrackHeaderBorder.Tag から TrackInfo を読む)
            projectData.VideoTrack.Index = -1
            videoTrackHeaderBorder.Tag = projectData.VideoTrack
            videoTrackHeaderBorder.Background = GetTrackHeaderBrush(_activeTrackIndex = -1)
            txtVideoMasterVolume.Text = projectData.VideoTrack.MasterVolume.ToString("F0")
            ' 波形はクリップバーの上に重ね、クリックはバーへ通す
            _waveformVisualHost.IsHitTestVisible = False
            Panel.SetZIndex(_waveformVisualHost, 1)

            For i As Integer = 0 To projectData.Tracks.Count - 1
                Dim track As TrackInfo = projectData.Tracks(i)
                ' Index is rewritten from the list position on each rebuild, so it matches the
                ' order after tracks are moved or inserted.
                track.Index = i
                ' Enlarged tracks are 1.25 times the normal 25 px.
                track.Height = If(IsTrackEnlarged, 31.25, 25)
                trackHeadersPanel.Children.Add(CreateTrackHeader(track))

                Dim trackCanvas As New Canvas With {
                    .Tag = track,
                    .Height = track.Height,
                    .ClipToBounds = True,
                    .Background = If(i Mod 2 = 0, Brushes.Transparent, New SolidColorBrush(Color.FromArgb(&H18, &HFF, &HFF, &HFF)))
                }
                ' DrawWaveform looks up this host by type on each canvas to draw the audio
                ' waveform. It is not hit-testable, so clicks pass through to the bars.
                Dim waveHost As New VisualHost With {.IsHitTestVisible = False}
                Panel.SetZIndex(waveHost, 1)
                trackCanvas.Children.Add(waveHost)
                trackContentPanel.Children.Add(trackCanvas)
            Next

            UpdateTotalHeight()
            DrawAllClips(False)
        End Sub

        Private Function GetTrackHeaderBrush(isActive As Boolean) As Brush
            Return If(isActive, Brushes.SteelBlue, New SolidColorBrush(Color.FromRgb(&H3C, &H3C, &H3C)))
        End Function

        ''' <summary>
        ''' トラック 1 本分のヘッダー: 表示・ロック・名前、音声トラックはマスター音量とミュート
        ''' </summary>
        Private Function CreateTrackHeader(track As TrackInfo) As Border
            ' Tag holds the TrackInfo, which SelectTrack and the drag handlers read back from the
            ' header.
            Dim header As New Border With {
                .Tag = track,
                .Height = track.Height,
                .Background = GetTrackHeaderBrush(track.Index = _activeTrackIndex),
                .BorderBrush = Brushes.Black,
                .BorderThickness = New Thickness(0, 0, 0, 1)
            }
            Dim row As New DockPanel With {.Margin = New Thickness(2, 0, 2, 0)}

            Dim chkVisible As New CheckBox With {.IsChecked = track.IsVisible, .ToolTip = "表示", .VerticalAlignment = VerticalAlignment.Center}
            ' The handler closes over track, so ticking the box writes straight to this TrackInfo,
            ' enables saving and asks for a re-render.
            AddHandler chkVisible.Click, Sub(s As Object, ev As RoutedEventArgs)
                                             track.IsVisible = (chkVisible.IsChecked = True)
                                             btnSaveProject.IsEnabled = True
                                             RaiseEvent RenderRequested(Me, EventArgs.Empty)
                                         End Sub
            Dim chkLocked As New CheckBox With {.IsChecked = track.IsLocked, .ToolTip = "ロック", .VerticalAlignment = VerticalAlignment.Center}
            AddHandler chkLocked.Click, Sub(s As Object, ev As RoutedEventArgs)
                                            track.IsLocked = (chkLocked.IsChecked = True)
                                            ' ロックしたら選択を外す（選択中のクリップも動かせないように）
                                            If track.IsLocked Then SelectClip(Nothing)
                                            btnSaveProject.IsEnabled = True
                                        End Sub
            row.Children.Add(chkVisible)
            row.Children.Add(chkLocked)

            If track.Type = TrackType.Audio Then
                ' 動画トラックと同じく ▲▼ で音量 (Shift で 10 刻み)、Ctrl + クリックでミュート切替
                Dim txtVolume As New TextBlock With {
                    .Text = track.MasterVolume.ToString("F0"),
                    .Foreground = If(track.IsMuted, Brushes.Red, Brushes.White),
                    .VerticalAlignment = VerticalAlignment.Center,
                    .Margin = New Thickness(4, 0, 4, 0),
                    .ToolTip = "Ctrl+クリックでミュート"
                }
                ' stepVolume clamps to 0..100. Example: volume 95 stepped up with Shift gives
                ' min(100, 105) = 100; volume 3 stepped down without Shift gives 2.
                Dim stepVolume = Sub(sign As Integer)
                                     Dim stepValue As Double = If(Input.Keyboard.Modifiers.HasFlag(Input.ModifierKeys.Shift), 10, 1)
                                     track.MasterVolume = Math.Max(0, Math.Min(100, track.MasterVolume + sign * stepValue))
                                     txtVolume.Text = track.MasterVolume.ToString("F0")
                                     UpdateLiveAudioVolumes(track)
                                     btnSaveProject.IsEnabled = True
                                 End Sub
                AddHandler txtVolume.MouseLeftButtonDown, Sub(s As Object, ev As Input.MouseButtonEventArgs)
                                                              ' Without Ctrl the click is left unhandled and
                                                              ' changes nothing here.
                                                              If (Input.Keyboard.Modifiers And Input.ModifierKeys.Control) = Input.ModifierKeys.Control Then
                                                                  track.IsMuted = Not track.IsMuted
                                                                  txtVolume.Foreground = If(track.IsMuted, Brushes.Red, Brushes.White)
                                                                  UpdateLiveAudioVolumes(track)
                                                                  btnSaveProject.IsEnabled = True
                                                                  ev.Handled = True
                                                              End If
                                                          End Sub
                Dim btnUp As New Button With {.Content = "▲", .Width = 20, .FontSize = 8}
                AddHandler btnUp.Click, Sub(s As Object, ev As RoutedEventArgs) stepVolume(1)
                Dim btnDown As New Button With {.Content = "▼", .Width = 20, .FontSize = 8}
                AddHandler btnDown.Click, Sub(s As Object, ev As RoutedEventArgs) stepVolume(-1)
                ' Right-docked children stack from the right edge in the order added: ▲ sits far
                ' right, then ▼, then the volume figure. The name added last fills what remains.
                DockPanel.SetDock(btnUp, Dock.Right)
                DockPanel.SetDock(btnDown, Dock.Right)
                DockPanel.SetDock(txtVolume, Dock.Right)
                row.Children.Add(btnUp)
                row.Children.Add(btnDown)
                row.Children.Add(txtVolume)
            End If

            If track.Type = TrackType.Text Then
                ' 右クリックメニュー: 一括テキスト (EditorWindow の lstBatchText) の読込と、このトラックの一括読み上げ
                Dim menuTextSource As New MenuItem With {.Header = "一括テキストファイルを読み込む"}
                AddHandler menuTextSource.Click, Sub(s As Object, ev As RoutedEventArgs)
                                                     Dim ofd As New Microsoft.Win32.OpenFileDialog With {.Filter = "テキストファイル (*.txt)|*.txt"}
                                                     ' ShowDialog returns Nullable(Of Boolean). Anything
                                                     ' but True, a cancel included, leaves the track
                                                     ' unchanged.
                                                     If ofd.ShowDialog() <> True Then Exit Sub
                                                     track.TextSourcePath = ofd.FileName
                                                     ' The selected item index is reset to 0 after
                                                     ' loading.
                                                     track.LoadTextItems()
                                                     track.LastTextSelectedIndex = 0
                                                     btnSaveProject.IsEnabled = True
                                                     ' TrackSelected → EditorWindow.UpdateBatchTextList がリストをすぐ表示する
                                                     SelectTrack(track.Index)
                                                 End Sub
                Dim menuBulkYomiage As New MenuItem With {.Header = "一括読み上げ"}
                AddHandler menuBulkYomiage.Click, Sub(s As Object, ev As RoutedEventArgs)
                                                      ' 一括生成はトラックフォルダへ {ClipID}Yomiage.mp3 を書き、SyncInternalAudio で再生に加える (Owner は EditorWindow)
                                                      Dim wnd As New TtsWindow(Nothing, IO.Path.Combine(projectFolderPath, track.TrackID.ToString()), -1, True) With {
                                                          .Owner = Window.GetWindow(Me),
                                                          .TargetTrack = track
                                                      }
                                                      wnd.ShowDialog()
                                                  End Sub
                header.ContextMenu = New ContextMenu()
                header.ContextMenu.Items.Add(menuTextSource)
                header.ContextMenu.Items.Add(menuBulkYomiage)
            End If

            ' The name is the last child, so it takes the remaining width and is cut with an
            ' ellipsis when it does not fit.
            row.Children.Add(New TextBlock With {.Text = track.Name, .Foreground = Brushes.White, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(4, 0, 0, 0), .TextTrimming = TextTrimming.CharacterEllipsis})
            header.Child = row

            ' クリックでトラック選択、上下ドラッグで並べ替え
            AddHandler header.MouseLeftButtonDown, AddressOf TrackHeader_MouseLeftButtonDown
            AddHandler header.MouseMove, AddressOf TrackHeader_MouseMove
            AddHandler header.MouseLeftButtonUp, AddressOf TrackHeader_MouseLeftButtonUp
            Return header
        End Function

        Private Sub UpdateTotalHeight()
            ' Only the extra tracks count; the video row is sized separately. Example: three
            ' tracks at 25 px give 75.
            currentTotalHeight = projectData.Tracks.Sum(Function(t) t.Height)
            trackHeadersPanel.Height = currentTotalHeight
            trackContentPanel.Height = currentTotalHeight
        End Sub

        ''' <summary>
        ''' IsTrackEnlarged に合わせてトラックの高さ (25 / 31.25) を揃え直す
        ''' </summary>
        Public Sub RefreshTrackHeights()
            RebuildTrackUI()
        End Sub

        Private Sub TimelineHeight_Click(sender As Object, e As RoutedEventArgs) Handles TimelineHeight.Click, btnToggleTimelineHeight.Click
            ' Q キーと同じ
            IsTrackEnlarged = Not IsTrackEnlarged
            RefreshTrackHeights()
        End Sub

        ''' <summary>
        ''' 行ごとのクリップ Canvas。キーは TrackIndex (-1 = 動画行)
        ''' </summary>
        Private Function GetClipCanvases() As Dictionary(Of Integer, Canvas)
            ' The video row's canvas has the fixed key -1. Each track canvas is keyed by the Index
            ' of the TrackInfo in its Tag, so a repeated index lets the later canvas win.
            Dim canvases As New Dictionary(Of Integer, Canvas) From {{-1, waveformCanvas}}
            For Each trackCanvas As Canvas In trackContentPanel.Children.OfType(Of Canvas)()
                canvases(CType(trackCanvas.Tag, TrackInfo).Index) = trackCanvas
            Next
            Return canvases
        End Function

        ''' <summary>
        ''' 全クリップのバー (Rectangle, Tag = クリップ) を表示範囲に合わせて配置し、内容でラベルを付ける
        ''' </summary>
        Public Sub UpdateAllClipLayouts()
            Dim width As Double = timelineContentGrid.ActualWidth
            ' Nothing is moved without a laid-out width or with a zero view length, which also
            ' keeps the divisions below away from zero.
            If width <= 0 OrElse currentViewDuration <= 0 Then Exit Sub
            Dim canvases As Dictionary(Of Integer, Canvas) = GetClipCanvases()

            ' 既存のバーは使い回す (ドラッグ中のバーのマウスキャプチャを切らないため)。ラベルは作り直す
            Dim oldBars As New Dictionary(Of TimelineClipBase, Rectangle)
            For Each cv As Canvas In canvases.Values
                ' ToList takes a snapshot, because labels are removed from Children while the loop
                ' runs.
                For Each el As FrameworkElement In cv.Children.OfType(Of FrameworkElement)().ToList()
                    ' Children whose Tag is not a clip, such as the waveform VisualHost, are left
                    ' alone.
                    If TypeOf el.Tag IsNot TimelineClipBase Then Continue For
                    If TypeOf el Is Rectangle Then
                        oldBars(CType(el.Tag, TimelineClipBase)) = CType(el, Rectangle)
                    Else
                        cv.Children.Remove(el)
                    End If
                Next
            Next

            For Each clip As TimelineClipBase In projectData.Clips
                Dim cv As Canvas = Nothing
                ' A clip whose TrackIndex has no canvas is skipped and gets no bar; any bar it had
                ' is removed at the end.
                If Not canvases.TryGetValue(clip.TrackIndex, cv) Then Continue For
                Dim bar As Rectangle = Nothing
                If oldBars.TryGetValue(clip, bar) Then
                    oldBars.Remove(clip)
                    ' The bar of a clip that moved to another track is moved to the new canvas
                    ' rather than rebuilt.
                    If bar.Parent IsNot cv Then
                        CType(bar.Parent, Canvas).Children.Remove(bar)
                        cv.Children.Add(bar)
                    End If
                Else
                    bar = New Rectangle With {.Tag = clip}
                    ' Handlers are attached only when a bar is created, so reused bars are not
                    ' subscribed twice.
                    AddHandler bar.MouseRightButtonDown, AddressOf ClipBar_MouseRightButtonDown
                    AddHandler bar.MouseLeftButtonUp, AddressOf ClipBar_MouseLeftButtonUp
                    cv.Children.Add(bar)
                End If

                ' Video row bars take the row grid's height, and track bars take their track's
                ' Height.
                Dim h As Double = If(clip.TrackIndex = -1, waveformTrackGrid.ActualHeight, projectData.Tracks(clip.TrackIndex).Height)
                Dim x As Double = TimeToX(clip.StartTime, width)
                Canvas.SetLeft(bar, x)
                ' Example: a 2 s clip in a 20 s view 800 px wide is 80 px. Very short clips stay
                ' at least 1 px wide.
                bar.Width = Math.Max(1.0, clip.Duration / currentViewDuration * width)
                bar.Height = h
                bar.Fill = GetClipBrush(clip)
                ' Selection shows as a 2 px yellow outline in place of the 1 px black one.
                bar.Stroke = If(clip.IsSelected, Brushes.Yellow, Brushes.Black)
                bar.StrokeThickness = If(clip.IsSelected, 2.0, 1.0)

                Dim label As New TextBlock With {
                    .Tag = clip,
                    .Text = GetClipLabel(clip),
                    .Foreground = Brushes.White,
                    .FontSize = 11,
                    .IsHitTestVisible = False,
                    .Width = Math.Max(0, bar.Width - 4),
                    .TextTrimming = TextTrimming.CharacterEllipsis
                }
                Canvas.SetLeft(label, x + 2)
                ' The label is centred for about 15 px of text. Example: a 25 px row gives top 5.
                ' Rows under 15 px pin it to the top.
                Canvas.SetTop(label, Math.Max(0, (h - 15) / 2))
                ' ZIndex 2 keeps labels above the waveform hosts at 1.
                Panel.SetZIndex(label, 2)
                cv.Children.Add(label)
            Next

            ' 消えたクリップのバーを外す
            For Each bar As Rectangle In oldBars.Values
                CType(bar.Parent, Canvas).Children.Remove(bar)
            Next
        End Sub

        ''' <summary>
        ''' 選択中クリップのバーのラベルを内容に合わせて書き直す
        ''' </summary>
        Public Sub UpdateSelectedClipsTimelineText()
            ' Only label text is rewritten; bar positions, sizes and colours are left as they are.
            For Each cv As Canvas In GetClipCanvases().Values
                For Each label As TextBlock In cv.Children.OfType(Of TextBlock)()
                    Dim clip As TimelineClipBase = TryCast(label.Tag, TimelineClipBase)
                    If clip IsNot Nothing AndAlso _selectedClips.Contains(clip) Then label.Text = GetClipLabel(clip)
                Next
            Next
        End Sub

        Private Function GetClipLabel(clip As TimelineClipBase) As String
            ' Missing text becomes empty. Carriage returns are dropped and line feeds become
            ' spaces, so a two-line text shows as one line.
            If TypeOf clip Is TextClip Then Return If(CType(clip, TextClip).Content.Text, "").Replace(vbCr, "").Replace(vbLf, " ")
            If TypeOf clip Is VideoClip Then
                Dim v As VideoClip = CType(clip, VideoClip)
                ' Solid-colour videos get a fixed label. Otherwise OriginalFilePath is preferred
                ' over FilePath when it is set.
                Return If(v.IsSolidColor, "単色", IO.Path.GetFileName(If(String.IsNullOrEmpty(v.OriginalFilePath), v.FilePath, v.OriginalFilePath)))
            End If
            If TypeOf clip Is AudioClip Then Return IO.Path.GetFileName(CType(clip, AudioClip).FilePath)
            If TypeOf clip Is ImageClip Then Return IO.Path.GetFileName(CType(clip, ImageClip).Content.OriginalFilePath)
            If TypeOf clip Is ShapeClip Then Return CType(clip, ShapeClip).Content.ShapeType.ToString()
            ' Any clip type not matched above gets this fixed label.
            Return "表"
        End Function

        Private Function GetClipBrush(clip As TimelineClipBase) As Brush
            If TypeOf clip Is TextClip Then Return Brushes.DarkOrange
            If TypeOf clip Is VideoClip Then Return Brushes.SteelBlue
            If TypeOf clip Is AudioClip Then Return Brushes.SeaGreen
            If TypeOf clip Is ImageClip Then Return Brushes.MediumPurple
            If TypeOf clip Is ShapeClip Then Return Brushes.Teal
            ' SlateGray is the colour for any clip type not matched above.
            Return Brushes.SlateGray
        End Function

        ''' <summary>
        ''' 動画行 (_waveformVisualHost) と音声トラック (各 Canvas の VisualHost) にクリップの WaveformData を描く
        ''' </summary>
        Private Sub DrawWaveform()
            Dim width As Double = timelineContentGrid.ActualWidth
            If width <= 0 OrElse currentViewDuration <= 0 Then Exit Sub
            ' One translucent white pen is frozen once and shared by every waveform in this pass.
            Dim wavePen As New Pen(New SolidColorBrush(Color.FromArgb(&HA0, &HFF, &HFF, &HFF)), 1.0)
            wavePen.Freeze()

            Dim videoVisual As New DrawingVisual()
            Using dc As DrawingContext = videoVisual.RenderOpen()
                For Each v As VideoClip In projectData.Clips.OfType(Of VideoClip)()
                    ' All video clips draw into one visual for the video row, at the height of the
                    ' row grid.
                    DrawClipWaveform(dc, wavePen, v.WaveformData, v.StartTime, v.Duration, v.SourceStartTime, waveformTrackGrid.ActualHeight, width)
                Next
            End Using
            _waveformVisualHost.RenderVisual = videoVisual

            For Each trackCanvas As Canvas In trackContentPanel.Children.OfType(Of Canvas)()
                Dim track As TrackInfo = CType(trackCanvas.Tag, TrackInfo)
                Dim trackVisual As New DrawingVisual()
                Using dc As DrawingContext = trackVisual.RenderOpen()
                    For Each a As AudioClip In projectData.Clips.OfType(Of AudioClip)()
                        ' Each audio track's visual takes only the audio clips whose TrackIndex
                        ' equals that track's Index.
                        If a.TrackIndex = track.Index Then DrawClipWaveform(dc, wavePen, a.WaveformData, a.StartTime, a.Duration, a.SourceStartTime, track.Height, width)
                    Next
                End Using
                trackCanvas.Children.OfType(Of VisualHost)().First().RenderVisual = trackVisual
            Next
        End Sub

        ''' <summary>
        ''' 1 クリップ分の波形。WaveformData は 1 秒 100 点のピーク値 (MediaEngine.CreateWaveformCacheAsync)
        ''' </summary>
        Private Sub DrawClipWaveform(dc As DrawingContext, pen As Pen, data As Short(), startTime As Double, duration As Double, sourceStart As Double, h As Double, width As Double)
            If data Is Nothing OrElse data.Length = 0 Then Return
            ' The pixel range is the floor of the start and the ceiling of the end, clamped to
            ' 0..width, so a partly visible clip draws only its visible part. Example: a clip from
            ' 5 to 15 s in a 10 s view starting at 10, width 500, gives x0 = 0 and x1 = 250.
            Dim x0 As Integer = CInt(Math.Min(width, Math.Max(0, Math.Floor(TimeToX(startTime, width)))))
            Dim x1 As Integer = CInt(Math.Max(0, Math.Min(width, Math.Ceiling(TimeToX(startTime + duration, width)))))
            Dim geo As New StreamGeometry()
            Using gc As StreamGeometryContext = geo.Open()
                For px As Integer = x0 To x1 - 1
                    ' この 1px に入る波形データの範囲のピーク
                    Dim i0 As Integer = CInt((currentViewStartTime + px / width * currentViewDuration - startTime + sourceStart) * 100)
                    Dim i1 As Integer = CInt((currentViewStartTime + (px + 1) / width * currentViewDuration - startTime + sourceStart) * 100)
                    Dim peak As Integer = 0
                    ' At least sample i0 is read even when a pixel spans less than one sample.
                    ' When i0 is past the end of the data the loop does not run and the peak stays
                    ' 0.
                    For i As Integer = Math.Max(0, i0) To Math.Min(data.Length - 1, Math.Max(i0, i1 - 1))
                        peak = Math.Max(peak, Math.Abs(CInt(data(i))))
                    Next
                    ' Peaks are scaled against 32767, so a full-scale peak spans the whole row.
                    ' Example: peak 16384 in a 25 px row gives amp about 6.25, a line from about
                    ' 6.25 to 18.75.
                    Dim amp As Double = peak / 32767.0 * h / 2
                    ' Each column is its own unfilled, open figure, offset by half a pixel so the
                    ' 1 px line sits on pixel centres.
                    gc.BeginFigure(New Point(px + 0.5, h / 2 - amp), False, False)
                    gc.LineTo(New Point(px + 0.5, h / 2 + amp), True, False)
                Next
            End Using
            geo.Freeze()
            dc.DrawGeometry(Nothing, pen, geo)
        End Sub

        ''' <summary>
        ''' timeRulerScrollCanvas に表示範囲 (currentViewStartTime ～ +currentViewDuration) の目盛りと時刻を描く
        ''' </summary>
        Private Sub DrawTimeRuler()
            Dim width As Double = timelineContentGrid.ActualWidth
            If width <= 0 OrElse currentViewDuration <= 0 Then Exit Sub
            ' The ruler host is created on first use and reused on every later draw.
            Dim host As VisualHost = timeRulerScrollCanvas.Children.OfType(Of VisualHost)().FirstOrDefault()
            If host Is Nothing Then
                host = New VisualHost With {.IsHitTestVisible = False}
                timeRulerScrollCanvas.Children.Add(host)
            End If

            ' 主目盛りは 80px 以上空く最小の間隔、その 1/5 ごとに小目盛り
            Dim steps As Double() = {0.01, 0.02, 0.05, 0.1, 0.2, 0.5, 1, 2, 5, 10, 15, 30, 60, 120, 300, 600, 900, 1800, 3600, 7200, 14400, 43200}
            ' The first step giving at least 80 px is chosen, or 43200 if none does. Example: a 20
            ' s view at 800 px needs 2 s or more, so 2 s is picked and minor ticks fall every 0.4
            ' s.
            Dim majorStep As Double = steps.Where(Function(s) s / currentViewDuration * width >= 80).DefaultIfEmpty(43200).First()
            Dim minorStep As Double = majorStep / 5
            Dim h As Double = timeRulerScrollCanvas.ActualHeight
            Dim tickPen As New Pen(Brushes.Gray, 1.0)
            tickPen.Freeze()

            Dim dv As New DrawingVisual()
            Using dc As DrawingContext = dv.RenderOpen()
                ' Counting starts at the last minor tick at or before the view start and runs
                ' through the view end. Every fifth tick, counted from time 0, lands on a multiple
                ' of majorStep and is a major tick.
                Dim n As Long = CLng(Math.Floor(currentViewStartTime / minorStep))
                While n * minorStep <= currentViewStartTime + currentViewDuration
                    Dim t As Double = n * minorStep
                    Dim x As Double = TimeToX(t, width)
                    If n Mod 5 = 0 Then
                        dc.DrawLine(tickPen, New Point(x, 0), New Point(x, h))
                        ' Labels show hundredths only when the major step is under one second.
                        Dim ft As New FormattedText(TimeSpan.FromSeconds(t).ToString(If(majorStep < 1, "h\:mm\:ss\.ff", "h\:mm\:ss")), CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface("Segoe UI"), 10, Brushes.LightGray, 1.0)
                        dc.DrawText(ft, New Point(x + 2, 0))
                    Else
                        ' Minor ticks cover only the lower 40 percent of the ruler height.
                        dc.DrawLine(tickPen, New Point(x, h * 0.6), New Point(x, h))
                    End If
                    n += 1
                End While
            End Using
            host.RenderVisual = dv
        End Sub

        ''' <summary>
        ''' 最後に選択したクリップの両端にクリップ開始・終了のインジケーターを置く
        ''' </summary>
        Private Sub UpdateClipRangeIndicators()
            Dim width As Double = timelineContentGrid.ActualWidth
            Dim lastSelected As TimelineClipBase = _selectedClips.LastOrDefault()
            ' Both markers hide when nothing is selected or when the view has no width or no
            ' length.
            If lastSelected Is Nothing OrElse width <= 0 OrElse currentViewDuration <= 0 Then
                clipStartIndicator.Visibility = Visibility.Hidden
                clipEndIndicator.Visibility = Visibility.Hidden
                Exit Sub
            End If
            ' The markers are not clamped, so an edge outside the view is placed beyond the
            ' ruler's visible area.
            clipStartTransform.X = TimeToX(lastSelected.StartTime, width)
            clipEndTransform.X = TimeToX(lastSelected.StartTime + lastSelected.Duration, width)
            clipStartIndicator.Visibility = Visibility.Visible
            clipEndIndicator.Visibility = Visibility.Visible
        End Sub

        Private Sub OnSizeChanged(sender As Object, e As SizeChangedEventArgs)
            ' Every size change goes through the throttled draw path, so a stream of resize events
            ' does not pile up draws.
            DrawAllClips(False)
        End Sub

        Private Sub OnTrackPanelSizeChanged(sender As Object, e As SizeChangedEventArgs)
            DrawAllClips(False)
        End Sub

#End Region

#Region "ルーラー操作 (上段ドラッグでスクロール、下段ドラッグで拡大縮小、クリックでシーク)"

        Private Sub TimeRuler_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles timeRulerZoomCanvas.MouseLeftButtonDown, timeRulerScrollCanvas.MouseLeftButtonDown
            ' The press saves its point, view length and start time, so each move is measured from
            ' the press rather than from the previous move. Only the ruler that was pressed sets
            ' its mode.
            isRulerDragging = True
            isRulerZooming = (sender Is timeRulerZoomCanvas)
            isRulerScrolling = (sender Is timeRulerScrollCanvas)
            rulerDragStartPoint = e.GetPosition(timelineContentGrid)
            rulerDragStartDuration = currentViewDuration
            rulerDragStartStartTime = currentViewStartTime
            ' Capturing the mouse keeps move and release events coming after the pointer leaves
            ' the ruler.
            CType(sender, UIElement).CaptureMouse()
            e.Handled = True
        End Sub

        Private Sub TimeRuler_MouseMove(sender As Object, e As Input.MouseEventArgs) Handles timeRulerZoomCanvas.MouseMove, timeRulerScrollCanvas.MouseMove
            If Not isRulerDragging Then Exit Sub
            Dim width As Double = timelineContentGrid.ActualWidth
            Dim dx As Double = e.GetPosition(timelineContentGrid).X - rulerDragStartPoint.X
            ' クリックとドラッグを分ける (わずかな動きでは表示範囲を変えない)
            If width <= 0 OrElse Math.Abs(dx) < SystemParameters.MinimumHorizontalDragDistance Then Exit Sub

            If isRulerZooming Then
                ' 右へ 100px で 2 倍に拡大、左で縮小。押した位置の時刻を固定する (ホイールと同じ 0.01 ～ 86400 秒)
                Dim ratio As Double = rulerDragStartPoint.X / width
                Dim newDuration As Double = Math.Min(86400, Math.Max(0.01, rulerDragStartDuration * Math.Pow(2, -dx / 100)))
                ' The time under the press point stays fixed unless the start would fall below 0.
                ' Example: press at 25 percent of a 20 s view starting at 0 and drag right 100 px.
                ' The duration becomes 10 and the start 0 + 5 - 2.5 = 2.5, so 5 s is still at 25
                ' percent.
                currentViewStartTime = Math.Max(0, rulerDragStartStartTime + ratio * rulerDragStartDuration - ratio * newDuration)
                currentViewDuration = newDuration
            ElseIf isRulerScrolling Then
                ' 掴んだ時刻がマウスについてくる
                currentViewStartTime = Math.Max(0, rulerDragStartStartTime - dx / width * rulerDragStartDuration)
            End If
            DrawAllClips(False)
        End Sub

        Private Sub TimeRuler_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles timeRulerZoomCanvas.MouseLeftButtonUp, timeRulerScrollCanvas.MouseLeftButtonUp
            If Not isRulerDragging Then Exit Sub
            Dim pos As System.Windows.Point = e.GetPosition(timelineContentGrid)
            Dim width As Double = timelineContentGrid.ActualWidth
            ' The flags are cleared before the click test, so any release ends the drag.
            isRulerDragging = False
            isRulerZooming = False
            isRulerScrolling = False
            CType(sender, UIElement).ReleaseMouseCapture()

            ' 動かさずに離したらその位置へ再生カーソルを移動 (MovePlayheadFrames と同じ更新)
            If Math.Abs(pos.X - rulerDragStartPoint.X) < SystemParameters.MinimumHorizontalDragDistance AndAlso width > 0 Then
                currentPlayheadTime = SnapToFrame(Math.Max(0.0, currentViewStartTime + pos.X / width * currentViewDuration))
                UpdatePlayheadVisualPosition()
                RaiseEvent RenderRequested(Me, EventArgs.Empty)
            End If
            e.Handled = True
        End Sub

#End Region

#Region "トラックの選択・並べ替え・追加"

        ''' <summary>
        ''' トラックを選択する (-1 = 動画トラック)。F4/F5 のジャンプはこのトラックのクリップを使う
        ''' </summary>
        Private Sub SelectTrack(index As Integer)
            ' The active index is stored before the event fires, so TrackSelected handlers already
            ' see the new selection.
            _activeTrackIndex = index
            videoTrackHeaderBorder.Background = GetTrackHeaderBrush(index = -1)
            For Each header As Border In trackHeadersPanel.Children.OfType(Of Border)()
                ' Each header's colour is recomputed from the Index of its TrackInfo, so only the
                ' matching header is shown as active.
                header.Background = GetTrackHeaderBrush(CType(header.Tag, TrackInfo).Index = index)
            Next
            ' -1 maps to the VideoTrack object. Any other index must be a valid position in
            ' Tracks.
            RaiseEvent TrackSelected(If(index = -1, projectData.VideoTrack, projectData.Tracks(index)))
        End Sub

        Private Sub VideoTrackHeader_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
            SelectTrack(-1)
        End Sub

        Private Sub TrackHeader_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
            Dim header As Border = CType(sender, Border)
            SelectTrack(CType(header.Tag, TrackInfo).Index)
            ' ドラッグでの並べ替えに備える
            _draggedTrackHeader = header
            _trackDragStartPoint = e.GetPosition(trackHeadersPanel)
            header.CaptureMouse()
            e.Handled = True
        End Sub

        Private Sub TrackHeader_MouseMove(sender As Object, e As Input.MouseEventArgs)
            If _draggedTrackHeader Is Nothing OrElse _isDraggingTrack Then Exit Sub
            ' A drag starts only once vertical movement reaches the system drag distance, and the
            ' header is dimmed at that point.
            If Math.Abs(e.GetPosition(trackHeadersPanel).Y - _trackDragStartPoint.Y) >= SystemParameters.MinimumVerticalDragDistance Then
                _isDraggingTrack = True
                _draggedTrackHeader.Opacity = 0.5
            End If
        End Sub

        Private Sub TrackHeader_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
            If _draggedTrackHeader Is Nothing Then Exit Sub
            Dim track As TrackInfo = CType(_draggedTrackHeader.Tag, TrackInfo)
            _draggedTrackHeader.Opacity = 1.0
            _draggedTrackHeader.ReleaseMouseCapture()
            _draggedTrackHeader = Nothing
            ' A release without a drag ends here, after the header has been restored and released.
            If Not _isDraggingTrack Then Exit Sub
            _isDraggingTrack = False

            ' 離した位置のトラック番号 (上下にはみ出したら先頭・末尾)
            Dim y As Double = e.GetPosition(trackHeadersPanel).Y
            ' Dropping below all tracks targets the last index. Example: with heights 25, 25 and
            ' 25, a drop at y = 60 gives index 2 and y = 30 gives index 1.
            Dim newIndex As Integer = projectData.Tracks.Count - 1
            Dim bottom As Double = 0
            For i As Integer = 0 To projectData.Tracks.Count - 1
                bottom += projectData.Tracks(i).Height
                If y < bottom Then newIndex = i : Exit For
            Next
            If newIndex = track.Index Then Exit Sub

            ' 並べ替え後も各クリップが自分のトラックに残るよう TrackIndex を付け替える
            Dim oldOrder As List(Of TrackInfo) = projectData.Tracks.ToList()
            projectData.Tracks.Move(track.Index, newIndex)
            For Each clip As TimelineClipBase In projectData.Clips
                ' Video row clips keep -1.
                If clip.TrackIndex >= 0 Then clip.TrackIndex = projectData.Tracks.IndexOf(oldOrder(clip.TrackIndex))
            Next
            If _activeTrackIndex >= 0 Then _activeTrackIndex = projectData.Tracks.IndexOf(oldOrder(_activeTrackIndex))

            ' RebuildTrackUI rewrites every Index from the new order before the layer rebuild and
            ' the render are requested.
            RebuildTrackUI()
            btnSaveProject.IsEnabled = True
            RaiseEvent RequestLayerRebuild()
            RaiseEvent RenderRequested(Me, EventArgs.Empty)
        End Sub

        Private Function GetClipsOfActiveTrack() As List(Of TimelineClipBase)
            ' Returns the clips of the active track in start order; with -1 these are the video
            ' row clips.
            Return projectData.Clips.Where(Function(c) c.TrackIndex = _activeTrackIndex).OrderBy(Function(c) c.StartTime).ToList()
        End Function

        ''' <summary>
        ''' 再生カーソルをクリップの先頭へ移動する (MovePlayheadFrames と同じ更新)
        ''' </summary>
        Private Sub MovePlayheadToClip(c As TimelineClipBase)
            ' The clip start is snapped to a frame before the playhead moves there.
            currentPlayheadTime = SnapToFrame(c.StartTime)
            UpdatePlayheadVisualPosition()
            RaiseEvent RenderRequested(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' 同じ種類のトラックの連番 (トラック名用)
        ''' </summary>
        Private Function GetNextTrackSequenceNumber(t As TrackType) As Integer
            ' Only existing tracks of the type are counted. Example: two text tracks give 3. Names
            ' already in use are not checked.
            Return projectData.Tracks.Where(Function(track) track.Type = t).Count() + 1
        End Function

        ''' <summary>
        ''' 使われていない TrackID (トラックフォルダ名)
        ''' </summary>
        Private Function GetNextAvailableTrackID() As Integer
            ' Returns one above the highest TrackID, or 1 when there are no tracks, so no ID in
            ' use is handed out again.
            Return projectData.Tracks.Select(Function(t) t.TrackID).DefaultIfEmpty(0).Max() + 1
        End Function

        Private Sub BtnAddTextTrack_Click(sender As Object, e As RoutedEventArgs) Handles btnAddTextTrack.Click
            ' Adding a track is ignored in individual selection mode; the preset menu items check
            ' the same flag.
            If Not IsIndividualSelectionMode Then
                InsertNewTrack(TrackType.Text)
            End If
        End Sub

        ''' <summary>
        ''' 起動時設定 (PresetNameWindow の「起動時設定として保存」= textpreset\default.dat) を既定にしたテキストトラック
        ''' </summary>
        Private Sub MenuAddDefaultTrack_Click(sender As Object, e As RoutedEventArgs) Handles menuAddDefaultTrack.Click
            If Not IsIndividualSelectionMode Then
                ' The default preset is read from the textpreset folder under the application's
                ' base directory.
                AddPresetTextTrack(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "textpreset", "default.dat"))
            End If
        End Sub

        ''' <summary>
        ''' 選んだプリセットを既定にしたテキストトラック
        ''' </summary>
        Private Sub MenuAddPresetTrack_Click(sender As Object, e As RoutedEventArgs) Handles menuAddPresetTrack.Click
            If IsIndividualSelectionMode Then Exit Sub
            Dim presetWindow As New PresetNameWindow(PresetNameWindow.PresetMode.Load) With {.Owner = Window.GetWindow(Me)}
            ' Only an explicit True from the dialog adds the track.
            If presetWindow.ShowDialog() = True Then
                AddPresetTextTrack(presetWindow.SelectedPresetPath)
            End If
        End Sub

        ''' <summary>
        ''' 新しいテキストクリップは TrackInfo.DefaultTextSetting から始まる
        ''' </summary>
        Private Sub AddPresetTextTrack(presetPath As String)
            ' The track is inserted first, then given its preset path and default text settings.
            Dim newTrack As TrackInfo = InsertNewTrack(TrackType.Text)
            newTrack.PresetPath = presetPath
            newTrack.DefaultTextSetting = LoadTextPreset(presetPath)
        End Sub

#End Region
    End Class

End Namespace
