' Logger contract with plain lines and header lines, plus Format overloads taking one argument,
' two arguments or an argument array.
Namespace Logging

    Public Interface IFormattedLogger

        Sub WriteLine(ByVal message As String)
        Sub WriteHeader(ByVal message As String)
        Sub Format(ByVal message As String, ByVal arg0 As Object)
        Sub Format(ByVal message As String, ByVal arg0 As Object, ByVal arg1 As Object)
        Sub Format(ByVal message As String, ByVal args As Object())

    End Interface

End Namespace
