' A disposable destination that outputs to a named file and reports its file name, its info text
' and whether it was aborted.
Namespace IDEP.Output

    Public Interface IOutputTarget
        Inherits IDisposable

        Function Output(ByVal fileName As String) As Boolean

        ReadOnly Property FileName() As String
        ReadOnly Property Info() As String
        ReadOnly Property Aborted() As Boolean

    End Interface

End Namespace
