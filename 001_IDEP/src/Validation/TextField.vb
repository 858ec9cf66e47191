' Holds a free-text value with an optional input mask, using the shared TextValidator unless the
' constructor is given another one. Value calls HandleNewValue only when the new string differs
' from the stored one by ordinal equality.
Namespace Validation
   ''' <summary>
   ''' Derived, text value specific field class
   ''' </summary>
   Public Class TextField
      Inherits AnyField

      Public Sub New(ByVal givenName As String, influenceGroup As InfluenceGroup)
         Me.New(givenName, Nothing, influenceGroup)
      End Sub

      Public Sub New(ByVal givenName As String, alternativeValidator As TextValidator, influenceGroup As InfluenceGroup)
         MyBase.New(givenName)

         If alternativeValidator IsNot Nothing Then
            myValidator = alternativeValidator
         Else
            myValidator = TextValidator.Instance
         End If
         If influenceGroup IsNot Nothing Then
            influenceGroup.AddField(Me)
         End If
      End Sub

      Public Overrides Property Validator As IAnyValidator
         Get
            Return myValidator
         End Get
         Set(value As IAnyValidator)
            ' Throws InvalidCastException for anything but a TextValidator.
            myValidator = DirectCast(value, TextValidator)
         End Set
      End Property

      Public Property Value As String
         Get
            Return myValue
         End Get
         Set(value As String)
            ' Unlike EnumField, Nothing and the empty string count as different here, so switching
            ' between them runs change handling.
            If myValue Is Nothing Then
               If value Is Nothing Then
                  Return
               End If
            Else
               If myValue.Equals(value) Then
                  Return
               End If
            End If
            myValue = value
            HandleNewValue()
         End Set
      End Property
      Public Property Mask As String
         Get
            Return _mask
         End Get
         Set(value As String)
            ' A Nothing mask is ignored. A non-empty mask also sets MaxLength to its own length
            ' when no MaxLength was set; for example, a 5-character mask on a field with MaxLength
            ' 0 gives MaxLength 5.
            If value IsNot Nothing Then
               If value.Length > 0 AndAlso MaxLength = 0 Then
                  MaxLength = value.Length
               End If
               _mask = value
            End If
         End Set
      End Property

      Private myValue As String = String.Empty
      Private myValidator As TextValidator
      Private _mask As String

   End Class
End Namespace
