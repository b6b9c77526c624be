' Describes one block of text as a whole: its string, per-character entries, layout defaults, crop
' margins, decoration layers, shadow, base settings and export pivot. The constructor seeds five
' decoration layers and a six-entry colour palette. Clone makes a copy that owns its own
' decoration list, palette list, base settings and character entries instead of sharing the
' source's. NeedsLayout sits beside CachedActualBounds and CachedLineInfos, and Clone turns it
' back on because those cached values are not carried over.
Imports System.Collections.ObjectModel
Imports System.Windows

Public Class TextObject
    ' 漢字や特殊文字も含めたテキストのフレーム用文字配列
    Public Property Characters As New ObservableCollection(Of CharacterInfo)
    Public Property DefaultFontWeight As Integer = 400

    Public Property Text As String = ""
    Public Property GlobalKerning As Double
    Public Property LineSpacing As Double
    Public Property LineHeight As Double = 1.2
    Public Property TextAlignment As TextAlignment
    Public Property HorizontalAlignment As HorizontalAlignment
    Public Property VerticalAlignment As VerticalAlignment
    Public Property AdjustPosition As Point
    Public Property Rotation As Double = 0
    ''' <summary>
    ''' Starts True, and Clone also sets it to True, because a copy never receives
    ''' CachedActualBounds or CachedLineInfos.
    ''' </summary>
    Public Property NeedsLayout As Boolean = True
    Public Property CachedActualBounds As Rect
    ''' <summary>
    ''' Typed as Object and Friend, so only code in the same assembly can read it, and a cast is
    ''' needed before use; a clone leaves it Nothing.
    ''' </summary>
    Friend CachedLineInfos As Object

    Public Property CropLeft As Double = 0
    Public Property CropTop As Double = 0
    Public Property CropRight As Double = 0
    Public Property CropBottom As Double = 0

    ' 縦書きフラグ
    Public Property IsVertical As Boolean = False

    Public Property DefaultFontFamily As New Media.FontFamily("Meiryo")
    Public Property DefaultFontSize As Double = 48
    Public Property DefaultBrush As Media.Brush = Media.Brushes.White
    Public Property DefaultSkewAngle As Double
    Public Property IsLayoutIncludingDecoration As Boolean = False
    Public Property PaletteColors As New List(Of String)

    Public Property Decorations As New ObservableCollection(Of DecorationLayer)
    Public Property IsShadowEnabled As Boolean = False
    Public Property ShadowColor As Media.Color = Media.Colors.Black
    Public Property ShadowSize As Double = 0
    Public Property ShadowAngle As Double = 315
    Public Property ShadowBlur As Double = 0
    ' テロップの土台（背景・枠線・影パラメータ等）を保持するコンテナ
    Public Property BaseSettings As New AppClipboard.TelopBaseSettings()

    Public Property ExportGlobalPivotX As Single = 0
    Public Property ExportGlobalPivotY As Single = 0
    ''' <summary>
    ''' The loop adds exactly five layers, indexed 0 to 4, each with Type None and Size 0. The
    ''' colour lines below rely on that count: with fewer layers, indexing would throw. The colours
    ''' then alternate Black, White, Black, White, Black. The palette receives six ARGB hex strings.
    ''' </summary>
    Public Sub New()
        ' 既存の初期化に加えて、枠線レイヤーを5つ生成
        For i As Integer = 1 To 5
            Decorations.Add(New DecorationLayer With {.Type = DecorationType.None, .Size = 0.0})
        Next

        ' 初期値の色を指示通りに設定
        Decorations(0).Color = System.Windows.Media.Colors.Black
        Decorations(1).Color = System.Windows.Media.Colors.White
        Decorations(2).Color = System.Windows.Media.Colors.Black
        Decorations(3).Color = System.Windows.Media.Colors.White
        Decorations(4).Color = System.Windows.Media.Colors.Black

        ' パレットの初期値（6色）
        PaletteColors.AddRange(New String() {
            "#FFff4444", ' A初期赤
            "#FF4444ff", ' A初期青
            "#FFffff44", ' A初期黄色
            "#FF44ff44", ' A初期緑
            "#FFff44ff", ' A初期ピンク
            "#FF44ffff"  ' A初期水色(シアン)
        })
    End Sub

    Public Function Clone() As TextObject
        ' Calling New runs the constructor, so the copy briefly holds the five default layers and
        ' six default palette entries; the steps below replace both.
        Dim clonedObj As New TextObject()
        clonedObj.Text = Me.Text
        clonedObj.GlobalKerning = Me.GlobalKerning
        clonedObj.LineSpacing = Me.LineSpacing
        clonedObj.LineHeight = Me.LineHeight
        clonedObj.TextAlignment = Me.TextAlignment
        clonedObj.HorizontalAlignment = Me.HorizontalAlignment
        clonedObj.VerticalAlignment = Me.VerticalAlignment
        clonedObj.AdjustPosition = Me.AdjustPosition
        clonedObj.Rotation = Me.Rotation
        clonedObj.CropLeft = Me.CropLeft
        clonedObj.CropTop = Me.CropTop
        clonedObj.CropRight = Me.CropRight
        clonedObj.CropBottom = Me.CropBottom
        clonedObj.ExportGlobalPivotX = Me.ExportGlobalPivotX
        clonedObj.ExportGlobalPivotY = Me.ExportGlobalPivotY

        ' 縦書きフラグをコピー
        clonedObj.IsVertical = Me.IsVertical

        ' DefaultFontFamily and DefaultBrush are reference types, so the clone shares these
        ' objects with the source.
        clonedObj.DefaultFontFamily = Me.DefaultFontFamily
        clonedObj.DefaultFontSize = Me.DefaultFontSize
        clonedObj.DefaultFontWeight = Me.DefaultFontWeight
        clonedObj.DefaultBrush = Me.DefaultBrush
        clonedObj.DefaultSkewAngle = Me.DefaultSkewAngle
        clonedObj.IsLayoutIncludingDecoration = Me.IsLayoutIncludingDecoration

        ' A new list built from the source replaces the constructor's six defaults rather than
        ' appending to them, and later palette edits on either object stay separate.
        clonedObj.PaletteColors = New List(Of String)(Me.PaletteColors)
        ' Clearing first removes the constructor's layers, so the copy ends with as many layers as
        ' the source, in the same order. For example, a source with seven layers yields seven, not
        ' twelve. Each new layer receives only Type, Color and Size.
        clonedObj.Decorations.Clear()
        For Each dec In Me.Decorations
            clonedObj.Decorations.Add(New DecorationLayer With {
            .Type = dec.Type,
            .Color = dec.Color,
            .Size = dec.Size
        })
        Next

        clonedObj.IsShadowEnabled = Me.IsShadowEnabled
        clonedObj.ShadowColor = Me.ShadowColor
        clonedObj.ShadowSize = Me.ShadowSize
        clonedObj.ShadowAngle = Me.ShadowAngle
        ' After the shadow values, BaseSettings is rebuilt as a new TelopBaseSettings with the
        ' listed fields copied, so the two objects do not share one settings instance.
        clonedObj.ShadowBlur = Me.ShadowBlur
        ' BaseSettings は Me.BaseArea ではなく Me.BaseSettings を丸ごとコピー
        clonedObj.BaseSettings = New AppClipboard.TelopBaseSettings With {
        .IsVisible = Me.BaseSettings.IsVisible,
        .GlobalOpacity = Me.BaseSettings.GlobalOpacity,
        .FillColor = Me.BaseSettings.FillColor,
        .FillOpacity = Me.BaseSettings.FillOpacity,
        .BorderColor = Me.BaseSettings.BorderColor,
        .BorderThickness = Me.BaseSettings.BorderThickness,
        .Shape = Me.BaseSettings.Shape,
        .ShapeOption = Me.BaseSettings.ShapeOption,
        .PaddingTop = Me.BaseSettings.PaddingTop,
        .PaddingBottom = Me.BaseSettings.PaddingBottom,
        .PaddingLeft = Me.BaseSettings.PaddingLeft,
        .PaddingRight = Me.BaseSettings.PaddingRight,
        .ShadowEnabled = Me.BaseSettings.ShadowEnabled,
        .ShadowColor = Me.BaseSettings.ShadowColor,
        .ShadowSize = Me.BaseSettings.ShadowSize,
        .ShadowBlur = Me.BaseSettings.ShadowBlur,
        .ShadowAngle = Me.BaseSettings.ShadowAngle
    }
        ' The constructor leaves Characters empty, so the Clear only guards the loop. Each entry
        ' is copied through CharacterInfo.Clone, so the copied characters follow that method's
        ' rules, not the source's full state.
        clonedObj.Characters.Clear()
        For Each c In Me.Characters
            clonedObj.Characters.Add(c.Clone())
        Next
        clonedObj.NeedsLayout = True
        Return clonedObj
    End Function

End Class
