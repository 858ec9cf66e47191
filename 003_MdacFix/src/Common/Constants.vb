#Region " Imports "
#End Region

Namespace Common
    ''' <summary>Constants that must be standard across all applications.</summary>
    Public NotInheritable Class Constants

        ''' <summary>Partner that we can't identify, eg. New Private Partner</summary>
        ''' <remarks>Other party unknown, this party needs to identify it</remarks>
        Public Const UNKNOWN_PARTNERVAT As String = "QV999999999999"

        ''' <summary>Private Partner with a New non-registered Company, not known by the state registry</summary>
        ''' <remarks>"Private Partners" can be identified by the Intrastat department.</remarks>
        Public Const PRIVATE_PARTNERVAT As String = "QN999999999999"

        ''' <summary>Partner that is not registered.</summary>
        Public Const UNREGIS_PARTNERVAT As String = "QT999999999999"

        ''' <summary>Required to disable the default public constructor.</summary>
        Private Sub New()
        End Sub

#Region " Shared constants "

        ''' <summary>Constant for the backspace key char.</summary>
        Public Const KeyBack As Char = ChrW(System.Windows.Forms.Keys.Back)

        ''' <summary>Constant for the enter key char.</summary>
        Public Const KeyEnter As Char = ChrW(System.Windows.Forms.Keys.Enter)

        ''' <summary>Constant for the carriage return char.</summary>
        Public Const Cr As Char = ControlChars.Cr

        ''' <summary>Constant for the line feed char.</summary>
        Public Const Lf As Char = ControlChars.Lf

        ''' <summary>Sql true representation.</summary>
        Public Const SqlTrue As String = "-1"

        ''' <summary>Sql false representation.</summary>
        Public Const SqlFalse As String = "0"

        ''' <summary>SQL All the records.</summary>
        Public Const SqlAllRecords As String = " * "

        ''' <summary>Constant for a carriage return line feed.</summary>
        Public Const CrLf As String = ControlChars.CrLf

        ''' <summary>Constant for a tab.</summary>
        Public Const Tab As Char = ControlChars.Tab

#End Region

    End Class

End Namespace
