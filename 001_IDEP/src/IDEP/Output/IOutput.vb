' A disposable output job run by one Perform call that returns a Boolean.
Namespace IDEP.Output

    Public Interface IOutput
        Inherits IDisposable

        Function Perform() As Boolean

    End Interface

End Namespace
