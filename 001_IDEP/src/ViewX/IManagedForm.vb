Namespace ViewX
    Public Interface IManagedForm
        ''' <summary>
        ''' Read-only contract; implementers supply the value and callers cannot set it.
        ''' </summary>
        ReadOnly Property ParentClosing() As Boolean
        ''' <summary>
        ''' Returns a Gui.Geometry value and has no setter.
        ''' </summary>
        ReadOnly Property Geometry() As Gui.Geometry
    End Interface
End Namespace
