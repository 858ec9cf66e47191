Namespace ViewX
    ''' <summary>
    ''' Initialising is 0, so an unset state reads as Initialising. Loaded is 4, numbered after
    ''' Closed.
    ''' </summary>
    Public Enum UpdateState As Integer
        Initialising
        Activating
        Updating
        Closed
        Loaded
    End Enum
End Namespace
