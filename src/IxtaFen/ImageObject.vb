' Holds the size, placement, rotation, scale, opacity and crop settings of one image. It provides
' defaults for a fresh item and a Clone that copies every setting into a new instance.
Imports System.Windows

Namespace IxtaFen
Public Class ImageObject
    Public Property FilePath As String
    Public Property OriginalFilePath As String
    
    Public Property Width As Double
    Public Property Height As Double
    Public Property Position As Point
    Public Property Rotation As Double

    Public Property Scale As Double ' Default 1.0 represents 100%
    Public Property Opacity As Double ' 0.0 to 1.0
    
    ' Crop properties
    Public Property CropLeft As Double
    Public Property CropTop As Double
    Public Property CropRight As Double
    Public Property CropBottom As Double

    Public Sub New()
        FilePath = ""
        OriginalFilePath = ""
        ' A new image starts as an unrotated, uncropped 100 by 100 square at full opacity,
        ' centered at (960, 540).
        Width = 100
        Height = 100
        Position = New Point(960, 540) ' Default center
        Rotation = 0
        Scale = 1.0
        Opacity = 1.0
        CropLeft = 0.0
        CropTop = 0.0
        CropRight = 0.0
        CropBottom = 0.0
    End Sub
    
    Public Function Clone() As ImageObject
        ' Point is a structure and strings are immutable, so the copy shares no mutable state with
        ' the source; editing one leaves the other unchanged.
        Return New ImageObject With {
            .FilePath = Me.FilePath,
            .OriginalFilePath = Me.OriginalFilePath,
            .Width = Me.Width,
            .Height = Me.Height,
            .Position = Me.Position,
            .Rotation = Me.Rotation,
            .Scale = Me.Scale,
            .Opacity = Me.Opacity,
            .CropLeft = Me.CropLeft,
            .CropTop = Me.CropTop,
            .CropRight = Me.CropRight,
            .CropBottom = Me.CropBottom
        }
    End Function
End Class
End Namespace
