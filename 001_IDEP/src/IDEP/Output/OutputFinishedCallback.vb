' Signature of a parameterless callback that returns a Boolean.
Namespace IDEP.Output

    Public Delegate Function OutputFinishedCallback() As Boolean

End Namespace
