' Turns a requirement mnemonic into a fixed set of read-only flags saying whether a field is
' applicable, sent and mandatory. The constructor is the only place these flags are set. An
' unrecognised or Nothing mnemonic matches no case and leaves every flag False, which is the same
' result as "NotApplicable".
Namespace IDEP.Context
Public Class FieldRequirement

    Private _applicable As Boolean
    Private _isSent As Boolean
    Private _mandatory As Boolean
    Private _emptyAllowed As Boolean
    Private _zeroAllowed As Boolean

    Public ReadOnly Property Applicable() As Boolean
        Get
            Return _applicable
        End Get
    End Property

    Public ReadOnly Property IsSent() As Boolean
        Get
            Return _isSent
        End Get
    End Property

    Public ReadOnly Property Mandatory() As Boolean
        Get
            Return _mandatory
        End Get
    End Property

    Public ReadOnly Property EmptyAllowed() As Boolean
        Get
            Return _emptyAllowed
        End Get
    End Property

    Public ReadOnly Property ZeroAllowed() As Boolean
        Get
            Return _zeroAllowed
        End Get
    End Property

    ''' <summary>
    ''' True only for the "MandatorySent" mnemonic, because it is the only case that sets both
    ''' flags.
    ''' </summary>
    Public ReadOnly Property MandatoryAndSent() As Boolean
        Get
            Return (IsSent And Mandatory)
        End Get
    End Property

    Public Sub New(ByVal mnemonic As String)
        Select Case mnemonic
            Case "Optional"
                _applicable = True
            ' Deliberately empty: every flag keeps its False default.
            Case "NotApplicable"
            Case "MandatorySent"
                _applicable = True
                _mandatory = True
                _isSent = True
            Case "OptionalSent"
                _applicable = True
                _isSent = True
        End Select
    End Sub

End Class
End Namespace
