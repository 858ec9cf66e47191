' Logger contract with prefixed, plain-string and exception overloads of Log, and a Logging on/off
' property.
Namespace Logging

    Public Interface ILogger

        Sub Log(ByVal prefix As String, ByVal info As String, ByVal ParamArray parameters As Object())
        Sub Log(ByVal data As String)
        Sub Log(ByVal ex As Exception)
        Property Logging() As Boolean

    End Interface

End Namespace
