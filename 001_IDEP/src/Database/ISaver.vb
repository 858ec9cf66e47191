Namespace Database

    ''' <summary>
    ''' Per the notes below, WriteValue calls belong between StartRecord and its balancing
    ''' EndRecord.
    ''' </summary>
    Public Interface ISaver
        ' Summary:
        '     Writes a field value.
        ' Parameters:
        '   fieldName:
        '     The name of the field.
        '   value:
        '     The value of the field.

        Sub WriteValue(ByVal fieldName As String, ByVal value As Object)

        Sub StartRecord()
        ' Summary:
        '     Starts a new record.
        ' <must be called before writing any record, allows dynamically generated records>

        Sub EndRecord()
        ' Summary:
        '     Ends a record.
        ' <must be balanced with a previous call to StartRecord>
        Sub Close()
        'closes the dsaver

        Sub OpenTable(ByVal tableName As String)
        Sub AddTable(ByVal tableName As String)

        Sub AddField(ByVal tableName As String, ByVal fieldName As String, ByVal size As Integer)

    End Interface

End Namespace
