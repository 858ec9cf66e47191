Namespace Jalvedor.Xml

    ''' <summary>
    ''' Passed with XmlProcessor.Progress: the table of the record just read.
    ''' </summary>
    Public Class EventArgs
        Inherits System.EventArgs

        Private ReadOnly _table As String

        Public Sub New(ByVal table As String)
            _table = table
        End Sub

        Public ReadOnly Property Table() As String
            Get
                Return _table
            End Get
        End Property

    End Class

End Namespace
