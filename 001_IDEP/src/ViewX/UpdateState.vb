Namespace ViewX
    ''' <summary>
    ''' Initialising is 0, so an unset state reads as Initialising. Loaded is 4, numbered after
    ''' Closed. The actor raises only these five; the names after Loaded are other names callers
    ''' use for the first pass (where they set the title) and for a later update.
    ''' </summary>
    Public Enum UpdateState As Integer
        Initialising
        Activating
        Updating
        Closed
        Loaded
        Initial = Initialising
        InitialUpdate = Initialising
        Initialised = Initialising
        Create = Initialising
        Title = Initialising
        Inactive = Initialising
        ForceUpdate = Initialising
        Refresh = Initialising
        Data = Updating
        Filter = Updating
        RowChanged = Updating
        Empty = Updating
    End Enum
End Namespace
