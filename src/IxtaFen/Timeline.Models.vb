Namespace IxtaFen
''' <summary>
''' Geometry of a shape.
''' </summary>
Public Enum ShapeType
    ''' <summary>
    ''' The explicit values tie each name to an integer, so renumbering changes what every cast
    ''' value means.
    ''' </summary>
    Triangle = 0
    Rectangle = 1
    Ellipse = 2
    Arrow = 3
    SpeechBubble = 4
    Star = 5
    Ring = 6
    Cross = 7
    ConcentratedLines = 8
End Enum

''' <summary>
''' Kind of transition effect between two shapes.
''' </summary>
Public Enum TransitionType
    None = 0
    Crossfade = 1
End Enum

Public Enum AnimEasing
    ''' <summary>
    ''' None is zero and distinct from Linear, so an unset easing is not linear.
    ''' </summary>
    None = 0
    Linear = 1
    EaseIn = 2
    EaseOut = 3
    Smooth = 4
End Enum

Public Enum TrackType
    ''' <summary>
    ''' Text is zero, so it is the default for an unset TrackType.
    ''' </summary>
    Text = 0
    Shape = 1
    Table = 2
    Image = 3
    Audio = 4
    Video = 5
End Enum

End Namespace
