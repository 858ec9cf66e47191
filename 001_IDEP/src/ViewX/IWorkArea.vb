Namespace ViewX
    Public Interface IWorkArea
        ''' <summary>
        ''' Add and Remove take the same Form type, so one form reference serves both calls.
        ''' </summary>
        Sub Add(ByVal form As System.Windows.Forms.Form)
        Sub Remove(ByVal form As System.Windows.Forms.Form)
    End Interface
End Namespace
