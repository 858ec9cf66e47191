' Text placement choices: Left 0, Middle 1, Right 2, Wrap 3.
Namespace Printing

    Public Enum Positioning As Integer
        Left
        Middle
        Right
        Wrap
    End Enum

End Namespace
