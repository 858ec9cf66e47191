Imports System.Data.OleDb

Namespace Jalvedor.Database
''' <summary>
''' Shared helpers for the data classes.
''' </summary>
Public NotInheritable Class Utility

    ''' <summary>
    ''' The OLE DB type for values of a .NET type, as parameters use it. Types without a match give
    ''' Variant.
    ''' </summary>
    Public Shared Function ToDbType(ByVal type As Type) As OleDbType
        Select Case System.Type.GetTypeCode(type)
            Case TypeCode.String, TypeCode.Char
                Return OleDbType.VarWChar
            Case TypeCode.Int32
                Return OleDbType.Integer
            Case TypeCode.Int16
                Return OleDbType.SmallInt
            Case TypeCode.Int64
                Return OleDbType.BigInt
            Case TypeCode.Byte
                Return OleDbType.UnsignedTinyInt
            Case TypeCode.Boolean
                Return OleDbType.Boolean
            Case TypeCode.Decimal
                Return OleDbType.Decimal
            Case TypeCode.Double
                Return OleDbType.Double
            Case TypeCode.Single
                Return OleDbType.Single
            Case TypeCode.DateTime
                Return OleDbType.Date
            Case Else
                If type Is GetType(Guid) Then Return OleDbType.Guid
                If type Is GetType(Byte()) Then Return OleDbType.VarBinary
                Return OleDbType.Variant
        End Select
    End Function

    ''' <summary>
    ''' Waits until connections the program no longer holds have let go of their files, so a
    ''' database can be copied, replaced or deleted next. Unreferenced connections are finalized
    ''' here.
    ''' </summary>
    Public Shared Sub WaitForClosed()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>
    ''' Only shared members; no instances.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
End Namespace
