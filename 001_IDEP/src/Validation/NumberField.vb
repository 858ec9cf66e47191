' Holds a Decimal value together with a Cleared flag that tells an empty entry apart from zero,
' plus settings such as MaxValue and DecimalDigits. ObjectValue is the untyped entry point used by
' AnyValue: it maps DBNull, Nothing and non-numeric input onto Cleared and 0, then writes Value.
' Value calls HandleNewValue when either the number or its emptiness changes, which
' EmptynessChanged detects by remembering the last Cleared state it reported.
Imports System.Globalization

Namespace Validation
   ''' <summary>
   ''' Derived, numeric value specific field class
   ''' </summary>
   Public Class NumberField
      Inherits AnyField

      ''' <summary>
      ''' Last emptiness reported; Unknown at start, so the first assignment always counts as a
      ''' change.
      ''' </summary>
      Private Enum ClearedState
         Unknown
         No
         Yes
      End Enum

      Public Sub New(ByVal givenName As String, influenceGroup As InfluenceGroup)
         Me.New(givenName, Nothing, influenceGroup)
      End Sub
      Public Sub New(ByVal givenName As String, alternativeValidator As NumberValidator, influenceGroup As InfluenceGroup)
         MyBase.New(givenName)

         If alternativeValidator IsNot Nothing Then
            myValidator = alternativeValidator
         Else
            myValidator = NumberValidator.Instance
         End If
         If influenceGroup IsNot Nothing Then
            influenceGroup.AddField(Me)
         End If
      End Sub

      Public Property Cleared As Boolean
         Get
            Return _cleared
         End Get
         Set(value As Boolean)
            _cleared = value
         End Set
      End Property

      Public Property DecimalDigits As Integer
         Get
            Return _decimalDigits
         End Get
         Set(value As Integer)
            _decimalDigits = value
         End Set
      End Property
      Public Property NegativeAllowed As Boolean
         Get
            Return _negativeAllowed
         End Get
         Set(value As Boolean)
            _negativeAllowed = value
         End Set
      End Property
      Public Property ZeroAllowed As Boolean
         Get
            Return _zeroAllowed
         End Get
         Set(value As Boolean)
            _zeroAllowed = value
         End Set
      End Property

      Public Property MaxValue As Decimal
         Get
            Return _maxValue
         End Get
         Set(value As Decimal)
            ' Zero means no limit and is stored as Decimal.MaxValue, so once set, the property
            ' never reads back as 0.
            If value = 0D Then
               _maxValue = Decimal.MaxValue
            Else
               _maxValue = value
            End If
         End Set
      End Property


      Public Overrides Property Validator As IAnyValidator
         Get
            Return myValidator
         End Get
         Set(value As IAnyValidator)
            myValidator = DirectCast(value, NumberValidator)
         End Set
      End Property

      Public Property ObjectValue As Object
         Get
            ' A cleared field reads as DBNull rather than 0.
            If Cleared Then
               Return Convert.DBNull
            End If
            Return mdValue
         End Get
         Set(value As Object)
            ' Both DBNull and Nothing empty the field and store 0.
            If value Is Convert.DBNull OrElse value Is Nothing Then
               Cleared = True
               Me.Value = 0D
            Else
               If Jalvedor.Alternative.IsNumeric(value) Then
                  Cleared = False
                  Try
                     Me.Value = Convert.ToDecimal(value, CultureInfo.InvariantCulture)
                  Catch e As InvalidCastException
                     ' A value that passed the numeric check but fails conversion is reported
                     ' through EH.Handler and stored as 0.
                     EH.Handler.Report(e, value)
                     Me.Value = 0D
                  End Try
               Else
                  ' Non-numeric text such as "abc" marks the field cleared, but an empty string
                  ' keeps the current Cleared flag; either way the number becomes 0.
                  If value.ToString.Length > 0 Then
                     Cleared = True
                  End If
                  Me.Value = 0D
               End If
            End If
         End Set
      End Property
      Public Property Value As Decimal
         Get
            Return mdValue
         End Get
         Set(value As Decimal)
            ' Only positive values reset Cleared; 0 or a negative number keeps whatever
            ' ObjectValue set.
            If value > 0D Then
               _cleared = False
            End If
            ' Uses Or, not OrElse, so EmptynessChanged always runs and keeps its remembered state
            ' current. Example: on a new field, Value = 0 leaves mdValue unchanged, but the
            ' Unknown state turns to No and HandleNewValue runs; a second Value = 0 does nothing.
            If mdValue <> value Or EmptynessChanged() Then
               mdValue = value
               HandleNewValue()
            End If
         End Set
      End Property

      ''' <summary>
      ''' Returns True only when Cleared differs from the state it last saw, and records the new
      ''' state as it goes.
      ''' </summary>
      Private Function EmptynessChanged() As Boolean
         If _cleared Then
            If _previousEmpty = ClearedState.Yes Then
               Return False
            End If
            _previousEmpty = ClearedState.Yes
         Else
            If _previousEmpty = ClearedState.No Then
               Return False
            End If
            _previousEmpty = ClearedState.No
         End If
         Return True
      End Function

      Private mdValue As Decimal = 0D
      Private myValidator As NumberValidator
      Private _decimalDigits As Integer
      Private _negativeAllowed As Boolean
      Private _zeroAllowed As Boolean
      Private _cleared As Boolean
      Private _maxValue As Decimal
      Private _previousEmpty As ClearedState

   End Class
End Namespace
