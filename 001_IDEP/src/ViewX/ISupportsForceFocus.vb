Namespace ViewX
    Public Interface ISupportsForceFocus
        ''' <summary>
        ''' The target is passed in as a Windows Forms Form rather than held by implementers.
        ''' </summary>
        Sub ForceFocus(ByVal theForm As System.Windows.Forms.Form)
    End Interface
End Namespace
