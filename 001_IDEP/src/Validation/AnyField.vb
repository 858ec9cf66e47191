' Holds the state shared by every field kind: name, display flags, validation results, and the
' links that record which field caused another field's value to change. Derived fields call
' HandleNewValue whenever their value really changes. A field without an InfluenceGroup validates
' itself and refreshes its bound control. A field inside a group marks the fields listed through
' AssignInfluenceList as influenced and asks the group to evaluate everything. AnyValue and Clear
' give untyped access by dispatching on the concrete type, and during group initialisation each
' new value is recorded as OriginalValue so RestoreOriginalValue can return to it.
#Region "Imports"

Imports System.Globalization

#End Region

Namespace Validation
   ''' <summary>
   ''' Generic base class for all field types
   ''' </summary>
   Public MustInherit Class AnyField

      ''' <summary>
      ''' Only the influence list is created here; the value lives in the derived class and the
      ''' group link comes through the InfluenceGroup property.
      ''' </summary>
      Protected Sub New(name As String)
         _name = name
         _fieldsToInfluence = New ArrayList
      End Sub

      ''' <summary>
      ''' Returns the influence and validation flags to their starting state; the value,
      ''' OriginalValue, IsWarning and the influence list are left as they are.
      ''' </summary>
      Public Sub Reset()
         _influenced = False
         _influencedBy = Nothing
         _isValid = True
         _isEmpty = True
         _evaluated = False
      End Sub

      Public ReadOnly Property Name() As String
         Get
            Return _name
         End Get
      End Property

      ''' <summary>
      ''' DBNull becomes an empty string for text and enum fields, and makes a number field Cleared
      ''' with value 0.
      ''' </summary>
      Public Sub Clear()
         AnyValue = Convert.DBNull
      End Sub

      ''' <summary>
      ''' Dispatches on the concrete type, so any other subclass reads as Nothing and ignores
      ''' writes. A BooleanField takes the EnumField branch, so it reads and writes the
      ''' "True"/"False" string keys. Text and enum writes use invariant-culture conversion, so
      ''' Decimal 1.5 becomes "1.5" whatever the user's locale. Number writes go through
      ''' ObjectValue, which handles DBNull and non-numeric input.
      ''' </summary>
      Public Property AnyValue As Object
         Get
            ' Returns the value of the derived field type
            If TypeOf Me Is TextField Then
               Return DirectCast(Me, TextField).Value
            ElseIf TypeOf Me Is NumberField Then
               Return DirectCast(Me, NumberField).Value
            ElseIf TypeOf Me Is EnumField Then
               Return DirectCast(Me, EnumField).Value
            End If

            Return Nothing
         End Get
         Set(value As Object)
            If TypeOf Me Is TextField Then
               DirectCast(Me, TextField).Value = Convert.ToString(value, CultureInfo.InvariantCulture)
            ElseIf TypeOf Me Is NumberField Then
               DirectCast(Me, NumberField).ObjectValue = value
            ElseIf TypeOf Me Is EnumField Then
               DirectCast(Me, EnumField).Value = Convert.ToString(value, CultureInfo.InvariantCulture)
            End If
         End Set
      End Property

      Public ReadOnly Property OriginalValue As Object
         Get
            Return _OriginalValue
         End Get
      End Property
      ''' <summary>
      ''' If nothing was recorded during initialisation, the stored Nothing is written, which
      ''' empties the field the same way Clear does.
      ''' </summary>
      Public Sub RestoreOriginalValue()
         AnyValue = _OriginalValue
      End Sub

      Public Sub HandleNewValue()
         ' A standalone field counts as influenced by itself, validates alone and refreshes its
         ' control at once.
         If _influenceGroup Is Nothing Then
            Influenced = True
            Evaluate()
            If myControl IsNot Nothing Then
               myControl.UpdateDisplay()
            End If
         Else
            If _influenceGroup.Initialising Then
               ' While initialising, OriginalValue tracks the preferences by the user/program
               _OriginalValue = AnyValue
               Exit Sub
            End If

            ' Downstream fields take this field as their cause unless they already have one or
            ' were the cause of this change themselves; the second check stops two mutually linked
            ' fields from pointing at each other.
            _influenceGroup.HasChanges = True
            For Each f As AnyField In _fieldsToInfluence
               If f IsNot Nothing Then
                  If Not f.Influenced AndAlso f IsNot _influencedBy Then
                     ' Each field is attached to the field which changes its value first.
                     f.InfluencedBy = Me
                  End If
               End If
            Next

            ' Set after the loop, so a field that was already influenced keeps its earlier
            ' InfluencedBy.
            Influenced = True
            ' Skipped while the group is already evaluating, because evaluation may set values
            ' that re-enter this method, and skipped while an import is in progress.
            If Not _influenceGroup.Evaluating AndAlso Not _influenceGroup.ImportInProgress Then
               _influenceGroup.EvaluateAll()
            End If
         End If
      End Sub

      Public Property Control As EntryControls.AnyEntry
         Get
            Return myControl
         End Get
         Set(value As EntryControls.AnyEntry)
            ' Keeps the link two-way: the old control loses its Field, and the new control gets
            ' this field as its Field.
            If myControl IsNot Nothing Then
               ' Remove current link
               myControl.Field = Nothing
            End If
            If value Is Nothing Then
               myControl = Nothing
            Else
               myControl = value
               myControl.Field = Me
            End If
         End Set
      End Property

      Public Property InfluenceGroup As InfluenceGroup
         Get
            Return _influenceGroup
         End Get
         Set(value As InfluenceGroup)
            _influenceGroup = value
         End Set
      End Property

      Public Sub ClearInfluenceList()
         ' When a field is detached from its parent form, the references need to be cleared explicitly.
         _influenceGroup = Nothing
         If _fieldsToInfluence IsNot Nothing Then
            _fieldsToInfluence.Clear()
         End If
      End Sub

      ''' <summary>
      ''' Appends rather than replaces, so repeated calls accumulate; Nothing entries are dropped
      ''' but duplicates are kept.
      ''' </summary>
      Public Sub AssignInfluenceList(ByVal ParamArray fields As AnyField())
         If fields IsNot Nothing Then
            For Each f As AnyField In fields
               If f IsNot Nothing Then
                  _fieldsToInfluence.Add(f)
               End If
            Next
         End If
      End Sub

      Public Property Influenced As Boolean
         Get
            Return _influenced
         End Get
         Set(value As Boolean)
            ' Turning the flag on records the field as influenced by itself unless it was already
            ' influenced; turning it off leaves InfluencedBy in place.
            If Not _influenced And value Then
               _influencedBy = Me
            End If
            _influenced = value
         End Set
      End Property

      Public Property InfluencedBy As AnyField
         Get
            Return _influencedBy
         End Get
         Set(value As AnyField)
            ' Assigning a field marks this one influenced, and assigning Nothing clears the flag.
            _influenced = value IsNot Nothing
            _influencedBy = value
         End Set
      End Property

      ''' <summary>
      ''' True only when the cause is a different field; a self-influenced or uninfluenced field
      ''' gives False.
      ''' </summary>
      Public Function InfluencedByOther() As Boolean
         If _influencedBy Is Nothing Then
            Return False
         End If
         Return Not _influencedBy Is Me
      End Function

      Public Function IsInfluencedBy([field] As AnyField) As Boolean
         If _influencedBy Is Nothing Then
            Return False
         End If
         If [field] Is Nothing Then
            Return False
         End If
         Return _influencedBy Is [field]
      End Function

      Public Function IsInfluencedByAny(ByVal ParamArray fields As AnyField()) As Boolean
         If _influencedBy Is Nothing Then
            Return False
         End If
         ' Nothing entries never match.
         For Each f As AnyField In fields
            If f IsNot Nothing AndAlso _influencedBy Is f Then
               Return True
            End If
         Next
         Return False
      End Function

      Public Property Evaluated As Boolean
         Get
            Return _evaluated
         End Get
         Set(value As Boolean)
            _evaluated = value
         End Set
      End Property

      Public Property IsEmpty As Boolean
         Get
            Return _isEmpty
         End Get
         Set(value As Boolean)
            _isEmpty = value
         End Set
      End Property
      Public Property IsValid As Boolean
         Get
            Return _isValid
         End Get
         Set(value As Boolean)
            _isValid = value
         End Set
      End Property

      Public Property IsWarning As Boolean
         Get
            Return _isWarning
         End Get
         Set(value As Boolean)
            _isWarning = value
         End Set
      End Property


      Public MustOverride Property Validator As IAnyValidator

      Public Sub Evaluate()
         Dim v As IAnyValidator = Validator
         ' A field without a validator is treated as valid; otherwise the validator's Evaluate
         ' receives this field.
         If v Is Nothing Then
            _isValid = True
         Else
            v.Evaluate(Me)
         End If
      End Sub

      Public Property Caption As String
         Get
            Return _caption
         End Get
         Set(value As String)
            _caption = value
         End Set
      End Property

      Public Property MaxLength As Integer
         Get
            Return _maxLength
         End Get
         Set(value As Integer)
            _maxLength = value
         End Set
      End Property

      Public Property Mandatory As Boolean
         Get
            Return _mandatory
         End Get
         Set(value As Boolean)
            _mandatory = value
         End Set
      End Property

      Public Property Enabled As Boolean
         Get
            Return _enabled
         End Get
         Set(value As Boolean)
            _enabled = value
         End Set
      End Property

      Public Property Visible As Boolean
         Get
            Return _visible
         End Get
         Set(value As Boolean)
            _visible = value
         End Set
      End Property

      Public Property MandatoryByThreshold As Boolean
         Get
            Return _mandatoryByThreshold
         End Get
         Set(value As Boolean)
            _mandatoryByThreshold = value
         End Set
      End Property

      Private _influenced As Boolean
      Private _name As String
      Private _caption As String
      Private _isValid As Boolean = True
      Private _isEmpty As Boolean = True
      Private _influencedBy As AnyField
      Private _evaluated As Boolean
      Private _maxLength As Integer
      Private _mandatory As Boolean
      Private _enabled As Boolean = True
      Private _visible As Boolean = True
      Private _mandatoryByThreshold As Boolean
      ''' <summary>
      ''' Fields whose InfluencedBy is set when this field's value changes inside a group.
      ''' </summary>
      Private _fieldsToInfluence As ArrayList
      Private _influenceGroup As InfluenceGroup
      Private myControl As EntryControls.AnyEntry
      ''' <summary>
      ''' Last value set while the group was initialising.
      ''' </summary>
      Private _OriginalValue As Object
      Private _isWarning As Boolean


   End Class
End Namespace
