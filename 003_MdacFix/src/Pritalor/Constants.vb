Namespace Pritalor

    ''' <summary>
    ''' Provides a home for application constants.
    ''' </summary>
    Public NotInheritable Class Constants

        ''' <summary>Required to disable the default public constructor.</summary>
        Private Sub New()
        End Sub

        ''' <summary>Constant for a carriage return line feed.</summary>
        Public Const CrLf As String = ControlChars.CrLf

        ''' <summary>Constant for a tab.</summary>
        Public Const Tab As Char = ControlChars.Tab

    End Class

End Namespace
