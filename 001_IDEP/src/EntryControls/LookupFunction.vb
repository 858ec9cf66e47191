Namespace EntryControls

    ''' <summary>
    ''' Same signature as Gui.Grid.LookupFunction, but a separate delegate type that is not
    ''' interchangeable with it.
    ''' </summary>
    Public Delegate Function LookupFunction(ByVal value As Object) As String
    'Function definition for a delegate that will be passed to an editor for
    'looking up and retrieving the PickInfo dependant description.

End Namespace
