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

        Friend Sub GetClipMetrics(ByVal c As VisualClip, ByRef cx As Double, ByRef cy As Double, ByRef hw As Double, ByRef hh As Double, Optional targetSlot As Integer = -1)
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
                Dim textRect As Rect = obj.CachedActualBounds
                Dim totalDecorSize As Double = 0
                For Each deco As DecorationLayer In obj.Decorations
                    ' Layers are summed only up to the first one whose Type is 0; layers after it
                    ' do not enlarge the box. Example: sizes 4 and 6 before a Type 0 layer inflate
                    ' each side by 10, so the width grows by 20.
                    If deco.Type = 0 Then Exit For
                    totalDecorSize += deco.Size
                Next
                Dim textWithDeco As Rect = textRect
                textWithDeco.Inflate(totalDecorSize, totalDecorSize)
                Dim inflatedRect As Rect = textWithDeco
                Dim baseSettings As AppClipboard.TelopBaseSettings = obj.BaseSettings
                If baseSettings.IsVisible Then
                    Dim borderThick As Double = baseSettings.BorderThickness
                    Dim shapeParam As Double = baseSettings.ShapeOption
                    Dim baseRect As New Rect(textWithDeco.Left - baseSettings.PaddingLeft, textWithDeco.Top - baseSettings.PaddingTop, textWithDeco.Width + baseSettings.PaddingLeft + baseSettings.PaddingRight, textWithDeco.Height + baseSettings.PaddingTop + baseSettings.PaddingBottom)
                    Select Case baseSettings.Shape
                        Case AppClipboard.TelopBaseShape.Rectangle, AppClipboard.TelopBaseShape.RoundedRectangle
                            baseRect.Inflate(borderThick, borderThick)
                        Case AppClipboard.TelopBaseShape.TopBottomBorder
                            baseRect = New Rect(baseRect.Left, baseRect.Top - borderThick, baseRect.Width, baseRect.Height + (borderThick * 2))
                        Case AppClipboard.TelopBaseShape.Parallelogram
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
                    inflatedRect = baseRect
                End If
                ' contentArea is what gets aligned to the frame, and baseArea is what gets sized
                ' and centred. They differ only when the base is visible but
                ' IsLayoutIncludingDecoration is false; then the text box is aligned and the base
                ' extends past it.
                Dim contentArea As Rect = If(obj.IsLayoutIncludingDecoration AndAlso baseSettings.IsVisible, inflatedRect, textWithDeco)
                Dim baseArea As Rect = If(baseSettings.IsVisible, inflatedRect, textWithDeco)
                hw = baseArea.Width / 2.0
                hh = baseArea.Height / 2.0
                Dim posX As Double = 0.0
                Select Case obj.HorizontalAlignment
                    Case System.Windows.HorizontalAlignment.Left : posX = -contentArea.Left
                    ' Centre alignment moves the content's midpoint to the frame centre. Example:
                    ' content spanning 100..300 gives posX = 960 - 200 = 760.
                    Case System.Windows.HorizontalAlignment.Center : posX = (1920.0 / 2.0) - ((contentArea.Left + contentArea.Right) / 2.0)
                    Case System.Windows.HorizontalAlignment.Right : posX = 1920.0 - contentArea.Right
                End Select
                Dim posY As Double = 0.0
                Select Case obj.VerticalAlignment
                    Case System.Windows.VerticalAlignment.Top : posY = -contentArea.Top
                    Case System.Windows.VerticalAlignment.Center : posY = (1080.0 / 2.0) - ((contentArea.Top + contentArea.Bottom) / 2.0)
                    Case System.Windows.VerticalAlignment.Bottom : posY = 1080.0 - contentArea.Bottom
                End Select
                cx = posX + (obj.AdjustPosition.X) + ((baseArea.Left + baseArea.Right) / 2.0)
                cy = posY + (obj.AdjustPosition.Y) + ((baseArea.Top + baseArea.Bottom) / 2.0)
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
                cx = c.Position.X : cy = c.Position.Y
            ElseIf TypeOf c Is TableClip Then
                Dim tc As TableClip = CType(c, TableClip)
                Dim tbl As TableObject = tc.Content
                Dim dataW As Double = 0.0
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
                If Not String.IsNullOrEmpty(tbl.TitleCell.Text) Then
                    Dim t = tbl.TitleCell
                    Dim ft As New FormattedText(t.Text, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface(t.FontFamily, FontStyles.Normal, FontWeights.Normal, FontStretches.Normal), t.FontSize, Brushes.Black, 1.0)
                    Dim tw As Double = ft.WidthIncludingTrailingWhitespace
                    Dim th As Double = ft.Height
                    Dim tx As Double = 0
                    Dim ty As Double = 0
                    Select Case t.VerticalAlignment
                        Case System.Windows.VerticalAlignment.Top
                            ty = -th - 5
                            Select Case t.HorizontalAlignment
                                Case TextAlignment.Right : tx = dataW - tw
                                Case TextAlignment.Center : tx = (dataW - tw) / 2
                            End Select
                        Case System.Windows.VerticalAlignment.Bottom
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
                w = CType(c, ImageClip).Content.Width : h = CType(c, ImageClip).Content.Height
                cx = c.Position.X : cy = c.Position.Y : hw = w / 2.0 : hh = h / 2.0
            ElseIf TypeOf c Is VideoClip Then
                w = CType(c, VideoClip).Width : h = CType(c, VideoClip).Height
                cx = c.Position.X : cy = c.Position.Y : hw = w / 2.0 : hh = h / 2.0
            End If
            ' Crop values are in the asset's original pixels and are scaled to the displayed size.
            ' Example: a 1000 px original shown 500 wide (scale 0.5) with CropLeft 100 and
            ' CropRight 300 keeps 600 source px, so hw = 150 and the centre moves by (100 - 300) *
            ' 0.5 / 2 = -50.
            If IsCropMode AndAlso (TypeOf c Is VideoClip OrElse TypeOf c Is ImageClip) Then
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

        Private Sub UpdatePointsArray(ByVal c As VisualClip, cx As Double, cy As Double, hw As Double, hh As Double, rad As Double)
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

        Private Sub RenderImageToD2D(ByVal slot As Integer, ByVal clip As ImageClip, ByVal fadeMult As Double)
            Dim img As ImageObject = clip.Content
            ' The id comes from the path string, so the same path gives the same id within a run.
            Dim assetId As Integer = img.FilePath.GetHashCode()

            Dim bitmapSource As BitmapSource = ImageRenderer.GetImageSource(img.FilePath)
            If bitmapSource IsNot Nothing Then
                Dim bpp As Integer = bitmapSource.Format.BitsPerPixel \ 8
                Dim w As Integer = bitmapSource.PixelWidth
                Dim h As Integer = bitmapSource.PixelHeight
                ' Stride is width times bytes per pixel with no row padding, and the buffer is
                ' sized to match.
                Dim stride As Integer = w * bpp
                Dim pixelBytes(h * stride - 1) As Byte
                bitmapSource.CopyPixels(pixelBytes, stride, 0)

                ' The buffer is pinned so the address handed to the engine stays fixed until Free.
                ' The pointer is valid only during DrawImageFrame.
                Dim handle As GCHandle = GCHandle.Alloc(pixelBytes, GCHandleType.Pinned)

                Dim asset As MediaAsset = projectData.MediaAssets.FirstOrDefault(Function(a) a.FilePath = img.FilePath)


                Dim scaleX As Double = 1.0
                Dim scaleY As Double = 1.0
                ' Without a matching asset of known width nothing is drawn, though the pixels are
                ' still copied and released.
                If asset IsNot Nothing AndAlso asset.OriginalWidth > 0 Then
                    scaleX = w / asset.OriginalWidth
                    scaleY = h / asset.OriginalHeight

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

        Public Sub UpdateWakuOnly()
            Dim overlayVisual As Visual = Nothing

            ' During playback, or with nothing selected, the event still fires with a Nothing
            ' overlay, which clears any earlier frame.
            If Not isMediaPlaying AndAlso _selectedClips.Count > 0 Then
                Dim drawingVisual As New DrawingVisual()
                Using dc As DrawingContext = drawingVisual.RenderOpen()
                    Dim selectionPen As New Pen(Brushes.White, 9.0) : selectionPen.Freeze()
                    Dim evenPen As New Pen(Brushes.Red, 5.0) : evenPen.Freeze()
                    Dim oddPen As New Pen(Brushes.LimeGreen, 5.0) : oddPen.Freeze()

                    Dim frontBrush = If(IsIndividualSelectionMode, Brushes.Red, Brushes.White)
                    Dim backBrush = If(IsCropMode, Brushes.Orange, Brushes.Black)

                    Dim framePen1 As New Pen(backBrush, 2.0) With {.DashStyle = New DashStyle({4, 6}, 0)} : framePen1.Freeze()
                    Dim framePen2 As New Pen(frontBrush, 2.0) With {.DashStyle = New DashStyle({6, 6}, 6)} : framePen2.Freeze()
                    Dim crosshairPen1 As New Pen(Brushes.White, 1.0) : crosshairPen1.Freeze()
                    Dim crosshairPen2 As New Pen(Brushes.Black, 3.0) : crosshairPen2.Freeze()
                    Dim charBackPen As New Pen(Brushes.DarkGreen, 2.0) With {.DashStyle = New DashStyle({4, 4}, 0)} : charBackPen.Freeze()
                    Dim charFrontPen As New Pen(Brushes.LightGreen, 2.0) With {.DashStyle = New DashStyle({4, 4}, 4)} : charFrontPen.Freeze()

                    For Each clip As TimelineClipBase In _selectedClips
                        Dim vc = TryCast(clip, VisualClip)
                        If vc IsNot Nothing Then
                            Dim cx As Double, cy As Double, hw As Double, hh As Double
                            Call GetClipMetrics(vc, cx, cy, hw, hh)
                            Dim rot As Double = vc.Rotation
                            Dim tObj As TextObject = Nothing
                            ' ConcentratedLines frames are always drawn unrotated.
                            If TypeOf vc Is ShapeClip AndAlso DirectCast(vc, ShapeClip).Content.ShapeType = ShapeType.ConcentratedLines Then
                                rot = 0.0
                            End If

                            Dim cFrame1 As Pen
                            Dim cFrame2 As Pen

                            Dim mainForm = TryCast(Window.GetWindow(Me), EditorWindow)

                            If TypeOf vc Is TextClip Then
                                Dim tc As TextClip = CType(vc, TextClip)
                                If mainForm._currentEditIndex = 0 OrElse mainForm._currentEditIndex = 299 Then   ' 登場時または退場時の場合
                                    tObj = tc.AllContents(mainForm._currentEditIndex)
                                Else
                                    tObj = tc.GetInterpolatedState(currentPlayheadTime).Item1
                                End If

                                ' Text frames follow the rotation of the active text state, not
                                ' the clip's Rotation.
                                rot = tObj.Rotation
                            End If

                            UpdatePointsArray(vc, cx, cy, hw, hh, rot * Math.PI / 180.0)
                            cFrame1 = New Pen(If(IsCropMode, Brushes.Orange, Brushes.Black), 2.0) With {.DashStyle = New DashStyle({4, 6}, 0)}
                            cFrame2 = New Pen(If(IsIndividualSelectionMode, Brushes.Red, Brushes.White), 2.0) With {.DashStyle = New DashStyle({6, 6}, 6)}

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

                            If isClipLocked Then
                                cFrame1 = New Pen(Brushes.Goldenrod, 2.0) With {.DashStyle = New DashStyle({2, 2}, 0)}
                                cFrame2 = New Pen(Brushes.DarkCyan, 2.0) With {.DashStyle = New DashStyle({2, 2}, 2)}
                            Else
                                cFrame1 = New Pen(If(IsCropMode, Brushes.Orange, Brushes.Black), 2.0) With {.DashStyle = New DashStyle({4, 6}, 0)}
                                cFrame2 = New Pen(If(IsIndividualSelectionMode, Brushes.Red, Brushes.White), 2.0) With {.DashStyle = New DashStyle({6, 6}, 6)}
                            End If
                            cFrame1.Freeze() : cFrame2.Freeze()

                            ' A waku of 2 or more draws no frames, and only 0 adds the entry and
                            ' exit guides.
                            If waku < 2 Then
                                ' The end time is exclusive: a clip is framed from StartTime up
                                ' to, but not including, StartTime + Duration.
                                If currentPlayheadTime >= vc.StartTime AndAlso currentPlayheadTime < vc.StartTime + vc.Duration Then

                                    If TypeOf vc Is TextClip AndAlso String.IsNullOrEmpty(tObj.Text) Then
                                    Else
                                        If waku = 0 AndAlso TypeOf vc Is TextClip Then
                                            Dim tc As TextClip = TryCast(vc, TextClip)
                                            ' The exit guide (green) and entry guide (red) show
                                            ' where the text sits in slots 299 and 0. Each is
                                            ' drawn over a wider white stroke so it stays visible
                                            ' on any background.
                                            If tc IsNot Nothing AndAlso tc.AnimOutEasing <> AnimEasing.None AndAlso tc.AnimOutDuration > 0 AndAlso tc.AllContents.ContainsKey(299) Then
                                                Dim exOutCx As Double, exOutCy As Double, exOutHw As Double, exOutHh As Double
                                                GetClipMetrics(tc, exOutCx, exOutCy, exOutHw, exOutHh, 299)
                                                Dim exOutRad As Double = tc.AllContents(299).Rotation * Math.PI / 180.0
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
                overlayVisual = drawingVisual
            End If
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
            dc.DrawGeometry(Nothing, backPen, geo)
            dc.DrawGeometry(Nothing, frontPen, geo)
        End Sub

        ''' <summary>
        ''' Same corner math as UpdatePointsArray, but written into the caller's four-point array,
        ''' leaving the clip untouched.
        ''' </summary>
        Private Sub CalculateTransformedPoints(ByRef pts As Point(), cx As Double, cy As Double, hw As Double, hh As Double, rad As Double)
            Dim cos As Double = Math.Cos(rad)
            Dim sin As Double = Math.Sin(rad)
            Dim localPts As Point() = {New Point(-hw, -hh), New Point(hw, -hh), New Point(-hw, hh), New Point(hw, hh)}
            For i As Integer = 0 To 3
                pts(i) = New Point(cx + (localPts(i).X * cos - localPts(i).Y * sin), cy + (localPts(i).X * sin + localPts(i).Y * cos))
            Next
        End Sub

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
                    Dim centerX As Single = ch.ExportAbsPosX + ch.ExportAbsCenterX
                    Dim centerY As Single = ch.ExportAbsPosY + ch.ExportAbsCenterY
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
                        Dim rx As Double = (locPts(i).X * chCos - locPts(i).Y * chSin)
                        Dim ry As Double = (locPts(i).X * chSin + locPts(i).Y * chCos)
                        Dim cRotX As Double = centerX + rx
                        Dim cRotY As Double = centerY + ry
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
            Finally
                Me.Dispatcher.BeginInvoke(Sub()
                                              _isProcessingTimelineDraw = False
                                              If _needsSubsequentTimelineDraw Then
                                                  DrawAllClips(False)
                                              End If
                                          End Sub, DispatcherPriority.ApplicationIdle)
            End Try
        End Sub
        Private Sub DrawAllClipsInternal()
            DrawWaveform()
            DrawTimeRuler()

            UpdateAllTextClipLayouts()
            UpdateClipRangeIndicators()
            UpdatePlayheadVisualPosition()
        End Sub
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
                totalDuration = videoClips.Max(Function(v) v.StartTime + v.Duration)
            End If
            Dim currentTimeFormatted As TimeSpan = TimeSpan.FromSeconds(currentPlayheadTime)
            Dim totalDurationFormatted As TimeSpan = TimeSpan.FromSeconds(totalDuration)
            ' The hh specifier shows only the hours component, so lengths of 24 hours or more drop
            ' the days.
            txtTimelineTimeDisplay.Text = $"{currentTimeFormatted:hh\:mm\:ss\.fff} / {totalDurationFormatted:hh\:mm\:ss\.fff}"
            ' The length shown is that of the last selected clip.
            Dim lastselected As TimelineClipBase = _selectedClips.LastOrDefault
            If lastselected IsNot Nothing Then
                Dim clipDurationFormatted As TimeSpan = TimeSpan.FromSeconds(lastselected.Duration)
                txtVideoFrameInfo_Timeline.Text = $"クリップ長 {clipDurationFormatted:hh\:mm\:ss\.fff}"
            Else
                txtVideoFrameInfo_Timeline.Text = ""
            End If
        End Sub
    End Class

End Namespace
