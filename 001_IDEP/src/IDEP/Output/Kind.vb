Namespace IDEP.Output

    ''' <summary>
    ''' Official is 0, so an unset Kind reads as Official output.
    ''' </summary>
    Public Enum Kind As Integer
        Official        'Official output
        Draft           'Output of Draft
        Report          'Output of Report
        'There are more kinds but not supported (yet?)
    End Enum

End Namespace
