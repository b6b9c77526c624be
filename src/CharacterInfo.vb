' Holds the style, transform and export values for one character of a text object. Editing
' settings live in the style, scale, offset, corner point and pivot properties, while the
' ExportAbs values hold absolute figures meant for writing out. Clone builds a new instance
' property by property. Value-type settings such as points and numbers are then independent of the
' original, but the font family and brush objects are shared.
Imports System.Windows

''' <summary>
''' Per-character style and placement. Clone copies most of it, but not Position, FontFamilyName or
''' the Export values, which keep their defaults.
''' </summary>
Public Class CharacterInfo
    Public Property Character As Char
    Public Property Position As Point
    Public Property FontFamily As Media.FontFamily
    Public Property FontSize As Double
    Public Property FontWeight As Integer = 400
    Public Property Brush As Media.Brush
    Public Property RotationAngle As Double
    Public Property SkewAngle As Double

    ' 追加：文字単位のスケール（X, Y）
    Public Property Scale As Point = New Point(1, 1)
    Public Property Kerning As Double

    Public Property Offset As Point = New Point(0, 0)

    ' 抽象的なX/Y変数を削除し、上下左右の4点座標プロパティに置き換え
    Public Property CharRotX As Double = 0
    Public Property CharRotY As Double = 0

    ''' <summary>
    ''' The four corner defaults form a unit square: TL (0,0), TR (1,0), BL (0,1), BR (1,1).
    ''' </summary>
    Public Property CharPointTL As Point = New Point(0, 0)
    Public Property CharPointTR As Point = New Point(1, 0)
    Public Property CharPointBL As Point = New Point(0, 1)
    Public Property CharPointBR As Point = New Point(1, 1)

    Public Property CharPivotOffsetX As Double = 0
    Public Property CharPivotOffsetY As Double = 0

    ' 文字に対して完全に設定されたかどうかのフラグ
    Public Property IsSelected As Boolean = False


    ' 書き出し（エクスポート）用に仮想サイズで計算された絶対座標（Pivotオフセット適用後）
    Public Property ExportAbsPosX As Single = 0
    Public Property ExportAbsPosY As Single = 0
    Public Property ExportAbsRotation As Single = 0
    ''' <summary>
    ''' Export scale factors default to 1 and export positions default to 0, so an instance whose
    ''' export values were never filled in reads as unscaled at the origin.
    ''' </summary>
    Public Property ExportAbsScaleX As Single = 1
    Public Property ExportAbsScaleY As Single = 1
    Public Property ExportAbsCenterX As Single = 0
    Public Property ExportAbsCenterY As Single = 0
    ''' <summary>
    ''' The R, G, B and A export values also start at 1, matching the scale defaults rather than the
    ''' zero positions.
    ''' </summary>
    Public Property ExportAbsR As Single = 1
    Public Property ExportAbsG As Single = 1
    Public Property ExportAbsB As Single = 1
    Public Property ExportAbsA As Single = 1
    Public Property FontFamilyName As String

    ''' <summary>
    ''' FontFamily and Brush are reference types, so the copy points to the same objects as the
    ''' original and does not get new ones.
    ''' </summary>
    Public Function Clone() As CharacterInfo
        Dim clonedObj As New CharacterInfo With {
        .Character = Me.Character,
        .FontFamily = Me.FontFamily,
        .FontSize = Me.FontSize,
        .FontWeight = Me.FontWeight,
        .Brush = Me.Brush,
        .RotationAngle = Me.RotationAngle,
        .SkewAngle = Me.SkewAngle
    }
        ' Point is a structure, so plain assignment already copies it; building a new Point from X
        ' and Y gives the same result.
        clonedObj.Scale = New Point(Me.Scale.X, Me.Scale.Y)
        clonedObj.Kerning = Me.Kerning
        clonedObj.Offset = Me.Offset
        ' クローン時も新しい4点座標をコピー
        clonedObj.CharPointTL = Me.CharPointTL
        clonedObj.CharPointTR = Me.CharPointTR
        clonedObj.CharPointBL = Me.CharPointBL
        clonedObj.CharPointBR = Me.CharPointBR
        clonedObj.CharRotX = Me.CharRotX
        clonedObj.CharRotY = Me.CharRotY
        clonedObj.CharPivotOffsetX = Me.CharPivotOffsetX
        clonedObj.CharPivotOffsetY = Me.CharPivotOffsetY
        ' IsSelected is copied too, so a cloned character keeps the flag's state.
        clonedObj.IsSelected = Me.IsSelected


        Return clonedObj
    End Function

End Class
