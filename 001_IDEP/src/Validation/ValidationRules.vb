Option Strict On
Option Explicit On

Namespace Validation
    ''' <summary>
    ''' Stateless length and mask check shared through Instance; every field runs through the same
    ''' object, so an override of Evaluate must not keep per-field state.
    ''' </summary>
    Public Class TextValidator
        Implements IAnyValidator

        Private Shared ReadOnly _instance As New TextValidator

        Public Shared ReadOnly Property Instance() As TextValidator
            Get
                Return _instance
            End Get
        End Property

        Public Overridable Sub Evaluate(ByVal field As TextField)
            'field : TextField

            If field Is Nothing Then
                Exit Sub
            End If

            ' VB string equality treats Nothing as String.Empty, so a Nothing value counts as
            ' empty and never reaches the Length calls below.
            field.IsEmpty = (field.Value = String.Empty)

            If field.IsEmpty Then
                'Nothing to evaluate
                field.IsValid = Not field.Mandatory
                Exit Sub
            End If

            'Checking length
            If field.MaxLength <> 0 AndAlso field.Value.Length > field.MaxLength Then
                'The value exceeds the maximum length => it is invalid.
                field.IsValid = False
                Exit Sub
            End If

            'The value fits the length, checking the mask.
            If field.Mask = String.Empty OrElse field.Mask = "*" Then
                'No mask to evaluate: it is always valid.
                field.IsValid = True
                Exit Sub
            ElseIf field.Value.Length < field.Mask.Replace(".", "").Replace("~", "").Length Then
                'Input length is shorter than the mask: the value can theorically becomes valid
                'if more character are input.

                If field.Mask = "AAAAAAAAAAAAAAAAAAAAAAAAA" Then
                    'Special case which force validity, used to by-pass the requirement about
                    'length of some commodity codes consisting of digits ending with 0 (below 8)
                    field.IsValid = Strings.Utility.FitsTheMask(field.Value, field.Mask)
                Else
                    'It shall not be empty, so if the only remaining part of the text is made of dots, it cannot be empty
                    field.IsEmpty = Strings.Utility.FitsTheMask(field.Value, field.Mask)
                    ' Dots and tildes do not count toward the required length: a mask "99.99"
                    ' needs 4 characters before the mask itself is checked. A shorter entry is
                    ' always invalid here, but IsEmpty is reset from the mask fit, so it may be
                    ' reported as an empty error rather than a non-empty one.
                    field.IsValid = False
                End If
            Else
                'The value is longer of equal to the mask length. The value can theoritically be vaid under one condition:
                'it conforms to the mask.
                field.IsValid = Strings.Utility.FitsTheMask(field.Value, field.Mask)
            End If
        End Sub

        ''' <summary>
        ''' DirectCast throws InvalidCastException for a field of another type; Nothing passes
        ''' through and Evaluate ignores it.
        ''' </summary>
        Private Sub IAnyValidator_Evaluate(ByVal field As AnyField) Implements IAnyValidator.Evaluate
            Me.Evaluate(DirectCast(field, TextField))
        End Sub
    End Class

    ''' <summary>
    ''' Rounds the value to DecimalDigits before judging it, so evaluation changes the field's
    ''' value, not only its state.
    ''' </summary>
    Public Class NumberValidator
        Implements IAnyValidator

        Private Shared ReadOnly _instance As New NumberValidator

        Public Shared ReadOnly Property Instance() As NumberValidator
            Get
                Return _instance
            End Get
        End Property

        Private Sub IAnyValidator_Evaluate(ByVal field As AnyField) Implements IAnyValidator.Evaluate
            Me.Evaluate(DirectCast(field, NumberField))
        End Sub

        Public Overridable Sub Evaluate(ByVal field As NumberField)
            'field  : NumberField

            If Not field Is Nothing Then
                With field
                    field.IsWarning = False
                    Dim RoundValue As Decimal = Jalvedor.Alternative.Round(field.Value, field.DecimalDigits)
                    If field.Value <> RoundValue Then
                        field.Value = RoundValue
                    End If
                    ' Cleared takes precedence over Value: a cleared field is judged empty
                    ' whatever Value holds.
                    If .Cleared Then
                        .IsValid = Not .Mandatory
                        .IsEmpty = True
                    ' Zero fails only when the field is both mandatory and zero is not allowed;
                    ' otherwise zero is valid and counts as non-empty.
                    ElseIf .Value = 0 Then
                        If Not .ZeroAllowed And .Mandatory Then
                            .IsValid = False
                            .IsEmpty = True
                        Else
                            .IsValid = True
                            .IsEmpty = False
                        End If
                    ' MaxLength bounds the integer digits: with MaxLength 3, 1000 passes (10^3 is
                    ' not below 1000) and 1001 fails.
                    ElseIf .MaxLength > 0 AndAlso _
                           10 ^ .MaxLength < Math.Abs(.Value) Then
                        .IsValid = False
                        .IsEmpty = False
                    ' SetupNumberField allows negatives only for change returns.
                    ElseIf .Value < 0 And Not .NegativeAllowed Then
                        .IsValid = False
                        .IsEmpty = False
                    Else
                        .IsValid = True
                        .IsEmpty = False
                    End If
                End With
            End If
        End Sub

    End Class

    ''' <summary>
    ''' A non-empty value must appear in PickList; with no PickList every non-empty value is
    ''' invalid.
    ''' </summary>
    Public Class EnumValidator
        Implements IAnyValidator

        Private Shared ReadOnly _instance As New EnumValidator

        Public Shared ReadOnly Property Instance() As EnumValidator
            Get
                Return _instance
            End Get
        End Property

        Private Sub IAnyValidator_Evaluate(ByVal field As AnyField) Implements IAnyValidator.Evaluate
            Me.Evaluate(DirectCast(field, EnumField))
        End Sub

        Public Overridable Sub Evaluate(ByVal field As EnumField)
            'field : EnumField

            If Not field Is Nothing Then
                With field
                    field.IsWarning = False
                    Dim Value As String = .Value
                    If Value Is Nothing OrElse Value.Length = 0 Then
                        .IsValid = Not (.Mandatory)
                        .IsEmpty = True
                        Exit Sub
                    ElseIf field.NumbersOnly AndAlso Not NumbersOnly(Value) Then
                        .IsValid = False
                        .IsEmpty = False
                        Exit Sub
                    End If
                    If .PickList Is Nothing OrElse _
                       .PickList.Contains(Value) = False Then
                        .IsValid = False
                        .IsEmpty = False
                        Exit Sub
                    Else
                        .IsValid = True
                        .IsEmpty = False
                    End If
                End With
            End If
        End Sub

        ''' <summary>
        ''' Char.IsNumber accepts any Unicode numeric character, not only 0-9. Nothing and "" both
        ''' return True.
        ''' </summary>
        Private Shared Function NumbersOnly(ByVal value As String) As Boolean
            'value : String

            If value Is Nothing Then
                Return True
            End If

            Dim Characters() As Char = value.ToCharArray
            For Each c As Char In Characters
                If Not Char.IsNumber(c) Then
                    Return False
                End If
            Next

            Return True
        End Function
    End Class

End Namespace
