' Holds the data of a table object: outer frame placement, column widths and row heights, a sparse
' list of cells addressed by their own RowIndex and ColIndex, border style, the selected cell, and
' a separate title cell. GetOrCreateCell looks cells up by index pair and adds missing ones on
' first access, and Clone builds a copy whose collections and cells are independent of the
' original.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Namespace IxtaFen
    ''' <summary>
    ''' 表オブジェクトの個別セル情報を保持するクラス
    ''' </summary>
    Public Class TableCell
        ''' <summary>行インデックス(0始まり)</summary>
        Public Property RowIndex As Integer
        ''' <summary>列インデックス(0始まり)</summary>
        Public Property ColIndex As Integer

        ''' <summary>テキスト内容</summary>
        Public Property Text As String = ""

        ''' <summary>フォントファミリー</summary>
        Public Property FontFamily As FontFamily = New FontFamily("Meiryo")

        ''' <summary>フォントサイズ（ピクセル単位）</summary>
        Public Property FontSize As Double = 48.0

        ''' <summary>フォントの太さ（100-900の数値）</summary>
        Public Property FontWeight As Integer = 400

        ''' <summary>テキスト色</summary>
        Public Property TextColor As Color = Colors.White

        ''' <summary>背景色（透過可能）</summary>
        Public Property BackgroundColor As Color = Colors.Black

        ''' <summary>文字列の水平方向整列</summary>
        Public Property HorizontalAlignment As TextAlignment = TextAlignment.Center

        ''' <summary>文字列の垂直方向整列</summary>
        Public Property VerticalAlignment As VerticalAlignment = VerticalAlignment.Center

        ''' <summary>文字列のオフセットX（左右微調整）</summary>
        Public Property OffsetX As Double = 0.0

        ''' <summary>文字列のオフセットY（上下微調整）</summary>
        Public Property OffsetY As Double = 0.0

        ''' <summary>セル内画像のパス（空の場合は画像なし）</summary>
        Public Property CellImagePath As String = ""

        ''' <summary>セル内画像（読み込み済みの場合）</summary>
        <System.Xml.Serialization.XmlIgnore>
        Public Property CellImage As BitmapSource = Nothing

        ''' <summary>セルの複製を作成します。FontFamilyのインスタンスは新しく作成します。
        ''' </summary>
        Public Function Clone() As TableCell
            ' MemberwiseClone copies every property value, so indices, text, colors and offsets
            ' become independent, but CellImage still refers to the same BitmapSource as the
            ' source cell.
            Dim nc = CType(Me.MemberwiseClone(), TableCell)
            ' Replacing FontFamily with a new instance built from its Source name keeps the copy
            ' from sharing the original's font object.
            nc.FontFamily = New FontFamily(Me.FontFamily.Source)
            Return nc
        End Function
    End Class

    ''' <summary>
    ''' 表オブジェクトのデータを保持するクラス
    ''' </summary>
    Public Class TableObject

        ' === 外枠部分のプロパティ（ImageObjectと同様） ===
        ''' <summary>表の位置座標（中心座標）</summary>
        Public Property Position As Point = New Point(500, 300)

        ''' <summary>表の回転角度（度単位）</summary>
        Public Property Rotation As Double = 0

        ''' <summary>表のスケール倍率</summary>
        Public Property Scale As Double = 1.0

        ''' <summary>表の不透明度（0.0-1.0：0%-100%）</summary>
        Public Property Opacity As Double = 1.0

        ''' <summary>クロップ範囲の左端（0.0-1.0の割合）</summary>
        Public Property CropLeft As Double = 0.0

        ''' <summary>クロップ範囲の上端（0.0-1.0の割合）</summary>
        Public Property CropTop As Double = 0.0

        ''' <summary>クロップ範囲の右端（0.0-1.0の割合）</summary>
        Public Property CropRight As Double = 0.0

        ''' <summary>クロップ範囲の下端（0.0-1.0の割合）</summary>
        Public Property CropBottom As Double = 0.0

        ' === 表構造のプロパティ ===
        ''' <summary>各列の幅を保持するリスト(ピクセル単位)</summary>
        Public Property ColumnWidths As ObservableCollection(Of Double) = New ObservableCollection(Of Double)()

        ''' <summary>各行の高さを保持するリスト(ピクセル単位)</summary>
        Public Property RowHeights As ObservableCollection(Of Double) = New ObservableCollection(Of Double)()

        ''' <summary>セル情報のリスト(スパース: 存在しないセルもあり得る)</summary>
        Public Property Cells As List(Of TableCell) = New List(Of TableCell)()

        ' === 枠線プロパティ ===
        ''' <summary>表全体の枠線色（デフォルト: 赤）</summary>
        Public Property BorderColor As Color = Colors.Red

        ''' <summary>表全体の枠線の太さ(ピクセル)</summary>
        Public Property BorderThickness As Double = 10.0

        ''' <summary>枠線の角の形状</summary>
        Public Property BorderLineJoin As PenLineJoin = PenLineJoin.Miter

        ' === 選択状態プロパティ ===
        ''' <summary>現在選択中のセルの行インデックス(0始まり)</summary>
        Public Property SelectedRow As Integer = 0

        ''' <summary>現在選択中のセルの列インデックス(0始まり)</summary>
        Public Property SelectedCol As Integer = 0

        ''' <summary>タイトルセル（編集ダイアログが開かれるセル）</summary>
        Public Property TitleCell As TableCell

        ''' <summary>
        ''' A new table is 1 row by 1 column, 255 pixels wide and 100 high, with one cell at (0, 0);
        ''' Clone depends on these defaults being present and clears them.
        ''' </summary>
        Public Sub New()
            ' デフォルトで1行1列の表を作成
            ColumnWidths.Add(255)
            RowHeights.Add(100)
            Dim defaultCell As New TableCell() With {
                .RowIndex = 0,
                .ColIndex = 0,
                .Text = ""
            }
            Cells.Add(defaultCell)

            ' The title cell is kept apart from Cells, so although its RowIndex and ColIndex stay
            ' 0, GetOrCreateCell(0, 0) never returns it.
            TitleCell = New TableCell() With {
                .Text = "",
                .FontSize = 48.0,
                .TextColor = Colors.White,
                .HorizontalAlignment = TextAlignment.Center,
                .VerticalAlignment = VerticalAlignment.Center
            }
        End Sub

        ''' <summary>
        ''' Clone method for creating a deep copy
        ''' </summary>
        Public Function Clone() As TableObject
            ' Going through the constructor gives the copy a default width, height and cell, which
            ' the Clear calls below remove before copying.
            Dim newT As New TableObject()
            ' Point and Color are structures, so these assignments copy the values rather than
            ' share them.
            newT.Position = Me.Position
            newT.Rotation = Me.Rotation
            newT.Scale = Me.Scale
            newT.Opacity = Me.Opacity
            newT.CropLeft = Me.CropLeft
            newT.CropTop = Me.CropTop
            newT.CropRight = Me.CropRight
            newT.CropBottom = Me.CropBottom
            newT.BorderColor = Me.BorderColor
            newT.BorderThickness = Me.BorderThickness
            newT.BorderLineJoin = Me.BorderLineJoin
            newT.SelectedRow = Me.SelectedRow
            newT.SelectedCol = Me.SelectedCol
            ' Without this Clear a source with widths 100, 200 would give the copy 255, 100, 200,
            ' shifting every column one place right.
            newT.ColumnWidths.Clear()
            For Each w In Me.ColumnWidths
                newT.ColumnWidths.Add(w)
            Next
            newT.RowHeights.Clear()
            For Each h In Me.RowHeights
                newT.RowHeights.Add(h)
            Next
            newT.Cells.Clear()
            For Each c In Me.Cells
                ' Each cell is cloned so editing text or colors in the copy leaves the source
                ' table unchanged.
                newT.Cells.Add(c.Clone())
            Next
            ' TitleCell must not be Nothing here, or Clone fails; the constructor always sets it.
            newT.TitleCell = Me.TitleCell.Clone()
            Return newT
        End Function

        ''' <summary>
        ''' 指定された行・列のセルを取得または新規作成して返す
        ''' </summary>
        Public Function GetOrCreateCell(row As Integer, col As Integer) As TableCell
            ' Scans Cells in order and takes the first match, so if two cells share a position the
            ' earlier one wins; row and col are not checked against RowHeights or ColumnWidths.
            Dim cell = Cells.FirstOrDefault(Function(c) c.RowIndex = row AndAlso c.ColIndex = col)
            If cell Is Nothing Then
                ' The explicit settings equal the TableCell defaults, so a created cell looks the
                ' same as one made with New TableCell.
                cell = New TableCell() With {
                    .RowIndex = row,
                    .ColIndex = col,
                    .FontSize = 48.0,
                    .TextColor = Colors.White,
                    .BackgroundColor = Colors.Black,
                    .HorizontalAlignment = TextAlignment.Center,
                    .VerticalAlignment = VerticalAlignment.Center
                }
                ' Storing the new cell means a second call for the same row and column returns
                ' this same instance instead of adding another.
                Cells.Add(cell)
            End If
            Return cell
        End Function
    End Class

End Namespace
