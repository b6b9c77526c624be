Public Enum DecorationType
    ''' <summary>
    ''' None is zero, so an unset DecorationType means no decoration.
    ''' </summary>
    None = 0
    Outline = 1
    Shadow = 2
End Enum

''' <summary>
''' One decoration layer (outline or shadow) of a TextObject.
''' </summary>
Public Class DecorationLayer
    Public Property Type As DecorationType = DecorationType.None
    Public Property Color As System.Windows.Media.Color
    Public Property Size As Double
End Class
