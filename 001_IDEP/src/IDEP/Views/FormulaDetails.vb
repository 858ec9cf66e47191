Imports IDEP.Actors
Imports IDEP.FieldSets
Imports Validation

Namespace IDEP.Views
    ''' <summary>
    ''' A DetailsForm for Formula.
    ''' </summary>
    Public Class FormulaDetails

        Private WithEvents myFieldSet As FormulaRecord

        ''' <summary>
        ''' Layout of the variable row as it stands after OnSetupForm, so the term layout can be
        ''' restored after expression mode.
        ''' </summary>
        Private _orgVariableTop As Integer
        Private _orgVariableHeight As Integer
        Private _orgComment As String

        Public Sub New()
            'This call is required by the Windows Form Designer.
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' Creates a new Formula DetailsForm.
        ''' </summary>
        ''' <param name="actor">The FormulaActor for which to create the detailsform.</param>
        Public Sub New(ByVal actor As FormulaActor, ByVal listActor As ActorX.ListActor)
            'call base implementation
            MyBase.New(actor, listActor)
            'This call is required by the Windows Form Designer.
            InitializeComponent()
            ' Without an actor, no controls are bound and myFieldSet stays Nothing.
            If actor IsNot Nothing Then
                myFieldSet = actor.FieldSet
                'connect the controls to the record fields
                ConnectControls(myFieldSet)
            End If
        End Sub

        Protected Overrides Sub OnUpdateView()
            myFieldSet.EvaluateAll(True)
        End Sub

        ''' <summary>
        ''' Connects the controls on the view to the record.
        ''' </summary>
        ''' <param name="record">The record to connect to.</param>
        Private Sub ConnectControls(ByVal record As FormulaRecord)
            'connect the controls to the record fields
            If record IsNot Nothing Then
                With record
                    Validation.Utility.ConnectControl(.KeyField, fldFormulaName)
                    Validation.Utility.ConnectControl(.UseAnExpression, fldUseAnExpression)
                    Validation.Utility.ConnectControl(.MultInvoice, fldMultInvoice)
                    Validation.Utility.ConnectControl(.MultNetMass, fldMultNetMass)
                    Validation.Utility.ConnectControl(.MultUnits, fldMultUnits)
                    Validation.Utility.ConnectControl(.Constant, fldConstant)
                    Validation.Utility.ConnectControl(.Variable, fldVariable)
                    Validation.Utility.ConnectControl(.Description, fldDescription)
                End With
            End If
        End Sub

        Protected Overrides Sub OnSetupForm()
            'match all the captions to one another
            Dim g As Graphics = CreateGraphics()
            fldFormulaName.MatchCaptions(fldDescription, g)
            g.Dispose()
            'add a plus sign (= empty string) to all the multipliyers
            fldMultUnits.Text = "+ "
            fldMultNetMass.Text = "+ "
            fldMultUnits.Text = "+ "
            fldConstant.Text = "+ "
            fldVariable.Text = "+ "
            'add an equals sign to the mult intoice
            fldMultInvoice.Text &= " = "
            'add a multiplication sign to the labels
            lblInvoiceValue.Text = " * " & lblInvoiceValue.Text & " ( = A )"
            ' These letters match the legend shown in expression mode: B is supplementary units
            ' and C is net mass, which differs from the row order.
            lblNetMass.Text = " * " & lblNetMass.Text & " ( = C )"
            lblSupplementaryUnits.Text = " * " & lblSupplementaryUnits.Text & " ( = B )"
            lblConstant.Text = " * " & lblConstant.Text
            lblFreeVariable.Text = " " & lblFreeVariable.Text & " ( = D )"
            'extend the description
            fldDescription.Width = grpFormula.Width - fldDescription.Left
            'apply shrink to fit
            ShrinkToFit(False)
            'record sizes
            _orgVariableTop = pnlVariable.Top
            ' Taken after ShrinkToFit so that restoring uses the shrunk layout.
            _orgVariableHeight = pnlVariable.Height
            _orgComment = lblFreeVariable.Text
        End Sub

        ''' <summary>
        ''' Runs after each evaluation of the record. It sets the message and the OK button, then
        ''' switches between term layout and expression layout. Both branches set every moved
        ''' property, so toggling UseAnExpression either way gives a full layout.
        ''' </summary>
        Private Sub myFieldSet_Evaluated(ByVal isValid As Boolean) Handles myFieldSet.Evaluated
            Message = Utility.FieldSetErrorMessage(myFieldSet, ContextName)

            OkButton.Enabled = isValid

            If myFieldSet.UseAnExpression.Value Then 'using an expression
                'resize panel and change caption
                pnlVariable.Top = pnlInvoiceValue.Top
                ' The panel fills the group with the invoice row's top margin at top and bottom.
                ' With designer sizes that is 190 - 16 * 2 = 158 high, starting at 16.
                pnlVariable.Height = grpFormula.Height - pnlInvoiceValue.Top * 2
                ' The 24-high entry sits on top, and the legend fills the rest of the panel below
                ' it.
                lblFreeVariable.Top = 30
                lblFreeVariable.Left = 0
                lblFreeVariable.Height = pnlVariable.Height - 30
                lblFreeVariable.Width = pnlVariable.Width - 1
                lblFreeVariable.Text = Localisation.ResourceManager.GetCaption("FormulaComment") & vbNewLine & _
                    "A - " & Localisation.ResourceManager.GetCaption("InvoiceValue") & vbNewLine & _
                    "B - " & Localisation.ResourceManager.GetCaption("SupplementaryUnits") & vbNewLine & _
                    "C - " & Localisation.ResourceManager.GetCaption("NetMass") & vbNewLine & _
                    "D - " & Localisation.ResourceManager.GetCaption("FreeVariable") & vbNewLine & _
                    "E - " & Localisation.ResourceManager.GetCaption("FreeVariable")

                'resize variable
                fldVariable.Text = fldMultInvoice.Text
                fldVariable.Left = 0
                fldVariable.Width = pnlVariable.Width - 1

                'uppercase
                fldVariable.CharacterCasing = CharacterCasing.Upper
                fldVariable.TextAlign = ContentAlignment.MiddleLeft

                ' In expression mode only the variable row is visible.
                pnlConstant.Visible = False
                pnlInvoiceValue.Visible = False
                pnlNetMass.Visible = False
                pnlUnits.Visible = False
            Else
                'reset sizes
                pnlVariable.Top = _orgVariableTop
                pnlVariable.Height = _orgVariableHeight
                ' In the designer the variable label has the same position and size as the
                ' constant label, so that label's geometry serves as the reference.
                lblFreeVariable.Top = lblConstant.Top
                lblFreeVariable.Left = lblConstant.Left
                lblFreeVariable.Height = lblConstant.Height
                lblFreeVariable.Width = lblConstant.Width
                ' Restores the caption with the " ( = D )" suffix built in OnSetupForm, replacing
                ' the A-E legend.
                lblFreeVariable.Text = _orgComment

                'resize variable
                fldVariable.Left = fldConstant.Left
                fldVariable.Width = fldConstant.Width

                'normal casing
                fldVariable.CharacterCasing = CharacterCasing.Normal
                fldVariable.TextAlign = ContentAlignment.MiddleRight
                ' Puts back the "+ " prefix set in OnSetupForm.
                fldVariable.Text = "+ "

                pnlConstant.Visible = True
                pnlInvoiceValue.Visible = True
                pnlNetMass.Visible = True
                pnlUnits.Visible = True
            End If

            'apply max lenght to the textbox itself (entry MaxLength does not account for multiselect)
            DirectCast(fldVariable.Controls(0), TextBox).MaxLength = myFieldSet.Variable.MaxLength
        End Sub

    End Class

End Namespace
