Namespace Database

    ''' <summary>
    ''' Inherits IDisposable, so whoever creates a record should dispose it, for example in a Using
    ''' block.
    ''' </summary>
    Public Interface IDataRecord
        Inherits IDisposable

        ' Summary:
        '     Returns a value indicating whether this object is in an error condition.
        ReadOnly Property IsValid() As Boolean
        ' Summary:
        '     Indicates whether this object has warning or informative status.
        Property HasWarning() As Boolean
        ' Summary:
        '     Indicates whether this object has unsaved changes.
        Property HasChanges() As Boolean
        ' Summary:
        '     Returns the first field in error, if any.
        ReadOnly Property FieldInError() As String

        ' Summary:
        '     Indicates that this object is open in consultation only.
        Property ConsultOnly() As Boolean

        ' Summary:
        '     Loads this data object from the given Row.
        ' Parameters:
        '   row:
        '     Row to load data from.
        ' Returns:
        '     True if row contains data, false otherwise.
        Function LoadDataRow(ByVal row As DataRow) As Boolean

        ' Summary:
        '     Copies the current version of data of the given row to ´column named data´ in
        '     this object.
        ' Parameters:
        '   row:
        '     Row to retrieve data from.
        ' Returns:
        '     True when successful.
        Function SaveDataRow(ByVal row As DataRow) As Boolean

        ' Summary:
        '     Validates this object.
        Function Validate() As Boolean

    End Interface

End Namespace
