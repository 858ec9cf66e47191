' Holds a named set of AnyField objects that are validated together, fills and saves them from
' DataRow columns through abstract hooks, and reports overall validity, emptiness, warnings and
' the first field in error. EvaluateAll drives validation in repeated passes while fields keep
' being marked Influenced, then refreshes connected controls and raises Evaluated. The
' _loadingDataRow flag, exposed as Initialising, is raised while rows load, while fields are
' copied and while fields reset. The Utility class builds text, number and enum fields from a
' HeaderContext's threshold requirements and year info, and attaches entry controls to fields or
' removes controls whose field is Nothing.
Option Strict On
Option Explicit On

Imports IDEP.Context

Namespace Validation
    ''' <summary>
    ''' Subclasses implement OnLoadDataRow and OnSaveDataRow and register fields with AddField;
    ''' insertion order fixes evaluation order and decides which field is reported first in error.
    ''' </summary>
    Public MustInherit Class InfluenceGroup
        Implements IDisposable, Database.IDataRecord

        Public Delegate Sub EvaluatedEventHandler(ByVal isValid As Boolean)

        ''' <summary>
        ''' Raised once at the end of each EvaluateAll call with the final validity, after
        ''' Evaluating has returned to False.
        ''' </summary>
        Public Event Evaluated As EvaluatedEventHandler

        Protected Sub New(ByVal name As String)
            _Name = name
        End Sub

#Region "Public Properties"
        ''' <summary>
        ''' True only while OnLoadDataRow runs, while CopyFields assigns values and while Reset
        ''' resets the fields.
        ''' </summary>
        Private _loadingDataRow As Boolean

        Public ReadOnly Property Initialising() As Boolean
            Get
                Return _loadingDataRow
            End Get
        End Property

        Private _Name As String
        Public ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        ''' <summary>
        ''' True from the start of EvaluateAll until just before Evaluated is raised.
        ''' </summary>
        Private _evaluating As Boolean
        Public ReadOnly Property Evaluating() As Boolean
            Get
                Return _evaluating
            End Get
        End Property

        Private _ImportInProgress As Boolean
        Public Property ImportInProgress() As Boolean
            Get
                Return _ImportInProgress
            End Get
            Set(ByVal value As Boolean)
                _ImportInProgress = value
            End Set
        End Property

        ''' <summary>
        ''' Name chosen by the last EvaluateAll, or set by ForceWarning or ForceInvalid; Nothing
        ''' when no field was flagged.
        ''' </summary>
        Private _fieldInError As String
        Public ReadOnly Property FieldInError() As String Implements Database.IDataRecord.FieldInError
            Get
                Return _fieldInError
            End Get
        End Property

        ''' <summary>
        ''' Returns the named field's value as text; a null or empty name, an unknown field or a
        ''' Nothing value all give an empty string, and a DBNull value also turns into an empty
        ''' string through ToString.
        ''' </summary>
        Default Public ReadOnly Property AnyValue(ByVal fieldName As String) As String
            Get
                If String.IsNullOrEmpty(fieldName) Then
                    Return String.Empty
                End If
                Dim f As AnyField = Field(fieldName)
                If f Is Nothing OrElse f.AnyValue Is Nothing Then
                    Return String.Empty
                End If
                Return f.AnyValue.ToString
            End Get
        End Property

        Public ReadOnly Property FieldInErrorValue() As String
            Get
                ' When no field is in error the name is Nothing, which the empty-name check in
                ' AnyValue turns into an empty string.
                Return AnyValue(_fieldInError)
            End Get
        End Property

        Private _forcedEvaluation As Boolean
        ''' <summary>
        ''' True only during an EvaluateAll(True) call; it is cleared after Evaluated is raised, so
        ''' handlers of that event still see it.
        ''' </summary>
        Public ReadOnly Property ForcedEvaluation() As Boolean
            Get
                Return _forcedEvaluation
            End Get
        End Property
#End Region

#Region "Implemented for IDataRecord"
        Protected MustOverride Function OnSaveDataRow(ByVal row As DataRow) As Boolean
        Protected MustOverride Function OnLoadDataRow(ByVal row As DataRow) As Boolean

        ''' <summary>
        ''' The flag is cleared in Finally, so it drops even when loading throws; non-critical
        ''' errors are reported and give False, critical ones propagate.
        ''' </summary>
        Public Function LoadDataRow(ByVal row As DataRow) As Boolean Implements Database.IDataRecord.LoadDataRow
            _loadingDataRow = True
            Try
                Return OnLoadDataRow(row)
            Catch ex As System.Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then
                    Throw
                End If
                Return False
            Finally
                _loadingDataRow = False
            End Try
        End Function

        ''' <summary>
        ''' The specific Catch blocks must stay ahead of the System.Exception one, or they would
        ''' never be reached; a constraint violation is logged, shown to the user as an existing
        ''' value, and gives False.
        ''' </summary>
        Public Function SaveDataRow(ByVal row As DataRow) As Boolean Implements Database.IDataRecord.SaveDataRow
            Try

                Return OnSaveDataRow(row)

            Catch ex As RowNotInTableException
                'The DataRow is no longer in the corresponding DataTable
                'This situation shall not happen.
                Throw
            Catch ex As ConstraintException
                EH.Handler.Log(ex)
                Localisation.Message.ShowError("ValueAlreadyExists")
                Return False
            Catch ex As System.Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then
                    Throw
                End If
                Return False
            End Try
        End Function

#End Region

#Region "Public Manager Methods"

        Public Function Validate() As Boolean Implements Database.IDataRecord.Validate
            ' Forced, so every field is evaluated whatever its Influenced flag.
            Return EvaluateAll(True)
        End Function

        Public ReadOnly Property Enabled() As Boolean
            Get
                ' ConsultOnly is the inverse of _enabled, so this simply returns _enabled.
                Return Not ConsultOnly
            End Get
        End Property

        ''' <summary>
        ''' Defaults to True; when False, a forced EvaluateAll disables every field, which then
        ''' stops counting toward validity unless ValidateReadOnlyFields is set.
        ''' </summary>
        Private _enabled As Boolean = True
        Public Property ConsultOnly() As Boolean Implements Database.IDataRecord.ConsultOnly
            Get
                Return Not _enabled
            End Get
            Set(ByVal value As Boolean)
                _enabled = Not value
            End Set
        End Property

        Private _hasChanges As Boolean
        ''' <summary>
        ''' Only Reset clears this here; other code sets it through the property.
        ''' </summary>
        Public Property HasChanges() As Boolean Implements Database.IDataRecord.HasChanges
            Get
                Return _hasChanges
            End Get
            Set(ByVal value As Boolean)
                _hasChanges = value
            End Set
        End Property

        Private _isValid As Boolean
        ''' <summary>
        ''' Recomputed by each EvaluateAll and overridden by ForceValid and ForceInvalid; Reset sets
        ''' it to False.
        ''' </summary>
        Public Overridable ReadOnly Property IsValid() As Boolean Implements Database.IDataRecord.IsValid
            Get
                Return _isValid
            End Get
        End Property

        Private _containsErrorsThatAreNotEmpty As Boolean
        ''' <summary>
        ''' True when at least one visible, checked field is invalid and has content; EvaluateAll
        ''' uses it to prefer such a field as FieldInError over an empty one.
        ''' </summary>
        Public ReadOnly Property ContainsErrorsThatAreNotEmpty() As Boolean
            Get
                Return _containsErrorsThatAreNotEmpty
            End Get
        End Property

        Private _hasWarning As Boolean
        Public Overridable Property HasWarning() As Boolean Implements Database.IDataRecord.HasWarning
            Get
                Return _hasWarning
            End Get
            Set(ByVal value As Boolean)
                _hasWarning = value
            End Set
        End Property

        Private _isEmpty As Boolean
        ''' <summary>
        ''' Set True by Reset and at the start of each pass, and only cleared by the display loop of
        ''' EvaluateAll when it meets a visible, checked field that is not empty.
        ''' </summary>
        Public ReadOnly Property IsEmpty() As Boolean
            Get
                Return _isEmpty
            End Get
        End Property

        '***********************************
        '* User intervention:
        '* Force -> Dangerous!!!!
        '* Then it is our responsability
        '* to guarantee integrity
        '* of all fields !!!!
        '***********************************

        Public Sub ForceValid()
            ' Leaves FieldInError and HasWarning as they are; the next EvaluateAll recomputes
            ' validity and overwrites this.
            _isValid = True
        End Sub

        ''' <summary>
        ''' Marks a warning and names the field but leaves validity unchanged.
        ''' </summary>
        Public Sub ForceWarning(ByVal fieldName As String)
            _fieldInError = fieldName
            _hasWarning = True
        End Sub

        Public Sub ForceInvalid(ByVal fieldName As String)
            _fieldInError = fieldName
            ForceInvalid()
        End Sub

        Public Sub ForceInvalid()
            _isValid = False
        End Sub

#End Region 'Public

#Region "Maintain InfluenceGroup Fields"

        ''' <summary>
        ''' Typed wrapper around NameObjectCollectionBase keyed by field name; with the default
        ''' constructor keys compare case-insensitively, and BaseGet gives Nothing for a missing
        ''' key.
        ''' </summary>
        Public Class AnyFieldsList
            Inherits System.Collections.Specialized.NameObjectCollectionBase

            Public Sub New()
                MyBase.New()
            End Sub

            Default Public ReadOnly Property Item(ByVal key As String) As AnyField
                Get
                    ' A null or empty key returns Nothing without a lookup.
                    If key Is Nothing OrElse key.Length = 0 Then
                        Return Nothing
                    Else
                        Return DirectCast(BaseGet(key), AnyField)
                    End If
                End Get
            End Property

            Public Sub Add(ByVal key As String, ByVal value As AnyField)
                ' BaseAdd accepts a duplicate key: Item then returns the first field stored under
                ' that name, while enumeration yields both.
                BaseAdd(key, value)
            End Sub

            Public Shadows Function GetEnumerator() As System.Collections.IEnumerator
                ' Shadows the base enumerator, which yields key strings, so that For Each over the
                ' list yields the stored AnyField objects in insertion order.
                Return New AnyFieldEnumerator(BaseGetAllValues.GetEnumerator)
            End Function

            Public Sub Clear()
                BaseClear()
            End Sub

            ''' <summary>
            ''' Wraps the enumerator of the values array; Current casts each item to AnyField, which
            ''' holds because Add accepts only AnyField.
            ''' </summary>
            Private Class AnyFieldEnumerator
                Implements System.Collections.IEnumerator

                Private ReadOnly _enumerator As System.Collections.IEnumerator
                Public Sub New(ByVal enumerator As System.Collections.IEnumerator)
                    _enumerator = enumerator
                End Sub
                Private ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                    Get
                        Return DirectCast(_enumerator.Current, AnyField)
                    End Get
                End Property

                Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                    Return _enumerator.MoveNext()
                End Function

                Sub Reset() Implements System.Collections.IEnumerator.Reset
                    _enumerator.Reset()
                End Sub

            End Class
        End Class

        ''' <summary>
        ''' Set to Nothing by Dispose, so members that enumerate it must not be called on a disposed
        ''' group.
        ''' </summary>
        Private _fields As New AnyFieldsList

        Public ReadOnly Property Field(ByVal name As String) As AnyField
            Get
                Return _fields.Item(name)
            End Get
        End Property

        ''' <summary>
        ''' A Nothing field is ignored; otherwise the field is stored under its own Name and linked
        ''' back to this group.
        ''' </summary>
        Public Sub AddField(ByVal field As AnyField)
            If field Is Nothing Then Exit Sub

            _fields.Add(field.Name, field)
            field.InfluenceGroup = Me
        End Sub

#Region "New non-mandatory fields"
        ''' <summary>
        ''' Clears both mandatory flags on every field without re-evaluating; the next EvaluateAll
        ''' applies the change.
        ''' </summary>
        Protected Sub RelaxRequirements()
            For Each field As AnyField In _fields
                field.Mandatory = False
                field.MandatoryByThreshold = False
            Next
        End Sub
#End Region

#Region "Require fields"
        ''' <summary>
        ''' Each field is cleared, then a forced evaluation recomputes validity and refreshes the
        ''' controls.
        ''' </summary>
        Public Sub ClearFields()
            For Each field As AnyField In _fields
                field.Clear()
            Next
            Me.EvaluateAll(True)
        End Sub

        ''' <summary>
        ''' Only NumberField instances are cleared; other fields keep their values.
        ''' </summary>
        Public Sub ClearNumericFields()
            For Each field As AnyField In _fields
                If TypeOf field Is NumberField Then
                    field.Clear()
                End If
            Next
            Me.EvaluateAll(True)
        End Sub

        ''' <summary>
        ''' Fields are matched by name; for each field of this group: no source field means Clear;
        ''' numeric False and a NumberField destination means Clear; a cleared NumberField source
        ''' gives DBNull; otherwise the source value is copied. Example: with numeric False, a text
        ''' field present in both groups gets the source text while a number field is emptied.
        ''' </summary>
        Public Sub CopyFields(ByVal fromGroup As InfluenceGroup, ByVal numeric As Boolean)
            If fromGroup Is Nothing Then
                Exit Sub
            End If

            'Prevent evaluation (not in the database yet)
            _loadingDataRow = True
            For Each field As AnyField In _fields
                Dim sourceField As AnyField = fromGroup.Field(field.Name)
                If Not sourceField Is Nothing Then
                    If Not numeric AndAlso TypeOf field Is NumberField Then
                        field.Clear()
                    Else
                        Dim nf As NumberField = TryCast(sourceField, NumberField)
                        If Not nf Is Nothing AndAlso nf.Cleared Then
                            field.AnyValue = System.Convert.DBNull
                        Else
                            field.AnyValue = sourceField.AnyValue
                        End If
                    End If
                Else
                    field.Clear()
                End If
            Next
            'Continues evaluation
            _loadingDataRow = False
            ' Evaluation is forced only after the loading flag is lowered, so every copied value
            ' is checked once.
            Me.EvaluateAll(True)
        End Sub
#End Region

#Region "Reset"
        ''' <summary>
        ''' Returns the group's flags and every field to their initial state without evaluating;
        ''' HasWarning, ConsultOnly and ValidateReadOnlyFields keep their values.
        ''' </summary>
        Public Sub Reset()
            _hasChanges = False
            _isValid = False
            _isEmpty = True
            _fieldInError = Nothing
            _ImportInProgress = False
            _evaluating = False
            _loadingDataRow = True
            For Each field As AnyField In _fields
                field.Reset()
            Next
            _loadingDataRow = False
        End Sub
#End Region

#End Region 'InfluenceGroup Fields

#Region "Evaluation"

#Region " Evaluation of a Field Set."

        Private _ValidateReadOnlyFields As Boolean
        ''' <summary>
        ''' When True, visible fields that are disabled also count toward validity, warnings,
        ''' emptiness and FieldInError.
        ''' </summary>
        Public Property ValidateReadOnlyFields() As Boolean
            Get
                Return _ValidateReadOnlyFields
            End Get
            Set(ByVal value As Boolean)
                _ValidateReadOnlyFields = value
            End Set
        End Property

        Public Function EvaluateAll() As Boolean
            ' Unforced: only fields already marked Influenced are evaluated.
            Return EvaluateAll(False)
        End Function

        ''' <summary>
        ''' Runs passes until one evaluates nothing: each pass evaluates Influenced fields (all
        ''' fields on the first pass when forced), clears their Influenced flag and asks for another
        ''' pass. Example: a forced call where evaluating field B marks field A, listed before it,
        ''' as influenced takes three passes: all fields, then A, then a pass that evaluates nothing
        ''' and stops the loop.
        ''' </summary>
        Public Function EvaluateAll(ByVal force As Boolean) As Boolean
            _forcedEvaluation = force
            _evaluating = True
            _fieldInError = Nothing

            Dim _redo As Boolean
            Dim _loopCounter As Integer
            Dim _f As AnyField

            Do
                _redo = False
                _isEmpty = True 'To be evaluated: sets IsEmpty to False at 1st non-empty field.
                _hasWarning = False
                ' A group with no fields starts and stays invalid.
                _isValid = _fields.Count > 0 'initialises
                _loopCounter += 1

                For Each _f In _fields
                    ' Applied only on the first pass, because force is cleared at the end of each
                    ' pass.
                    If force AndAlso Not _enabled Then
                        _f.Enabled = False
                    End If

                    If _f.Influenced OrElse force Then
                        Try
                            _f.Evaluate() 'Evaluates the field
                        Catch ex As Exception
                            EH.Handler.Report(ex, _f.Name)
                            If EH.Handler.IsCritical(ex) Then Throw
                        End Try

                        _f.Influenced = False
                        _f.InfluencedBy = Nothing
                        _redo = True
                        _f.Evaluated = True
                    End If

                    ' Only visible fields that are enabled, or any visible field when
                    ' ValidateReadOnlyFields is set, affect the group's validity and warning.
                    If _f.Visible Then
                        If _f.Enabled OrElse _ValidateReadOnlyFields Then
                            If Not _f.IsValid Then
                                _isValid = False
                            End If
                            If _f.IsWarning Then
                                _hasWarning = True
                            End If
                        End If
                    End If
                Next

                ' Signals an audible beep from the fourth pass onward, as the group is slow to
                ' settle.
                If _loopCounter > 3 Then
                    SystemSupport.Utility.Beep(300, 100)
                End If
                ' Hard stop after the sixth pass even if _redo is set; fields marked Influenced in
                ' that pass keep the flag for the next call.
                If _loopCounter = 6 Then
                    Exit Do
                End If
                force = False
            Loop While _redo

            'Looks for the first invalid field and updates the display of the
            'fields in the FieldSet.
            _containsErrorsThatAreNotEmpty = False
            ' Refreshes the control of each field evaluated in any pass, then chooses
            ' FieldInError: normally the first non-empty invalid field, otherwise the first field
            ' that is invalid or has a warning. Example: A invalid and empty, B invalid with text,
            ' C invalid with text gives A, then B replaces it and sets the flag, and C is ignored.
            For Each _f In _fields
                With _f
                    If .Evaluated Then
                        If .Control IsNot Nothing Then
                            .Control.UpdateDisplay()
                        End If
                        ' Reset here so the next call refreshes only the fields it evaluates.
                        .Evaluated = False
                    End If
                    If _f.Visible Then
                        If _f.Enabled OrElse _ValidateReadOnlyFields Then
                            If Not _f.IsValid OrElse _f.IsWarning Then
                                If _fieldInError Is Nothing Then
                                    _fieldInError = _f.Name
                                ElseIf Not _f.IsValid Then
                                    ' While the group still counts as valid with a warning, an
                                    ' invalid field replaces the candidate whatever its content.
                                    If _isValid AndAlso
                                       _hasWarning Then
                                        _fieldInError = _f.Name
                                    ElseIf Not _containsErrorsThatAreNotEmpty AndAlso
                                          Not _f.IsEmpty Then
                                        _fieldInError = _f.Name
                                    End If
                                End If
                                If Not _f.IsValid Then
                                    _isValid = False
                                    If Not _f.IsEmpty Then
                                        _containsErrorsThatAreNotEmpty = True
                                    End If
                                End If
                                If _f.IsWarning Then
                                    _hasWarning = True
                                End If
                            End If

                            ' Emptiness is decided only in this loop, from the same visible and
                            ' checked fields.
                            If Not .IsEmpty Then
                                _isEmpty = False
                            End If
                        End If
                    End If
                End With
            Next
            ' Evaluating is cleared before the event so handlers see evaluation as finished, while
            ' ForcedEvaluation stays set for them.
            _evaluating = False
            RaiseEvent Evaluated(_isValid)
            _forcedEvaluation = False
            Return _isValid
        End Function
#End Region

#End Region 'Evaluation

#Region "Field Loader"
        ''' <summary>
        ''' Shared loaders do nothing when the field or row is Nothing; the column is read by index,
        ''' and ToString turns DBNull into an empty string.
        ''' </summary>
        Protected Shared Sub LoadField(ByVal field As TextField, ByVal row As DataRow, ByVal position As Integer)
            'field : Text Field Object
            'row : DataRow
            'position : Interger

            If Not field Is Nothing AndAlso Not row Is Nothing Then
                field.Value = row.Item(position).ToString
            End If
        End Sub

        Protected Shared Sub LoadField(ByVal field As NumberField, ByVal row As DataRow, ByVal position As Integer)
            'field : Number Field Object
            'row : DataRow
            'position : Interger

            If Not field Is Nothing AndAlso Not row Is Nothing Then
                ' The raw column object, DBNull included, is passed to the field unchanged.
                field.ObjectValue = row.Item(position)
            End If
        End Sub

        Protected Shared Sub LoadField(ByVal field As BooleanField, ByVal row As DataRow, ByVal position As Integer)
            If Not field Is Nothing AndAlso Not row Is Nothing Then
                field.Value = Rows.Utility.GetBoolean(row, position)
            End If
        End Sub

        ''' <summary>
        ''' Same as the Boolean loader, but a DBNull column then sets AnyValue to Nothing, which
        ''' AnyValue on the group reads as an empty string.
        ''' </summary>
        Protected Shared Sub LoadNullableBooleanField(ByVal field As BooleanField, ByVal row As DataRow, ByVal position As Integer)
            If Not field Is Nothing AndAlso Not row Is Nothing Then
                field.Value = Rows.Utility.GetBoolean(row, position)
                If row.Item(position) Is Convert.DBNull Then
                    field.AnyValue = Nothing
                End If
            End If
        End Sub

        Protected Shared Sub LoadField(ByVal field As EnumField, ByVal row As DataRow, ByVal position As Integer)
            'field : EnumField
            'row : DataRow Object
            'position : Integer

            If Not field Is Nothing AndAlso Not row Is Nothing Then
                ' The column value is stored as text, so DBNull gives an empty string.
                field.Value = row.Item(position).ToString
            End If
        End Sub

#End Region

#Region "Field Saver"
        ''' <summary>
        ''' Instance methods because they read IsValid: a Nothing row writes nothing; a Nothing
        ''' field writes DBNull only when the group is valid; a visible field, or any field of an
        ''' invalid group, writes its value; a hidden field of a valid group writes DBNull. Example:
        ''' hidden text in a valid group saves DBNull, while in an invalid group the text is saved.
        ''' </summary>
        Protected Sub SaveField(ByVal field As TextField, ByVal row As DataRow, ByVal position As Integer)
            'field : Text Field Object
            'row: DataRow
            'position: Integer
            If Not row Is Nothing Then
                If field Is Nothing Then
                    If Me.IsValid Then
                        row.Item(position) = Convert.DBNull
                    End If
                Else
                    If (field.Visible OrElse Not Me.IsValid) Then
                        'Timing problem in ActorX09: click ESC
                        row.Item(position) = field.Value
                    Else
                        row.Item(position) = Convert.DBNull
                    End If
                End If
            End If
        End Sub

        Protected Sub SaveField(ByVal field As NumberField, ByVal row As DataRow, ByVal position As Integer)
            'field : Number Field Object
            'row : DataRow
            'position : Integer

            If Not row Is Nothing Then
                If field Is Nothing Then
                    If Me.IsValid Then
                        row.Item(position) = Convert.DBNull
                    End If
                Else
                    If (field.Visible OrElse Not Me.IsValid) Then
                        'Timing problem in ActorX09: click ESC
                        row.Item(position) = field.ObjectValue
                    Else
                        row.Item(position) = Convert.DBNull
                    End If
                End If
            End If
        End Sub

        Protected Sub SaveField(ByVal field As BooleanField, ByVal row As DataRow, ByVal position As Integer)
            If Not row Is Nothing Then
                If field Is Nothing Then
                    If Me.IsValid Then
                        row.Item(position) = Convert.DBNull
                    End If
                Else
                    If (field.Visible OrElse Not Me.IsValid) Then
                        'Timing problem in ActorX09: click ESC
                        If (Not field.IsValid OrElse field.AnyValue Is String.Empty) AndAlso _
                            row.Table.Columns(position).AllowDBNull Then
                            row.Item(position) = Convert.DBNull
                        Else
                            row.Item(position) = field.Value
                        End If
                    Else
                        row.Item(position) = Convert.DBNull
                    End If
                End If
            End If
        End Sub

        Protected Sub SaveField(ByVal field As EnumField, ByVal row As DataRow, ByVal position As Integer)
            'field : EnumField
            'row : DataRow Object
            'position : Integer
            If Not row Is Nothing Then
                If field Is Nothing Then
                    If Me.IsValid Then
                        row.Item(position) = Convert.DBNull
                    End If
                Else
                    If (field.Visible OrElse Not Me.IsValid) Then
                        'Timing problem in ActorX09: click ESC
                        row.Item(position) = field.Value
                    Else
                        row.Item(position) = Convert.DBNull
                    End If
                End If
            End If
        End Sub
#End Region

#Region " Set fields' Control to Nothing: to be called whenever a fieldset corresponds to a form which is going to be closed (to release controls)"
        ''' <summary>
        ''' Drops every field's control reference so the form's controls can be released when it
        ''' closes.
        ''' </summary>
        Public Sub DisconnectControls()
            For Each f As AnyField In _fields
                f.Control = Nothing
            Next
        End Sub
#End Region

#Region "Implementation of the IDisposable Interface"
        Public ReadOnly Property IsDisposed() As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' When disposing, each field is detached from its control, influence list, group and
        ''' validator before the list is cleared; the disposed flag makes a second call skip that
        ''' work.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not _disposed Then
                If disposing AndAlso (Not _fields Is Nothing) Then
                    For Each field As AnyField In _fields
                        field.Control = Nothing
                        field.ClearInfluenceList()
                        field.InfluenceGroup = Nothing
                        field.Validator = Nothing
                    Next
                    _fields.Clear()
                End If
            End If
            ' Runs on every call, so the list reference is dropped even when disposing is False.
            _fields = Nothing
            _disposed = True
        End Sub

        Private _disposed As Boolean
#End Region
    End Class

    ''' <summary>
    ''' Shared helpers that build fields from context data and link fields to entry controls.
    ''' </summary>
    Public NotInheritable Class Utility

        Private Sub New()
            'prevents instances of this class
        End Sub

        Public Shared Sub AssignInfluenceList(ByVal field As AnyField, ByVal ParamArray fieldsToInfluence() As AnyField)
            ' A Nothing field is skipped; otherwise the field receives the list of fields it
            ' influences.
            If Not field Is Nothing Then field.AssignInfluenceList(fieldsToInfluence)
        End Sub

        Public Shared Function SetupTextField(ByVal fieldName As String, ByVal fieldSet As InfluenceGroup) As TextField
            'fieldName : String
            'fieldSet : Validation.InfluenceGroup
            Return New TextField(fieldName, fieldSet) With {.MaxLength = OverallContext.FieldLength(fieldName)}
        End Function

        ''' <summary>
        ''' Returns Nothing when the context or its threshold category is missing or when the field
        ''' is not applicable, so callers must accept Nothing; non-critical errors also give
        ''' Nothing, while critical ones are rethrown wrapped with the field name.
        ''' </summary>
        Public Shared Function SetupTextField(ByVal hc As HeaderContext, ByVal fieldName As String, ByVal validator As TextValidator, ByVal fieldSet As InfluenceGroup) As TextField
            'hc : Context Header Object
            'fieldName : String
            'validator : Validator Object
            'fieldSet : Influence Group
            Try
                Dim f As TextField = Nothing
                If hc Is Nothing OrElse hc.ThresholdCategory Is Nothing Then
                    Return Nothing
                End If
                If hc.ThresholdCategory.FieldRequirement(fieldName).Applicable Then
                    f = New TextField(fieldName, validator, fieldSet) With {.Mandatory = hc.ThresholdCategory.FieldRequirement(fieldName).Mandatory}
                    ' MandatoryByThreshold keeps the requirement's value separately from
                    ' Mandatory, and RelaxRequirements clears both.
                    f.MandatoryByThreshold = f.Mandatory
                    f.MaxLength = hc.YearInfo.FieldLength(fieldName)
                End If
                Return f
            Catch ex As Exception
                EH.Handler.Report(ex, fieldName)
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex, fieldName)
                End If
                Return Nothing
            End Try
        End Function

        Public Shared Function SetupNumberField(ByVal hc As HeaderContext, ByVal fieldName As String, ByVal validator As NumberValidator, ByVal fieldSet As InfluenceGroup) As NumberField
            'hc : Context Header Object
            'fieldName : String
            'validator : Validator Object
            'fieldSet : Influence Group
            Return SetupNumberField(hc, fieldName, validator, fieldName, fieldSet)
        End Function

        ''' <summary>
        ''' Requirements, length, maximum, decimals and zero rule are looked up by dependsOnField,
        ''' not fieldName, so a field can take its rules from another; negatives are allowed only
        ''' for a Change return type.
        ''' </summary>
        Public Shared Function SetupNumberField(ByVal hc As HeaderContext, ByVal fieldName As String, ByVal validator As NumberValidator, ByVal dependsOnField As String, ByVal fieldSet As InfluenceGroup) As NumberField
            Try
                Dim f As NumberField = Nothing
                If hc Is Nothing OrElse hc.ThresholdCategory Is Nothing Then
                    Return Nothing
                End If
                If hc.ThresholdCategory.FieldRequirement(dependsOnField).Applicable Then
                    f = New NumberField(fieldName, validator, fieldSet)
                    With f
                        Dim FieldReq As FieldRequirement = hc.ThresholdCategory.FieldRequirement(dependsOnField)
                        .Mandatory = FieldReq.Mandatory
                        .MandatoryByThreshold = .Mandatory
                        .ZeroAllowed = FieldReq.ZeroAllowed
                        .MaxLength = hc.YearInfo.FieldLength(dependsOnField)
                        .MaxValue = hc.YearInfo.MaxValue(dependsOnField)
                        .DecimalDigits = hc.YearInfo(dependsOnField)
                        .NegativeAllowed = hc.ReturnType = IDEP.Types.ReturnType.Change
                    End With
                End If

                Return f
            Catch ex As Exception
                EH.Handler.Report(ex, fieldName, dependsOnField)
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex, fieldName, dependsOnField)
                End If
                Return Nothing
            End Try
        End Function

        Public Shared Function SetupEnumField(ByVal hc As HeaderContext, ByVal fieldName As String, ByVal validator As EnumValidator, ByVal fieldSet As InfluenceGroup) As EnumField
            'hc : Context Header Object
            'fieldName : String
            'validator : Validator Object
            'fieldSet : Influence Group
            Return SetupEnumField(hc, fieldName, validator, fieldName, fieldSet)
        End Function

        ''' <summary>
        ''' Same pattern as the number builder: the requirement for dependsOnField decides whether
        ''' the field exists and whether it is mandatory, and its length comes from the year info.
        ''' </summary>
        Public Shared Function SetupEnumField(ByVal hc As HeaderContext, ByVal fieldName As String, ByVal validator As EnumValidator, ByVal dependsOnField As String, ByVal fieldSet As InfluenceGroup) As EnumField
            'hc : Context Header Object
            'fieldName: String -> Name of the field 
            'validator : EnumValidator -> Type of enumalator (Corresponds to)
            'dependsOnField : String
            'fieldSet : InfluenceGroup Object
            'f : EnumField
            Try
                Dim f As EnumField = Nothing
                If hc Is Nothing OrElse hc.ThresholdCategory Is Nothing Then
                    Return Nothing
                End If
                Dim FieldReq As FieldRequirement = hc.ThresholdCategory.FieldRequirement(dependsOnField)
                If FieldReq.Applicable Then
                    f = New EnumField(fieldName, validator, fieldSet) With {.Mandatory = FieldReq.Mandatory}
                    f.MandatoryByThreshold = f.Mandatory
                    f.MaxLength = hc.YearInfo.FieldLength(dependsOnField)
                End If
                Return f
            Catch ex As Exception
                EH.Handler.Report(ex, fieldName, dependsOnField)
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex, fieldName, dependsOnField)
                End If
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' A Nothing control gives False; a Nothing field removes the control from its parent and
        ''' hides it, and the function then returns False by reaching its end; otherwise the control
        ''' is wrapped and attached to the field.
        ''' </summary>
        Public Shared Function ConnectControl(ByVal field As AnyField, ByVal basicControl As System.Windows.Forms.Control) As Boolean
            'field : Any Field Object
            'basicControl: Control
            If basicControl Is Nothing Then
                Return False
            ElseIf field Is Nothing Then
                If basicControl.Parent IsNot Nothing Then
                    basicControl.Parent.Controls.Remove(basicControl)
                    basicControl.Visible = False
                End If
            Else
                field.Control = New EntryControls.Wrapper(basicControl)
                Return True
            End If
        End Function

        ''' <summary>
        ''' Same rules as for plain controls, but the entry control is attached directly; a
        ''' BooleanField shown in an EnumEntry is limited to the Description column.
        ''' </summary>
        Public Shared Function ConnectControl(ByVal field As AnyField, ByVal entryControl As EntryControls.AnyEntry) As Boolean
            'field : Any Field
            'entryControl : AnyEntry Object
            If entryControl Is Nothing Then
                Return False
            ElseIf field Is Nothing Then
                If entryControl.Parent IsNot Nothing Then
                    entryControl.Parent.Controls.Remove(entryControl)
                    entryControl.Visible = False
                End If
                Return False
            Else
                If TypeOf field Is BooleanField AndAlso TypeOf entryControl Is EntryControls.EnumEntry Then
                    DirectCast(entryControl, EntryControls.EnumEntry).AssignShowFields(New Caching.CacheColumn() {Caching.CacheColumn.Description})
                End If
                field.Control = entryControl
                Return True
            End If
        End Function
    End Class

End Namespace
