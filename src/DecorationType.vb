Public Enum DecorationType
    ''' <summary>
    ''' None is zero, so an unset DecorationType means no decoration.
    ''' </summary>
    None = 0
    Outline = 1
    Shadow = 2
End Enum
