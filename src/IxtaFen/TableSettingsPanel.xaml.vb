' Edits a table object and its cells from a WPF side panel, and asks the host to redraw through
' the RenderRequested event. The table comes in either through DataContext or through SetClip,
' which also binds a timeline clip whose hit size and position follow the table.
' SetMediaDependencies should be called before image insert mode is turned on, because the media
' pool is initialised from those values each time. UpdateUI copies the model into the controls
' while _isInternalChange is set, so the change handlers stay silent during that copy; otherwise
' they write control values back to the model and call FireRender. Most cell edits go to the cell
' from GetActiveTarget: the title cell in title mode, otherwise the selected row and column.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Input
Imports System.Collections.ObjectModel

Namespace IxtaFen
Public Class TableSettingsPanel
    Public Event RenderRequested As EventHandler

    Private _tableObject As TableObject
    ''' <summary>
    ''' While True, control change handlers return early and FireRender sends nothing, so filling a
    ''' control from the model does not write the same value back or trigger a redraw.
    ''' </summary>
    Private _isInternalChange As Boolean = False
    ''' <summary>
    ''' Set only by SetClip; while Nothing, structure and size edits skip the hit size update and
    ''' position edits change only the table object.
    ''' </summary>
    Private _targetClip As VisualClip ' クリップのHitSize更新用
    Private _mediaEngine As MediaEngine
    Private _projectAssets As ObservableCollection(Of MediaAsset)
    ''' <summary>
    ''' Created on the first entry into image insert mode and kept for later toggles.
    ''' </summary>
    Private _tableImagePool As MediaPoolControl
    Private _projectFolderPath As String
    ''' <summary>
    ''' When set, toggling image insert mode also switches the timeline's individual selection mode
    ''' to match.
    ''' </summary>
    Private _timelineControl As TimelineControl

    ' --- タイトルモード ---
    Public ReadOnly Property IsHighlightEnabled As Boolean
        Get
            ' タイトルモードがONならバックグラウンドハイライトは無効とする
            If ChkTitleMode IsNot Nothing AndAlso ChkTitleMode.IsChecked = True Then Return False
            ' IsChecked is a nullable Boolean, so an indeterminate box (Nothing) counts as enabled
            ' here.
            Return If(ChkHighlight.IsChecked, True)
        End Get
    End Property

    Public Sub SetTimelineControl(tc As TimelineControl)
        _timelineControl = tc
    End Sub

    Public Sub SetMediaDependencies(engine As MediaEngine, assets As ObservableCollection(Of MediaAsset), path As String)
        _mediaEngine = engine
        _projectAssets = assets
        _projectFolderPath = path
    End Sub

    ''' <summary>
    ''' Turning image mode on hides the cell styling area, shows the media pool 300 units tall, and
    ''' re-syncs the pool with the current engine, folder and asset list. Turning it off collapses
    ''' the pool row to zero and gives the styling row back its star height.
    ''' </summary>
    Private Sub ChkInsertImage_Changed(sender As Object, e As RoutedEventArgs)
        If _isInternalChange OrElse _tableObject Is Nothing Then Return
        Dim isImageMode As Boolean = ChkInsertImage.IsChecked = True

        If _timelineControl IsNot Nothing Then
            _timelineControl.IsIndividualSelectionMode = isImageMode
        End If

        If isImageMode Then
            ' 画像挿入モード ON
            CellSettingsArea.Visibility = Visibility.Collapsed ' 装飾等を隠す
            RowSettings.Height = GridLength.Auto ' 装飾領域の行を小さくする

            If _tableImagePool Is Nothing Then
                _tableImagePool = New MediaPoolControl()
                ' 作ったときに一度だけ登録する (切り替えのたびに登録すると選択が重複して届く)
                AddHandler _tableImagePool.AssetSelectedForTable, AddressOf OnAssetSelectedForTable
            End If

            ' 常にアセットの最新状態を同期し、表示を再構築する
            _tableImagePool.Initialize(_mediaEngine, _projectFolderPath)
            _tableImagePool.SetProjectAssets(_projectAssets)
            _tableImagePool.RebuildUI()

            ' The pool is placed in the container once; later toggles reuse it.
            If Me.PoolContainer.Child Is Nothing Then
                Me.PoolContainer.Child = _tableImagePool
            End If

            ' テーブル画像選択モードを有効化
            _tableImagePool.SetTableImageMode(True)

            ' メディアプールの表示高さを確保
            RowMediaPool.Height = New GridLength(300)
        Else
            ' 画像挿入モード OFF
            RowMediaPool.Height = New GridLength(0)

            ' テーブル画像選択モードを無効化
            If _tableImagePool IsNot Nothing Then
                _tableImagePool.SetTableImageMode(False)
            End If

            CellSettingsArea.Visibility = Visibility.Visible
            RowSettings.Height = New GridLength(1, GridUnitType.Star) ' 元に戻す
        End If
    End Sub

    ''' <summary>
    ''' Runs when an asset is picked from the pool in table image mode. It stores the file path and
    ''' the thumbnail on the active cell and asks for a redraw, and does nothing when no table is
    ''' bound.
    ''' </summary>
    Private Sub OnAssetSelectedForTable(asset As MediaAsset)
        Dim target = GetActiveTarget()
        If target IsNot Nothing Then
            target.CellImagePath = asset.FilePath
            ' サムネイル画像を取得してセット
            target.CellImage = asset.ThumbnailImage
            FireRender()
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing only when no table is bound, so callers need just one null check before
    ''' writing to the result.
    ''' </summary>
    Private Function GetActiveTarget() As TableCell
        If _tableObject Is Nothing Then Return Nothing
        If ChkTitleMode.IsChecked = True Then
            Return _tableObject.TitleCell
        Else
            Return _tableObject.GetOrCreateCell(_tableObject.SelectedRow, _tableObject.SelectedCol)
        End If
    End Function
    Public Sub New()
        InitializeComponent()
    End Sub

    ' IMEの状態を保持するための変数
    Private _lastImeState As System.Windows.Input.InputMethodState = System.Windows.Input.InputMethodState.Off
    ''' <summary>
    ''' Holds, with _lastImeState, the IME setup from the last time the cell text box lost focus;
    ''' both start off and alphanumeric, so the first focus opens with the IME off.
    ''' </summary>
    Private _lastConvMode As System.Windows.Input.ImeConversionModeValues = System.Windows.Input.ImeConversionModeValues.Alphanumeric

    ''' <summary>
    ''' Title mode and image insert mode exclude each other by disabling the image checkbox.
    ''' UpdateUI then reloads the cell controls, because GetActiveTarget now picks a different cell.
    ''' </summary>
    Private Sub ChkTitleMode_Click(sender As Object, e As RoutedEventArgs)
        ' タイトルモード中は排他的にChkInsertImageを無効化
        If ChkTitleMode.IsChecked = True Then
            ChkInsertImage.IsEnabled = False
        Else
            ChkInsertImage.IsEnabled = True
        End If
        UpdateUI()
        FireRender()
    End Sub
    ''' <summary>
    ''' A new DataContext that is not a TableObject leaves _tableObject Nothing, which turns
    ''' UpdateUI and the table-guarded handlers into no-ops.
    ''' </summary>
    Private Sub UserControl_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        _tableObject = TryCast(e.NewValue, TableObject)
        UpdateUI()
    End Sub

    Public Sub UpdateUI()
        If _tableObject Is Nothing Then Return
        ' Each control assignment below raises its change handler, which must return without
        ' writing back; the flag is cleared only at the end of the method.
        _isInternalChange = True

        ' テーブル全体の設定
        SldTableX.Value = _tableObject.Position.X
        SldTableY.Value = _tableObject.Position.Y
        RectTableBorderColor.Fill = New SolidColorBrush(_tableObject.BorderColor)
        SldTableBorderThickness.Value = _tableObject.BorderThickness
        ' A join value outside the three cases leaves the combo box at its previous index.
        Select Case _tableObject.BorderLineJoin
            Case PenLineJoin.Miter : CmbTableBorderJoin.SelectedIndex = 0
            Case PenLineJoin.Round : CmbTableBorderJoin.SelectedIndex = 1
            Case PenLineJoin.Bevel : CmbTableBorderJoin.SelectedIndex = 2
        End Select

        ' Must run before the selection boxes, the size sliders and GetActiveTarget read the
        ' selection, because deleting the last row or column can leave the selection one past the end.
        ValidateSelection()

        ' セル選択の更新
        TxtSelX.Text = _tableObject.SelectedCol.ToString()
        TxtSelY.Text = _tableObject.SelectedRow.ToString()

        ' サイズ設定の更新
        If _tableObject.ColumnWidths.Count > _tableObject.SelectedCol Then SldColWidth.Value = _tableObject.ColumnWidths(_tableObject.SelectedCol)
        If _tableObject.RowHeights.Count > _tableObject.SelectedRow Then SldRowHeight.Value = _tableObject.RowHeights(_tableObject.SelectedRow)

        ' セル装飾の更新
        Dim target As TableCell = GetActiveTarget()
        TxtCellContent.Text = target.Text
        TxtCellFontName.Text = target.FontFamily.Source
        TxtCellFontName.FontFamily = target.FontFamily
        RectCellTextColor.Fill = New SolidColorBrush(target.TextColor)

        ' 背景色のアルファをスライダー(透明度%)に反映
        Dim bgCol = target.BackgroundColor
        ' The swatch shows the background without alpha, and the alpha goes to the slider as a
        ' transparency percent: A=255 gives 0, A=0 gives 100, A=128 gives 100 - 128/255*100, about
        ' 49.8.
        RectCellBackColor.Fill = New SolidColorBrush(Color.FromRgb(bgCol.R, bgCol.G, bgCol.B))
        Dim opacity = 100.0 - (CDbl(target.BackgroundColor.A) / 255.0 * 100.0)
        SldCellBackOpacity.Value = opacity
        SldCellFontSize.Value = target.FontSize

        Select Case target.HorizontalAlignment
            Case TextAlignment.Left : CmbAlignH.SelectedIndex = 0
            Case TextAlignment.Center : CmbAlignH.SelectedIndex = 1
            Case TextAlignment.Right : CmbAlignH.SelectedIndex = 2
        End Select

        Select Case target.VerticalAlignment
            Case VerticalAlignment.Top : CmbAlignV.SelectedIndex = 0
            Case VerticalAlignment.Center : CmbAlignV.SelectedIndex = 1
            Case VerticalAlignment.Bottom : CmbAlignV.SelectedIndex = 2
        End Select

        SldAlignOffsetX.Value = target.OffsetX
        SldAlignOffsetY.Value = target.OffsetY

        ' 画像クリアボタンの表示更新
        If target IsNot Nothing AndAlso Not String.IsNullOrEmpty(target.CellImagePath) Then
            BtnClearCellImage.Visibility = Visibility.Visible
        Else
            BtnClearCellImage.Visibility = Visibility.Hidden
        End If

        _isInternalChange = False
    End Sub

    ''' <summary>
    ''' Sets the path to an empty string and drops the thumbnail; UpdateUI then hides the clear
    ''' button again.
    ''' </summary>
    Private Sub BtnClearCellImage_Click(sender As Object, e As RoutedEventArgs)
        Dim target = GetActiveTarget()
        If target IsNot Nothing Then
            target.CellImagePath = ""
            target.CellImage = Nothing
            UpdateUI()
            FireRender()
        End If
    End Sub

    ''' <summary>
    ''' Every model edit ends here; the event is dropped while _isInternalChange is set.
    ''' </summary>
    Private Sub FireRender()
        If _isInternalChange Then Return
        RaiseEvent RenderRequested(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Clamps only the upper end. With 3 columns and column 2 selected, deleting a column leaves 2
    ''' widths, maxCol becomes 1 and the selection moves to 1. With an empty list the maximum is 0,
    ''' not -1.
    ''' </summary>
    Private Sub ValidateSelection()
        Dim maxCol = Math.Max(0, _tableObject.ColumnWidths.Count - 1)
        Dim maxRow = Math.Max(0, _tableObject.RowHeights.Count - 1)

        If _tableObject.SelectedCol > maxCol Then _tableObject.SelectedCol = maxCol
        If _tableObject.SelectedRow > maxRow Then _tableObject.SelectedRow = maxRow
    End Sub


    ' --- イベントハンドラ ---

    Private Sub CmbTableBorderJoin_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles CmbTableBorderJoin.SelectionChanged
        ' Indexes 0 to 2 must follow the same order as the Select Case in UpdateUI; reordering one
        ' list means reordering the other.
        If _isInternalChange OrElse _tableObject Is Nothing Then Return
        Select Case CmbTableBorderJoin.SelectedIndex
            Case 0 : _tableObject.BorderLineJoin = PenLineJoin.Miter
            Case 1 : _tableObject.BorderLineJoin = PenLineJoin.Round
            Case 2 : _tableObject.BorderLineJoin = PenLineJoin.Bevel
        End Select
        FireRender()
    End Sub

    ''' <summary>
    ''' Both sliders share this handler and rebuild the whole point from both values. A bound clip
    ''' gets the same point, so its hit area moves with the table.
    ''' </summary>
    Private Sub SldTablePos_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SldTableX.ValueChanged, SldTableY.ValueChanged
        If _isInternalChange OrElse _tableObject Is Nothing Then Return
        _tableObject.Position = New Point(SldTableX.Value, SldTableY.Value)
        Dim p = New Point(SldTableX.Value, SldTableY.Value)
        _tableObject.Position = p
        If _targetClip IsNot Nothing Then _targetClip.Position = p
        FireRender()
    End Sub


    ''' <summary>
    ''' Adds or removes only at the end. New columns start 255 wide and new rows 100 tall, and a
    ''' cell is created at each existing position of the new line. Deletion keeps at least one row
    ''' and one column and drops the cells whose index matches the removed line. Afterwards the
    ''' clip's hit size is recomputed, UpdateUI clamps a selection that pointed at the removed line,
    ''' and a redraw is requested.
    ''' </summary>
    Private Sub BtnStructure_Click(sender As Object, e As RoutedEventArgs) Handles BtnAddCol.Click, BtnDelCol.Click, BtnAddRow.Click, BtnDelRow.Click
        If _isInternalChange OrElse _tableObject Is Nothing Then Return
        ' The buttons are told apart by their XAML Name, so a renamed button would only refresh
        ' the panel here.
        Dim btn = CType(sender, Button)
        If btn.Name = "BtnAddCol" Then
            _tableObject.ColumnWidths.Add(255)
            ' 新しい列について全行のセルを確実に作成
            Dim newColIndex As Integer = _tableObject.ColumnWidths.Count - 1
            For r As Integer = 0 To _tableObject.RowHeights.Count - 1
                _tableObject.GetOrCreateCell(r, newColIndex)
            Next
        ElseIf btn.Name = "BtnAddRow" Then
            _tableObject.RowHeights.Add(100)
            ' 新しい行について全列のセルを確実に作成
            Dim newRowIndex As Integer = _tableObject.RowHeights.Count - 1
            For c As Integer = 0 To _tableObject.ColumnWidths.Count - 1
                _tableObject.GetOrCreateCell(newRowIndex, c)
            Next
        ElseIf btn.Name = "BtnDelCol" Then
            If _tableObject.ColumnWidths.Count > 1 Then
                Dim targetCol = _tableObject.ColumnWidths.Count - 1
                _tableObject.ColumnWidths.RemoveAt(targetCol)
                _tableObject.Cells.RemoveAll(Function(c) c.ColIndex = targetCol)
            End If
        ElseIf btn.Name = "BtnDelRow" AndAlso _tableObject.RowHeights.Count > 1 Then
            Dim targetRow = _tableObject.RowHeights.Count - 1
            _tableObject.RowHeights.RemoveAt(targetRow)
            _tableObject.Cells.RemoveAll(Function(c) c.RowIndex = targetRow)
        End If

        UpdateHitSize()
        UpdateUI()
        FireRender()
    End Sub

    ''' <summary>
    ''' Moves the selection one step, staying within the current row and column counts; at an edge
    ''' the press only refreshes.
    ''' </summary>
    Private Sub BtnSelect_Click(sender As Object, e As RoutedEventArgs) Handles BtnSelUp.Click, BtnSelDown.Click, BtnSelLeft.Click, BtnSelRight.Click
        If _isInternalChange OrElse _tableObject Is Nothing Then Return
        Dim btn = CType(sender, Button)
        If btn.Name = "BtnSelUp" AndAlso _tableObject.SelectedRow > 0 Then
            _tableObject.SelectedRow -= 1
        ElseIf btn.Name = "BtnSelDown" AndAlso _tableObject.SelectedRow < _tableObject.RowHeights.Count - 1 Then
            _tableObject.SelectedRow += 1
        ElseIf btn.Name = "BtnSelLeft" AndAlso _tableObject.SelectedCol > 0 Then
            _tableObject.SelectedCol -= 1
        ElseIf btn.Name = "BtnSelRight" AndAlso _tableObject.SelectedCol < _tableObject.ColumnWidths.Count - 1 Then
            _tableObject.SelectedCol += 1
        End If
        UpdateUI()
        FireRender()
    End Sub

    Private Sub SldTableBorderThickness_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SldTableBorderThickness.ValueChanged
        If _isInternalChange OrElse _tableObject Is Nothing Then Return
        _tableObject.BorderThickness = SldTableBorderThickness.Value
        FireRender()
    End Sub

    ''' <summary>
    ''' Writes the slider value into the width or height at the selected index, then resizes the
    ''' clip's hit area from the new totals.
    ''' </summary>
    Private Sub SldSize_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SldColWidth.ValueChanged, SldRowHeight.ValueChanged
        If _isInternalChange OrElse _tableObject Is Nothing Then Return

        If sender Is SldColWidth Then
            _tableObject.ColumnWidths(_tableObject.SelectedCol) = SldColWidth.Value
        Else
            _tableObject.RowHeights(_tableObject.SelectedRow) = SldRowHeight.Value
        End If

        UpdateHitSize()
        FireRender()
    End Sub

    ''' <summary>
    ''' No separate table check is needed, because GetActiveTarget returns Nothing when no table is
    ''' bound.
    ''' </summary>
    Private Sub TxtCellContent_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TxtCellContent.TextChanged
        If _isInternalChange Then Return
        Dim target = GetActiveTarget()
        If target IsNot Nothing Then
            target.Text = TxtCellContent.Text
            FireRender()
        End If
    End Sub

    Private Sub TxtCellContent_GotFocus(sender As Object, e As RoutedEventArgs) Handles TxtCellContent.GotFocus
        If _isInternalChange Then Return
        ' フォーカスを受け取ったとき、前回保存した状態（日本語入力ON etc.）を復元
        System.Windows.Input.InputMethod.Current.ImeState = _lastImeState
        System.Windows.Input.InputMethod.Current.ImeConversionMode = _lastConvMode
    End Sub

    Private Sub TxtCellContent_LostFocus(sender As Object, e As RoutedEventArgs) Handles TxtCellContent.LostFocus
        If _isInternalChange Then Return
        ' フォーカスを失う直前に現在のIME状態を保存し、直ちに英数モードへ
        _lastImeState = System.Windows.Input.InputMethod.Current.ImeState
        _lastConvMode = System.Windows.Input.InputMethod.Current.ImeConversionMode
        ' Only the IME state is switched off; the saved conversion mode is put back on the next
        ' GotFocus.
        System.Windows.Input.InputMethod.Current.ImeState = System.Windows.Input.InputMethodState.Off
    End Sub

    ''' <summary>
    ''' Combo indexes follow the same 0 to 2 order as the alignment Select Case blocks in UpdateUI.
    ''' </summary>
    Private Sub CmbAlign_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles CmbAlignH.SelectionChanged, CmbAlignV.SelectionChanged
        If _isInternalChange Then Return
        Dim target = GetActiveTarget()
        If target Is Nothing Then Return

        If sender Is CmbAlignH Then
            Select Case CmbAlignH.SelectedIndex
                Case 0 : target.HorizontalAlignment = TextAlignment.Left
                Case 1 : target.HorizontalAlignment = TextAlignment.Center
                Case 2 : target.HorizontalAlignment = TextAlignment.Right
            End Select
        Else
            Select Case CmbAlignV.SelectedIndex
                Case 0 : target.VerticalAlignment = VerticalAlignment.Top
                Case 1 : target.VerticalAlignment = VerticalAlignment.Center
                Case 2 : target.VerticalAlignment = VerticalAlignment.Bottom
            End Select
        End If
        FireRender()
    End Sub

    Private Sub SldAlignOffset_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SldAlignOffsetX.ValueChanged, SldAlignOffsetY.ValueChanged
        If _isInternalChange Then Return
        Dim target = GetActiveTarget()
        If target Is Nothing Then Return

        If sender Is SldAlignOffsetX Then
            target.OffsetX = SldAlignOffsetX.Value
        Else
            target.OffsetY = SldAlignOffsetY.Value
        End If
        FireRender()
    End Sub

    Private Sub SldCellFontSize_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SldCellFontSize.ValueChanged
        If _isInternalChange Then Return
        Dim target = GetActiveTarget()
        If target Is Nothing Then Return
        target.FontSize = SldCellFontSize.Value
        FireRender()
    End Sub

    ''' <summary>
    ''' Seeds the WinForms font dialog with the cell's family and size. If building that font
    ''' throws, the empty Catch lets the dialog open with its own default. Of the result, only the
    ''' name and the Bold flag are used: MediaEngine.GetResolvedFontInfo turns them into a family
    ''' name (Item1) and a weight (Item2) that are stored on the cell.
    ''' </summary>
    Private Sub BtnChangeCellFont_Click(sender As Object, e As RoutedEventArgs) Handles BtnChangeCellFont.Click
        If _isInternalChange Then Return
        Dim target = GetActiveTarget()
        If target Is Nothing Then Return

        Using dlg As New System.Windows.Forms.FontDialog()
            Try
                dlg.Font = New System.Drawing.Font(target.FontFamily.Source, CSng(target.FontSize))
            Catch
            End Try
            If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Dim wpfWeight = If(dlg.Font.Bold, FontWeights.Bold, FontWeights.Normal)
                Dim resolved = MediaEngine.GetResolvedFontInfo(New FontFamily(dlg.Font.Name), wpfWeight)
                target.FontFamily = New FontFamily(resolved.Item1)
                target.FontWeight = resolved.Item2
                TxtCellFontName.Text = target.FontFamily.Source
                TxtCellFontName.FontFamily = target.FontFamily
                FireRender()
            End If
        End Using
    End Sub

    Private Sub SldCellBackOpacity_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles SldCellBackOpacity.ValueChanged
        If _isInternalChange Then Return
        Dim target = GetActiveTarget()
        If target Is Nothing Then Return
        ' 透明度% (0=不透明, 100=透明) → Alpha = 255 - (val * 255 / 100)
        Dim alpha As Byte = CByte(255 * (100.0 - SldCellBackOpacity.Value) / 100.0)
        Dim c = target.BackgroundColor
        target.BackgroundColor = Color.FromArgb(alpha, c.R, c.G, c.B)
        FireRender()
    End Sub

    ''' <summary>
    ''' One handler serves three swatches, told apart by Name, and seeds the dialog from the
    ''' swatch's current brush. The cell background takes its alpha from the opacity slider, so
    ''' picking a colour keeps the set transparency; the other two take the dialog's alpha. The
    ''' border colour goes to the table, and text and background go to the active cell.
    ''' </summary>
    Private Sub RectColor_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) _
        Handles RectTableBorderColor.MouseLeftButtonDown, RectCellTextColor.MouseLeftButtonDown, RectCellBackColor.MouseLeftButtonDown
        If _isInternalChange OrElse _tableObject Is Nothing Then Return
        Dim rect = CType(sender, Rectangle)
        Using dlg As New System.Windows.Forms.ColorDialog()
            Dim currentBrush = TryCast(rect.Fill, SolidColorBrush)
            If currentBrush IsNot Nothing Then
                dlg.Color = System.Drawing.Color.FromArgb(currentBrush.Color.A, currentBrush.Color.R, currentBrush.Color.G, currentBrush.Color.B)
            End If

            If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Dim alpha = If(rect.Name = "RectCellBackColor", CByte(255 * (100.0 - SldCellBackOpacity.Value) / 100.0), dlg.Color.A)
                Dim newColor = System.Windows.Media.Color.FromArgb(alpha, dlg.Color.R, dlg.Color.G, dlg.Color.B)
                rect.Fill = New SolidColorBrush(newColor)

                If rect.Name = "RectTableBorderColor" Then
                    _tableObject.BorderColor = newColor
                Else
                    Dim target = GetActiveTarget()
                    If rect.Name = "RectCellTextColor" Then
                        target.TextColor = newColor
                    Else
                        target.BackgroundColor = newColor
                    End If
                End If

                FireRender()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Nothing is stored: IsHighlightEnabled reads the checkbox directly, so a redraw request is
    ''' enough.
    ''' </summary>
    Private Sub ChkHighlight_Checked(sender As Object, e As RoutedEventArgs) Handles ChkHighlight.Checked, ChkHighlight.Unchecked
        If _isInternalChange Then Return
        FireRender()
    End Sub

    ''' <summary>
    ''' Copies the selected cell's font family, size, colours, alignments and offsets to every cell,
    ''' to the selected row or to the selected column; text and image stay per cell. Does nothing in
    ''' title mode.
    ''' </summary>
    Private Sub BtnApply_Click(sender As Object, e As RoutedEventArgs) Handles BtnApplyAll.Click, BtnApplyRow.Click, BtnApplyCol.Click
        If ChkTitleMode.IsChecked = True OrElse _isInternalChange OrElse _tableObject Is Nothing Then Return

        Dim btn = CType(sender, Button)
        Dim sourceCell = _tableObject.GetOrCreateCell(_tableObject.SelectedRow, _tableObject.SelectedCol)

        Dim rowMax = _tableObject.RowHeights.Count
        Dim colMax = _tableObject.ColumnWidths.Count

        ' Visits every position and filters by button name; the source cell is also visited and
        ' simply gets its own values again.
        For r As Integer = 0 To rowMax - 1
            For c As Integer = 0 To colMax - 1
                Dim shouldProcess As Boolean = False
                If btn.Name = "BtnApplyAll" Then
                    shouldProcess = True
                ElseIf btn.Name = "BtnApplyRow" Then
                    shouldProcess = (r = _tableObject.SelectedRow)
                ElseIf btn.Name = "BtnApplyCol" Then
                    shouldProcess = (c = _tableObject.SelectedCol)
                End If

                If shouldProcess Then
                    Dim target = _tableObject.GetOrCreateCell(r, c)
                    target.FontFamily = sourceCell.FontFamily
                    target.FontSize = sourceCell.FontSize
                    target.TextColor = sourceCell.TextColor
                    target.BackgroundColor = sourceCell.BackgroundColor
                    target.HorizontalAlignment = sourceCell.HorizontalAlignment
                    target.VerticalAlignment = sourceCell.VerticalAlignment
                    target.OffsetX = sourceCell.OffsetX
                    target.OffsetY = sourceCell.OffsetY
                End If
            Next
        Next
        FireRender()
    End Sub


    ''' <summary>
    ''' Tab moves the selection through the table row by row, like a spreadsheet, instead of moving
    ''' keyboard focus.
    ''' </summary>
    Private Sub TxtCellContent_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles TxtCellContent.PreviewKeyDown
        If _isInternalChange Then Return
        If e.Key = Key.Tab AndAlso _tableObject IsNot Nothing Then
            e.Handled = True ' フォーカス移動を防止
            Dim r As Integer = _tableObject.SelectedRow
            Dim c As Integer = _tableObject.SelectedCol
            Dim totalRows As Integer = _tableObject.RowHeights.Count - 1
            Dim totalCols As Integer = _tableObject.ColumnWidths.Count - 1

            ' With 2 rows and 3 columns, Tab at row 0, column 2 goes to row 1, column 0. Tab at
            ' row 1, column 2 gives r=2, which is clamped back to row 1, column 2. Shift+Tab at
            ' row 0, column 0 wraps to r=-1 and then stays at row 0, column 0.
            If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then
                c -= 1
                If c < 0 Then
                    c = totalCols
                    r -= 1
                End If
                ' In a single-line If, every statement after Then is conditional, so c is reset
                ' only when r went below zero.
                If r < 0 Then r = 0 : c = 0
            Else
                c += 1
                If c > totalCols Then
                    c = 0
                    r += 1
                End If
                If r > totalRows Then r = totalRows : c = totalCols
            End If

            _tableObject.SelectedRow = r
            _tableObject.SelectedCol = c
            UpdateUI()
            FireRender()
            ' Refocusing and selecting all lets the next keystrokes replace the new cell's text.
            TxtCellContent.Focus()
            TxtCellContent.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' Binds a timeline clip and its table. Assigning DataContext can raise DataContextChanged and
    ''' run UpdateUI once more; both runs read the same table, and this method clears the flag at
    ''' the end either way.
    ''' </summary>
    Public Sub SetClip(clip As TableClip)
        _isInternalChange = True
        _targetClip = clip
        _tableObject = clip.Content
        Me.DataContext = _tableObject ' DataContext も念のため設定
        UpdateUI()
        _isInternalChange = False
    End Sub

    ''' <summary>
    ''' Sums all widths and heights into the clip's hit size; for example, widths 255+255 and
    ''' heights 100+100 give 510 by 200.
    ''' </summary>
    Private Sub UpdateHitSize()
        If _targetClip Is Nothing OrElse _tableObject Is Nothing Then Return

        Dim totalWidth As Double = 0
        Dim totalHeight As Double = 0

        For Each w In _tableObject.ColumnWidths
            totalWidth += w
        Next
        For Each h In _tableObject.RowHeights
            totalHeight += h
        Next

        ' HitSize を更新
        _targetClip.HitWidth = totalWidth
        _targetClip.HitHeight = totalHeight
        ' 位置はここでは変えない（左上基準）
    End Sub

    ''' <summary>
    ''' Ctrl+click sets the X slider so the table's total width is centred on x = 960; widths
    ''' summing to 510 give X = 705. The slider's ValueChanged then moves the table and the clip.
    ''' Marking the event handled keeps the click from going on to other handlers.
    ''' </summary>
    Private Sub X_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If Keyboard.Modifiers.HasFlag(ModifierKeys.Control) Then
            SldTableX.Value = (960 - _tableObject.ColumnWidths.Sum() / 2)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Same for Y: heights summing to 200 give Y = 440, so the table is centred on y = 540.
    ''' </summary>
    Private Sub Y_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If Keyboard.Modifiers.HasFlag(ModifierKeys.Control) Then
            SldTableY.Value = (540 - _tableObject.RowHeights.Sum() / 2)
            e.Handled = True
        End If
    End Sub
End Class
End Namespace
