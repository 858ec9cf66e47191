' Disposable EDI generator contract: prologue and epilogue calls for the interchange and for
' messages, a line pass started over a data reader and advanced by ProcessLine, plus the output
' file name and a data port.
Namespace IDEP.Output.Edi
    Public Interface IGenerator
        Inherits IDisposable

        Function InterchangePrologue() As Boolean
        Function InterchangeEpilogue() As Boolean
        Function MessagePrologue() As Boolean
        Function MessageEpilogue() As Boolean

        Sub StartProcessingLines(ByVal reader As Jalvedor.Database.PritalorDataReader)
        Sub EndProcessingLines()

        Function ProcessLine() As Boolean

        ReadOnly Property FileName() As String
        Property DataPort() As DataPort
    End Interface
End Namespace
