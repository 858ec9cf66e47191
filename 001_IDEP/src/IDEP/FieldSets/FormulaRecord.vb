' Holds one named statistical formula from the Formulas table. Column 2 stores the formula either
' as a pipe-separated list "invoice|net mass|units|constant|variable" of coefficients or as a free
' expression. OnLoadDataRow detects which form is stored and sets UseAnExpression, and
' OnSaveDataRow writes back the form that this flag selects, with the description in column 3.
' Toggling UseAnExpression re-evaluates the coefficient fields and the variable: valFormulaValue
' hides the coefficients in expression mode, while valVariable builds an expression text from them
' on switching and checks its syntax. FormatFormula renders a stored column-2 value for display
' without needing a record.
Imports IDEP.Context
Imports Jalvedor
Imports System.Globalization
Imports Validation

Namespace IDEP.FieldSets

    Public Class FormulaRecord
        Inherits KeyFieldSet

#Region "Public properties"
        Public ReadOnly Property MultInvoice() As NumberField
            Get
                Return _multInvoice
            End Get
        End Property

        Public ReadOnly Property MultNetMass() As NumberField
            Get
                Return _multNetMass
            End Get
        End Property

        Public ReadOnly Property MultUnits() As NumberField
            Get
                Return _multUnits
            End Get
        End Property

        Public ReadOnly Property Constant() As NumberField
            Get
                Return _constant
            End Get
        End Property

        Public ReadOnly Property Variable() As TextField
            Get
                Return _variable
            End Get
        End Property

        Public ReadOnly Property Description() As TextField
            Get
                Return _description
            End Get
        End Property

        Public ReadOnly Property UseAnExpression() As BooleanField
            Get
                Return _useAnExpression
            End Get
        End Property
#End Region

#Region "Public methods"
        Public Sub New(ByVal psiContext As Context.PsiContext)
            MyBase.New(psiContext, psiContext.CcStatisticalFormulas, "Formulas", "FormulaName")
            SetupFields()
            AssignInfluenceLists()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Renders column-2 text with A for invoice, B for units and C for net mass, each number
        ''' formatted in the local culture. For example, "2|0|1.5|0|X" gives "A·2 + B·1.5 + X": the
        ''' net mass and the constant, both exactly "0", are dropped, and the variable is appended
        ''' unchanged. Null or DBNull gives an empty string, and a pipe list whose parts are all
        ''' empty returns Nothing.
        ''' </summary>
        Public Shared Function FormatFormula(ByVal value As Object) As String
            Dim v As String, w() As String, s As String, t As String

            If value Is Convert.DBNull OrElse value Is Nothing Then
                Return String.Empty
            Else
                v = value.ToString
            End If
            ' Text without a pipe is a free expression and is returned unchanged. Appending six
            ' pipes makes sure indices 0 to 4 exist even for a short list such as "2|3".
            If v.IndexOf("|") < 0 Then Return v
            w = (v & "||||||").Split("|")
            s = Nothing
            If w(0).Length > 0 AndAlso w(0) <> "0" Then s = "A·" & FormatValue(w(0))

            ' proper order is B first...
            If w(2).Length > 0 AndAlso w(2) <> "0" Then t = "B·" & FormatValue(w(2)) : If s Is Nothing Then s = t Else s &= " + " & t
            ' ... and C then
            If w(1).Length > 0 AndAlso w(1) <> "0" Then t = "C·" & FormatValue(w(1)) : If s Is Nothing Then s = t Else s &= " + " & t

            ' The constant is shown without a letter. The variable at index 4 is appended whenever
            ' it is non-empty, even when it is "0".
            If w(3).Length > 0 AndAlso w(3) <> "0" Then t = FormatValue(w(3)) : If s Is Nothing Then s = t Else s &= " + " & t
            If w(4).Length > 0 Then t = w(4) : If s Is Nothing Then s = t Else s &= " + " & t

            Return s
        End Function
#End Region

#Region "Class variables"
        Private _multInvoice As NumberField
        Private _multNetMass As NumberField
        Private _multUnits As NumberField
        Private _constant As NumberField
        Private _variable As TextField
        Private _description As TextField
        Private _useAnExpression As BooleanField
#End Region

#Region "Protected methods"
        Protected Overrides Function OnLoadDataRow(ByVal row As DataRow) As Boolean
            MyBase.OnLoadDataRow(row)
            Dim ms As String, s() As String
            ms = row(2).ToString
            ' The coefficient form is chosen when the text contains a pipe or, outside the PT
            ' member state, when it is empty. For PT, an empty column therefore loads as an empty
            ' expression. The same six-pipe padding as in FormatFormula keeps indices 0 to 4
            ' available.
            If ms.IndexOf("|") >= 0 OrElse (ms = String.Empty AndAlso OverallContext.MemberState <> Culture.EU.MemberState.PT) Then
                s = (row(2).ToString & "||||||").Split("|")
                _multInvoice.Cleared = False : _multInvoice.Value = Alternative.ToDecimal(s(0))
                _multNetMass.Cleared = False : _multNetMass.Value = Alternative.ToDecimal(s(1))
                _multUnits.Cleared = False : _multUnits.Value = Alternative.ToDecimal(s(2))
                _constant.Cleared = False : _constant.Value = Alternative.ToDecimal(s(3))
                _variable.Value = s(4)
                _useAnExpression.Value = False
            Else
                ' In expression mode the coefficients are zeroed and marked Cleared, and the whole
                ' column text becomes the variable.
                _multInvoice.Cleared = True : _multInvoice.Value = 0D
                _multNetMass.Cleared = True : _multNetMass.Value = 0D   ' reset
                _multUnits.Cleared = True : _multUnits.Value = 0D       ' reset
                _constant.Cleared = True : _constant.Value = 0D         ' reset
                _variable.Value = ms
                _useAnExpression.Value = True
            End If
            InfluenceGroup.LoadField(_description, row, 3)
            Return True
        End Function

        Protected Overrides Function OnSaveDataRow(ByVal row As DataRow) As Boolean
            MyBase.OnSaveDataRow(row)
            If _useAnExpression.Value Then
                row(2) = _variable.Value
            Else
                ' The five values are joined in the order the load reads them, with
                ' invariant-culture numbers. The sixth array slot is never filled and joins as
                ' empty, giving text such as "2|0|1.5|0|X|".
                Dim recordDetails(5) As String
                recordDetails(0) = _multInvoice.Value.ToString(CultureInfo.InvariantCulture)
                recordDetails(1) = _multNetMass.Value.ToString(CultureInfo.InvariantCulture)
                recordDetails(2) = _multUnits.Value.ToString(CultureInfo.InvariantCulture)
                recordDetails(3) = _constant.Value.ToString(CultureInfo.InvariantCulture)
                recordDetails(4) = _variable.Value.ToString(CultureInfo.InvariantCulture)
                row(2) = String.Join("|", recordDetails)
            End If
            SaveField(_description, row, 3)
            Return True
        End Function
#End Region

#Region "Private methods"
        Private Sub SetupFields()

            _useAnExpression = New BooleanField("UseAnExpression", Me, "Y", "N")
            _multInvoice = New NumberField("MultInvoice", New valFormulaValue, Me)
            InitFormulaField(_multInvoice)
            _multNetMass = New NumberField("MultNetMass", New valFormulaValue, Me)
            InitFormulaField(_multNetMass)
            _multUnits = New NumberField("MultUnits", New valFormulaValue, Me)
            InitFormulaField(_multUnits)
            _constant = New NumberField("MultConstant", New valFormulaValue, Me)
            InitFormulaField(_constant)
            _variable = Validation.Utility.SetupTextField("MultVariable", Me)
            With _variable
                .Validator = New valVariable
            End With
            _description = Validation.Utility.SetupTextField("Description", Me)
        End Sub

        Private Sub AssignInfluenceLists()
            ' Flipping UseAnExpression re-evaluates each coefficient field and the variable. This
            ' lets valFormulaValue switch their visibility and valVariable rebuild the expression.
            Validation.Utility.AssignInfluenceList(_useAnExpression, _multInvoice, _multNetMass, _multUnits, _constant, _variable)
        End Sub

        Private Shared Function FormatValue(ByVal value As String) As String
            Return Alternative.ToDecimal(value).ToString("#,##0.######", Culture.Settings.LocalCulture)
        End Function
#End Region

#Region "Field validators"
        Private Shared Sub InitFormulaField(ByVal field As NumberField)
            With field
                .NegativeAllowed = True
                ' Decimal digits and maximum length are looked up by field name in the latest
                ' year's configuration, so the names given in SetupFields, including MultConstant
                ' for the constant, must match those entries.
                .DecimalDigits = OverallContext.LatestYearInfo(.Name)
                .MaxLength = OverallContext.LatestYearInfo.FieldLength(.Name)
                .ZeroAllowed = True
                .Mandatory = False
            End With
        End Sub

        Private Class valFormulaValue
            Inherits NumberValidator
            Public Overrides Sub Evaluate(ByVal [field] As NumberField)
                ' Coefficient fields are shown only in coefficient mode. This validator does not
                ' clear their values when it hides them.
                If DirectCast([field].InfluenceGroup, FormulaRecord).UseAnExpression.Value Then
                    [field].Visible = False
                Else
                    [field].Visible = True
                End If
                MyBase.Evaluate([field])
            End Sub
        End Class

        Private Class valVariable
            Inherits TextValidator
            Public Overrides Sub Evaluate(ByVal [field] As TextField)
                Dim rec As FormulaRecord
                rec = [field].InfluenceGroup
                If rec.UseAnExpression.Value Then
                    [field].MaxLength = 90
                    ' On switching into expression mode, an expression is built from the
                    ' coefficients: A invoice, B units, C net mass, D the existing variable. "<>
                    ' Nothing" is "<> 0" for decimals, so zero coefficients are
                    ' dropped. For example, invoice 2, units 0.5 and a non-empty variable give
                    ' "2*A+0.5*B+D", with the local decimal separator.
                    If [field].IsInfluencedBy(rec.UseAnExpression) Then
                        Dim s As String = String.Empty
                        If rec.MultInvoice.Value <> Nothing Then
                            s = rec.MultInvoice.Value.ToString(Culture.Settings.LocalCulture) & "*A"
                        End If
                        If rec.MultUnits.Value <> Nothing Then
                            ' A "+" goes only before a positive term, because a negative value
                            ' brings its own minus sign. Invoice 2 and units -1 give "2*A-1*B",
                            ' and with no invoice term, units -1 start the text as "-1*B".
                            If s <> "" AndAlso rec.MultUnits.Value > 0 Then s &= "+"
                            s &= rec.MultUnits.Value.ToString(Culture.Settings.LocalCulture) & "*B"
                        End If
                        If rec.MultNetMass.Value <> Nothing Then
                            If s <> "" AndAlso rec.MultNetMass.Value > 0 Then s &= "+"
                            s &= rec.MultNetMass.Value.ToString(Culture.Settings.LocalCulture) & "*C"
                        End If
                        If rec.Constant.Value <> Nothing Then
                            If s <> "" AndAlso rec.Constant.Value > 0 Then s &= "+"
                            s &= rec.Constant.Value.ToString(Culture.Settings.LocalCulture)
                        End If
                        If [field].Value <> String.Empty Then
                            If s <> "" Then s &= "+"
                            s &= "D"
                        End If
                        [field].Value = s
                    End If
                    ' In expression mode the text is required, limited to 90 characters and
                    ' upper-cased with the invariant culture before the base checks run.
                    [field].Mandatory = True
                    [field].Value = [field].Value.ToUpper(CultureInfo.InvariantCulture)
                    MyBase.Evaluate([field])
                    ' A non-empty expression is accepted when
                    ' Formulas.Evaluator.CheckFormulaSyntax passes. A failing one that ends in an
                    ' operator or an opening parenthesis, such as "2*A+", is treated as unfinished
                    ' and flagged empty as well as invalid. Any other failure is only invalid.
                    If Not [field].IsEmpty Then
                        If Formulas.Evaluator.CheckFormulaSyntax([field].Value) Then
                            [field].IsValid = True
                        ElseIf "+*-^/(".IndexOf(Global.Strings.Utility.Right([field].Value, 1)) >= 0 Then
                            [field].IsValid = False
                            [field].IsEmpty = True
                        Else
                            [field].IsValid = False
                        End If
                    End If
                Else
                    [field].MaxLength = 20
                    ' When the field is still mandatory, as expression mode leaves it, the
                    ' expression text is discarded on returning to coefficient mode. The variable
                    ' then becomes optional, with at most 20 characters.
                    If [field].Mandatory Then [field].Value = String.Empty
                    [field].Mandatory = False
                    MyBase.Evaluate([field])
                End If
            End Sub
        End Class
#End Region
    End Class

End Namespace
