' Stemmer tied to a Culture.EU.Language whose Stem applies no suffix rules and returns whatever
' the inherited Word property yields after being set.
Namespace Stemming
Public Class StemmerEU
    Inherits Stemmer

    Private ReadOnly _language As Culture.EU.Language

    ''' <summary>
    ''' The parameterless form falls back to the European language.
    ''' </summary>
    Public Sub New()
        _language = Culture.EU.Language.European
    End Sub

    Public Sub New(ByVal language As Culture.EU.Language)
        _language = language
    End Sub

    Public Overrides ReadOnly Property Language() As Culture.EU.Language
        Get
            Return _language
        End Get
    End Property

    Public Overrides Function Stem(ByVal word As String) As String
        Me.Word = word

        Return Me.Word
    End Function

End Class
End Namespace
