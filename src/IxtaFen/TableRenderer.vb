' Draws a table object in one of two ways. Render paints it into a WPF DrawingVisual in fixed
' layers, each over the last: title, cell backgrounds, cell images, borders, cell text, then the
' selection highlight. DrawToD2D packs the same table into one unmanaged buffer and passes its
' pointer to MediaEngine.DrawTableLayer. The buffer holds a header, column widths, row heights,
' one record per cell, then a null-separated UTF-16 string block. Both methods place cells by
' cumulative column widths and row heights, offset by the table position. DrawToD2D also reads and
' adds to the shared MediaEngine.SentImageIDs set, so an image whose ID is already in that set is
' sent without pixel data.
Imports System.Windows.Media
Imports System.Windows
Imports System.Globalization
Namespace IxtaFen
Public Class TableRenderer

    ''' <summary>
    ''' Builds cumulative edge arrays once and reuses them in every layer. Cells whose row or column
    ''' index is outside the width and height lists are skipped in every layer. The returned
    ''' DrawingVisual holds everything drawn while the context was open.
    ''' </summary>
    Public Function Render(table As TableObject, drawHighlight As Boolean) As Visual
        Dim drawingVisual As New DrawingVisual()

        Using dc As DrawingContext = drawingVisual.RenderOpen()

            Dim originX As Double = table.Position.X
            Dim originY As Double = table.Position.Y
            Dim cols As Integer = table.ColumnWidths.Count
            Dim rows As Integer = table.RowHeights.Count

            ' The array has cols+1 entries so colX(c+1) is the right edge of column c. For
            ' example, widths 50 and 80 give colX = {0, 50, 130} and a totalWidth of 130. With no
            ' columns, colX(0) and totalWidth are both 0.
            Dim colX(cols) As Double
            Dim currentX As Double = 0
            For c = 0 To cols - 1
                colX(c) = currentX
                currentX += table.ColumnWidths(c)
            Next
            colX(cols) = currentX
            Dim totalWidth As Double = currentX

            ' Same scheme as colX for rows, so rowY(rows) equals totalHeight.
            Dim rowY(rows) As Double
            Dim currentY As Double = 0
            For r = 0 To rows - 1
                rowY(r) = currentY
                currentY += table.RowHeights(r)
            Next
            rowY(rows) = currentY
            Dim totalHeight As Double = currentY

            ' --- タイトルの描画 ---
            If Not String.IsNullOrEmpty(table.TitleCell.Text) Then
                ' The title is measured at 96 DPI with the current culture, and its width includes
                ' trailing spaces. That width and the text height place the title relative to the
                ' table's outer rectangle.
                Dim tc = table.TitleCell
                Dim typeface As New System.Windows.Media.Typeface(tc.FontFamily, FontStyles.Normal, FontWeights.Normal, FontStretches.Normal)
                Dim textBrush As New SolidColorBrush(tc.TextColor)
                textBrush.Freeze()

                Dim ft As New FormattedText(tc.Text, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, typeface, tc.FontSize, textBrush, Nothing, 96)
                Dim titleW As Double = ft.WidthIncludingTrailingWhitespace
                Dim titleX As Double = originX
                Dim titleY As Double = originY

                ' Top and Bottom put the title 5 units above or below the table and use the
                ' horizontal alignment across totalWidth. Any alignment other than Right or Center
                ' keeps titleX at originX. For example, totalWidth 130 with a 30-wide centred
                ' title gives titleX = originX + 50.
                Select Case tc.VerticalAlignment
                    Case VerticalAlignment.Top
                        titleY = originY - ft.Height - 5
                        Select Case tc.HorizontalAlignment
                            Case TextAlignment.Right
                                titleX = originX + totalWidth - titleW
                            Case TextAlignment.Center
                                titleX = originX + (totalWidth - titleW) / 2
                        End Select
                    Case VerticalAlignment.Bottom
                        titleY = originY + totalHeight + 5
                        Select Case tc.HorizontalAlignment
                            Case TextAlignment.Right
                                titleX = originX + totalWidth - titleW
                            Case TextAlignment.Center
                                titleX = originX + (totalWidth - titleW) / 2
                        End Select
                    ' Center puts the title 10 units to the left of the table. Here the horizontal
                    ' alignment is read as a vertical position: Right aligns it to the bottom
                    ' edge, Center centres it, and anything else leaves it at the top.
                    Case VerticalAlignment.Center
                        titleX = originX - titleW - 10
                        Select Case tc.HorizontalAlignment
                            Case TextAlignment.Right
                                titleY = originY + totalHeight - ft.Height
                            Case TextAlignment.Center
                                titleY = originY + (totalHeight - ft.Height) / 2
                        End Select
                End Select

                ' タイトルの背景
                If tc.BackgroundColor.A > 0 Then
                    Dim bg As New SolidColorBrush(tc.BackgroundColor)
                    bg.Freeze()
                    ' The background rectangle and the text share the same shifted origin and the
                    ' measured size, so the fill covers the text box exactly.
                    dc.DrawRectangle(bg, Nothing, New Rect(titleX + tc.OffsetX, titleY + tc.OffsetY, titleW, ft.Height))
                End If

                dc.DrawText(ft, New Point(titleX + tc.OffsetX, titleY + tc.OffsetY))
            End If

            ' --- セル背景の描画 ---
            For Each cell In table.Cells
                ' Cells outside the grid are ignored, so the colX, rowY and size lists are never
                ' indexed out of range.
                If cell.RowIndex >= 0 AndAlso cell.RowIndex < rows AndAlso cell.ColIndex >= 0 AndAlso cell.ColIndex < cols Then
                    If cell.BackgroundColor.A > 0 Then
                        Dim x As Double = originX + colX(cell.ColIndex)
                        Dim y As Double = originY + rowY(cell.RowIndex)
                        Dim w As Double = table.ColumnWidths(cell.ColIndex)
                        Dim h As Double = table.RowHeights(cell.RowIndex)
                        Dim bg As New SolidColorBrush(cell.BackgroundColor)
                        bg.Freeze()
                        ' The fill reaches one unit past the cell on every side, so fills of
                        ' neighbouring cells overlap by two units.
                        dc.DrawRectangle(bg, Nothing, New Rect(x - 1, y - 1, w + 2, h + 2))
                    End If
                End If
            Next

            ' --- セル内の画像の描画 ---
            For Each cell In table.Cells
                If cell.RowIndex >= 0 AndAlso cell.RowIndex < rows AndAlso cell.ColIndex >= 0 AndAlso cell.ColIndex < cols Then
                    If cell.CellImage IsNot Nothing Then
                        Dim x As Double = originX + colX(cell.ColIndex)
                        Dim y As Double = originY + rowY(cell.RowIndex)
                        Dim w As Double = table.ColumnWidths(cell.ColIndex)
                        Dim h As Double = table.RowHeights(cell.RowIndex)

                        ' Aspect fit uses the smaller of the two scale factors. For example, a
                        ' 100x50 cell and a 200x200 image give scales 0.5 and 0.25. The scale 0.25
                        ' makes the image 50x50, centred 25 units in from the left and flush top
                        ' and bottom.
                        Dim imgW As Double = cell.CellImage.PixelWidth
                        Dim imgH As Double = cell.CellImage.PixelHeight

                        ' 画像全体が見えるように拡大縮小 (Aspect Fit)
                        Dim scaleX As Double = w / imgW
                        Dim scaleY As Double = h / imgH
                        Dim scale As Double = System.Math.Min(scaleX, scaleY)
                        Dim newW As Double = imgW * scale
                        Dim newH As Double = imgH * scale

                        ' セル内で中央に配置 + オフセット
                        Dim drawX As Double = x + (w - newW) / 2 + cell.OffsetX
                        ' OffsetX and OffsetY shift the image after centring, and nothing clips it
                        ' to the cell.
                        Dim drawY As Double = y + (h - newH) / 2 + cell.OffsetY
                        dc.DrawImage(cell.CellImage, New Rect(drawX, drawY, newW, newH))
                    End If
                End If
            Next

            ' --- 罫線の描画 ---
            If table.BorderThickness > 0 Then
                Dim borderBrush As New SolidColorBrush(table.BorderColor)
                borderBrush.Freeze()
                Dim borderPen As New Pen(borderBrush, table.BorderThickness)
                borderPen.LineJoin = table.BorderLineJoin
                borderPen.MiterLimit = 10 ' 角が尖るときはより鋭くする
                borderPen.Freeze()

                ' 縦線
                For c = 1 To cols - 1
                    ' Inner lines run only from index 1 to count-1, because the outer frame is
                    ' drawn as one rectangle afterwards. Borders are drawn after backgrounds and
                    ' images but before text, so text stays on top of the lines.
                    Dim posX As Double = originX + colX(c)
                    dc.DrawLine(borderPen, New Point(posX, originY), New Point(posX, originY + totalHeight))
                Next
                ' 横線
                For r = 1 To rows - 1
                    Dim posY As Double = originY + rowY(r)
                    dc.DrawLine(borderPen, New Point(originX, posY), New Point(originX + totalWidth, posY))
                Next
                ' 外枠
                dc.DrawRectangle(Nothing, borderPen, New Rect(originX, originY, totalWidth, totalHeight))
            End If

            ' --- セル内のテキストの描画 ---
            For Each cell In table.Cells
                If cell.RowIndex >= 0 AndAlso cell.RowIndex < rows AndAlso cell.ColIndex >= 0 AndAlso cell.ColIndex < cols Then
                    If Not String.IsNullOrEmpty(cell.Text) Then
                        Dim x As Double = originX + colX(cell.ColIndex)
                        Dim y As Double = originY + rowY(cell.RowIndex)
                        Dim w As Double = table.ColumnWidths(cell.ColIndex)
                        Dim h As Double = table.RowHeights(cell.RowIndex)

                        Dim cBrush As New SolidColorBrush(cell.TextColor)
                        cBrush.Freeze()
                        Dim cTypeface As New System.Windows.Media.Typeface(cell.FontFamily, FontStyles.Normal, FontWeights.Normal, FontStretches.Normal)
                        Dim cFt As New FormattedText(cell.Text, CultureInfo.CurrentCulture, FlowDirection.LeftToRight, cTypeface, cell.FontSize, cBrush, Nothing, 96)
                        cFt.MaxTextWidth = w
                        cFt.TextAlignment = cell.HorizontalAlignment
                        cFt.Trimming = TextTrimming.None

                        Dim textDrawY As Double = y
                        Select Case cell.VerticalAlignment
                            Case VerticalAlignment.Top
                                textDrawY = y
                            Case VerticalAlignment.Center
                                textDrawY = y + (h - cFt.Height) / 2
                            Case VerticalAlignment.Bottom
                                textDrawY = y + (h - cFt.Height)
                        End Select

                        x += cell.OffsetX
                        textDrawY += cell.OffsetY

                        ' 'MaxTextWidth' = w なので PushClip はまだ不要 (長いテキストのためにあってもよい)。
                        dc.PushClip(New RectangleGeometry(New Rect(x, y, w, h)))
                        ' MaxTextWidth wraps the text at the cell width, and the alignment applies
                        ' within that width. For vertical placement, with h 40 and a text height
                        ' of 16, Center draws at y+12 and Bottom at y+24. Text taller than the
                        ' cell gets a negative offset and is cut by the clip. The clip starts at
                        ' the offset-shifted x but at the unshifted cell top y. Pop removes the
                        ' clip, so it does not affect the next cell.
                        dc.DrawText(cFt, New Point(x, textDrawY))
                        dc.Pop()
                    End If
                End If
            Next

            ' --- ハイライトの描画 (選択セル) ---
            If drawHighlight AndAlso table.SelectedRow >= 0 AndAlso table.SelectedRow < rows AndAlso table.SelectedCol >= 0 AndAlso table.SelectedCol < cols Then
                ' The highlight is drawn last, as a semi-transparent fill over the selected cell's
                ' exact rectangle. It appears only when drawHighlight is set and both selection
                ' indices are in range.
                Dim x As Double = originX + colX(table.SelectedCol)
                Dim y As Double = originY + rowY(table.SelectedRow)
                Dim w As Double = table.ColumnWidths(table.SelectedCol)
                Dim h As Double = table.RowHeights(table.SelectedRow)
                Dim hl As New SolidColorBrush(System.Windows.Media.Color.FromArgb(100, 0, 120, 255))
                hl.Freeze()
                dc.DrawRectangle(hl, Nothing, New Rect(x, y, w, h))
            End If
        End Using

        Return drawingVisual
    End Function

    ''' <summary>
    ''' Unlike Render, this method returns at once for a Nothing table. It writes nothing back and
    ''' gives its result only through the native call.
    ''' </summary>
    Public Sub DrawToD2D(table As TableObject, globalOpacity As Double, isHighlight As Boolean)
        If table Is Nothing Then Return

        ' The string order is fixed: each cell's text then its font string, then the title text
        ' and the title font string. allFonts keeps one entry per cell in cell order, so
        ' allFonts(i) matches table.Cells(i) when the offsets are computed later.
        Dim allStrings As New System.Collections.Generic.List(Of String)
        Dim allFonts As New System.Collections.Generic.List(Of String)

        For Each cell In table.Cells
            Dim text As String = If(cell.Text, "")
            allStrings.Add(text)

            ' Only the first item of the resolved font info is sent, chosen from the family and
            ' the weight converted from its OpenType number.
            Dim fInfo = MediaEngine.GetResolvedFontInfo(cell.FontFamily, System.Windows.FontWeight.FromOpenTypeWeight(cell.FontWeight))
            allStrings.Add(fInfo.Item1)
            allFonts.Add(fInfo.Item1)
        Next

        allStrings.Add(If(table.TitleCell.Text, ""))
        Dim titleInfo = MediaEngine.GetResolvedFontInfo(table.TitleCell.FontFamily, System.Windows.FontWeight.FromOpenTypeWeight(table.TitleCell.FontWeight))
        allStrings.Add(titleInfo.Item1)

        ' The trailing null terminates the last string too. Encoding.Unicode uses two bytes per
        ' char, so the offsets counted in chars below are UTF-16 unit offsets into this block.
        Dim stringBlock As String = String.Join(vbNullChar, allStrings) & vbNullChar
        Dim bytes As Byte() = System.Text.Encoding.Unicode.GetBytes(stringBlock)

        ' Each width and height is sent as a 4-byte Single, which is where the count*4 sizes come
        ' from. The allocation is header + widths + heights + cell records + strings, in exactly
        ' the order they are written later.
        Dim headerSize As Integer = System.Runtime.InteropServices.Marshal.SizeOf(GetType(MediaEngine.D2D_TableHeader))
        Dim colSize As Integer = table.ColumnWidths.Count * 4
        Dim rowSize As Integer = table.RowHeights.Count * 4
        Dim cellDataSize As Integer = System.Runtime.InteropServices.Marshal.SizeOf(GetType(MediaEngine.D2D_TableCellData))

        Dim pPayload As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(headerSize + colSize + rowSize + (table.Cells.Count * cellDataSize) + bytes.Length)
        ' Pinned pixel arrays stay fixed in memory until the Finally block, after DrawTableLayer
        ' has returned.
        Dim pinHandles As New System.Collections.Generic.List(Of System.Runtime.InteropServices.GCHandle)()

        Try
            Dim header As New MediaEngine.D2D_TableHeader()
            header.pos_x = CSng(table.Position.X)
            header.pos_y = CSng(table.Position.Y)
            header.colCount = table.ColumnWidths.Count
            header.rowCount = table.RowHeights.Count
            header.cellCount = table.Cells.Count
            ' Colour channels are sent as floats in 0..1, so 255 becomes 1.0 and 0 stays 0.0.
            header.borderR = table.BorderColor.R / 255.0F
            header.borderG = table.BorderColor.G / 255.0F
            header.borderB = table.BorderColor.B / 255.0F
            header.borderA = table.BorderColor.A / 255.0F
            header.borderThickness = CSng(table.BorderThickness)
            header.borderLineJoin = CInt(table.BorderLineJoin)
            header.globalOpacity = CSng(globalOpacity)
            header.highlightEnabled = If(isHighlight, 1, 0)
            header.selectedRow = table.SelectedRow
            header.selectedCol = table.SelectedCol

            header.title.fontSize = CSng(table.TitleCell.FontSize)
            header.title.fontWeight = table.TitleCell.FontWeight
            header.title.textR = table.TitleCell.TextColor.R / 255.0F
            header.title.textG = table.TitleCell.TextColor.G / 255.0F
            header.title.textB = table.TitleCell.TextColor.B / 255.0F
            header.title.textA = table.TitleCell.TextColor.A / 255.0F
            header.title.backR = table.TitleCell.BackgroundColor.R / 255.0F
            header.title.backG = table.TitleCell.BackgroundColor.G / 255.0F
            header.title.backB = table.TitleCell.BackgroundColor.B / 255.0F
            header.title.backA = table.TitleCell.BackgroundColor.A / 255.0F
            header.title.hAlign = CInt(table.TitleCell.HorizontalAlignment)
            header.title.vAlign = CInt(table.TitleCell.VerticalAlignment)
            header.title.offset_x = CSng(table.TitleCell.OffsetX)
            header.title.offset_y = CSng(table.TitleCell.OffsetY)

            Dim currentStringOffset As Integer = 0
            Dim cellDataList As New System.Collections.Generic.List(Of MediaEngine.D2D_TableCellData)()

            For i As Integer = 0 To table.Cells.Count - 1
                Dim cell = table.Cells(i)
                Dim d2dCell As New MediaEngine.D2D_TableCellData()
                d2dCell.rowIndex = cell.RowIndex
                d2dCell.colIndex = cell.ColIndex
                ' Offsets must follow the order used to build allStrings. For example, if the
                ' first cell has text "AB" and font string "Arial", then textOffset is 0,
                ' fontOffset is 3, and the next cell starts at 9. A null cell text counts as
                ' empty, so it still takes one terminator slot.
                d2dCell.textOffset = currentStringOffset
                currentStringOffset += If(cell.Text, "").Length + 1
                d2dCell.fontOffset = currentStringOffset
                currentStringOffset += allFonts(i).Length + 1

                d2dCell.fontSize = CSng(cell.FontSize)
                d2dCell.fontWeight = cell.FontWeight
                d2dCell.textR = cell.TextColor.R / 255.0F
                d2dCell.textG = cell.TextColor.G / 255.0F
                d2dCell.textB = cell.TextColor.B / 255.0F
                d2dCell.textA = cell.TextColor.A / 255.0F
                d2dCell.backR = cell.BackgroundColor.R / 255.0F
                d2dCell.backG = cell.BackgroundColor.G / 255.0F
                d2dCell.backB = cell.BackgroundColor.B / 255.0F
                d2dCell.backA = cell.BackgroundColor.A / 255.0F
                d2dCell.hAlign = CInt(cell.HorizontalAlignment)
                d2dCell.vAlign = CInt(cell.VerticalAlignment)
                d2dCell.offset_x = CSng(cell.OffsetX)
                d2dCell.offset_y = CSng(cell.OffsetY)

                If cell.CellImage IsNot Nothing AndAlso Not String.IsNullOrEmpty(cell.CellImagePath) Then
                    ' The image ID comes from the path's hash code, so cells with the same path
                    ' share one ID. A cell with no image or no path leaves the image fields at
                    ' their defaults.
                    Dim imgID As Integer = cell.CellImagePath.GetHashCode()
                    d2dCell.imageID = imgID
                    d2dCell.imgW = cell.CellImage.PixelWidth
                    d2dCell.imgH = cell.CellImage.PixelHeight
                    ' Bytes per pixel comes from bits per pixel with integer division. The stride
                    ' is width times that value, with no row padding added.
                    d2dCell.imgBpp = cell.CellImage.Format.BitsPerPixel \ 8

                    ' The pixels are copied and pinned only the first time an ID is seen, and the
                    ' ID is added to the shared set at once. Later cells with that ID, in this
                    ' call or later ones, send IntPtr.Zero and rely on the earlier transfer.
                    If Not MediaEngine.SentImageIDs.Contains(imgID) Then
                        Dim stride As Integer = d2dCell.imgW * d2dCell.imgBpp
                        Dim pixels(cell.CellImage.PixelHeight * stride - 1) As Byte
                        cell.CellImage.CopyPixels(pixels, stride, 0)
                        Dim pinHandle As System.Runtime.InteropServices.GCHandle = System.Runtime.InteropServices.GCHandle.Alloc(pixels, System.Runtime.InteropServices.GCHandleType.Pinned)
                        pinHandles.Add(pinHandle)
                        d2dCell.pImageBuffer = pinHandle.AddrOfPinnedObject()
                        MediaEngine.SentImageIDs.Add(imgID)
                    Else
                        d2dCell.pImageBuffer = IntPtr.Zero
                    End If
                End If
                cellDataList.Add(d2dCell)
            Next

            ' The title offsets follow on from the last cell's font string, matching the title
            ' text and title font string appended after the cell strings.
            header.title.textOffset = currentStringOffset
            currentStringOffset += If(table.TitleCell.Text, "").Length + 1
            header.title.fontOffset = currentStringOffset

            Dim ptr As IntPtr = pPayload
            ' fDeleteOld is False because the memory is freshly allocated and holds no earlier
            ' structure to release. After each write, ptr moves by the size just written, keeping
            ' the layout contiguous.
            System.Runtime.InteropServices.Marshal.StructureToPtr(header, ptr, False)
            ptr += headerSize

            Dim colWidthArray(table.ColumnWidths.Count - 1) As Single
            For i As Integer = 0 To colWidthArray.Length - 1 : colWidthArray(i) = CSng(table.ColumnWidths(i)) : Next
            ' Marshal.Copy copies the Single array as raw 4-byte values, matching colSize. With
            ' zero columns, the array is empty and nothing is copied.
            System.Runtime.InteropServices.Marshal.Copy(colWidthArray, 0, ptr, colWidthArray.Length)
            ptr += colSize

            Dim rowHeightArray(table.RowHeights.Count - 1) As Single
            For i As Integer = 0 To rowHeightArray.Length - 1 : rowHeightArray(i) = CSng(table.RowHeights(i)) : Next
            System.Runtime.InteropServices.Marshal.Copy(rowHeightArray, 0, ptr, rowHeightArray.Length)
            ptr += rowSize

            For Each cd In cellDataList
                System.Runtime.InteropServices.Marshal.StructureToPtr(cd, ptr, False)
                ptr += cellDataSize
            Next

            ' The string block goes last, so its start is the base that textOffset and fontOffset
            ' values count from.
            System.Runtime.InteropServices.Marshal.Copy(bytes, 0, ptr, bytes.Length)

            ' The whole payload is passed as a single pointer, and it is valid only for the length
            ' of this call.
            MediaEngine.DrawTableLayer(pPayload)
        Finally
            ' The buffer and every pin are released even if building the payload or the native
            ' call throws. The IsAllocated check skips handles that are already free.
            System.Runtime.InteropServices.Marshal.FreeHGlobal(pPayload)
            For Each handle In pinHandles
                If handle.IsAllocated Then handle.Free()
            Next
        End Try
    End Sub

End Class
End Namespace
