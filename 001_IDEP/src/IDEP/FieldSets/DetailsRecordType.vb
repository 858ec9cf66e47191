Namespace IDEP.FieldSets

    ''' <summary>
    ''' Line is 0 and the only member, so every value defaults to it.
    ''' </summary>
    Public Enum DetailsRecordType As Integer
        Line
    End Enum
    'Provides the field id's for the various Details records (Export only)


End Namespace
