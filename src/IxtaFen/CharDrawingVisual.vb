' Attaches an integer character index to a WPF DrawingVisual, fixed when the visual is
' constructed.
Imports System.Windows.Media

Namespace IxtaFen
Public Class CharDrawingVisual
    Inherits DrawingVisual
    Public Property CharacterIndex As Integer

    Public Sub New(index As Integer)
        Me.CharacterIndex = index
    End Sub
End Class

End Namespace
