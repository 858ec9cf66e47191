' The form collects report options through a field set whose fields are bound to option buttons,
' pickers and check boxes, and hands them to an output object that produces the report.
' OnSetupForm binds the controls, loads and checks stored values, shows the printer and lays out
' the two group boxes, while field-set evaluation switches the OK button on or off. OnOkClick
' saves the fields, registers AfterReport as the outputter's callback and starts the report; _busy
' blocks a second run meanwhile and turns Cancel into an interrupt request. F2 on the selection
' picker opens a goods-code browser that writes its choice back through FillInCN8Code, and closing
' the form ends that browser session.
#Region "Imports"

Imports Gui.LayoutManager

Imports IDEP.Output

Imports Validation
Imports Validation.Utility

#End Region

Namespace IDEP.Views
''' <summary>
''' Inputs report specifications, and sends them to the <see cref="IDEP.Output.Report">outputter</see>
''' </summary>
Partial Public Class Report
    Inherits ViewX.DetailsForm

#Region "New/Dispose"

    ''' <summary>
    ''' Leaves myFieldSet and _outputter unassigned; the constructor taking a parent form is the one
    ''' that creates them.
    ''' </summary>
    Public Sub New()
        MyBase.New
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' OnSetupForm, OnOkClick and AfterReport use myFieldSet and _outputter without checking for
    ''' Nothing, so both are created here.
    ''' </summary>
    Public Sub New(parentForm As Form)
        MyBase.New(Nothing, parentForm)
        InitializeComponent()
        AssignContextName("Report")
        Me.RestoreMode = ViewX.RestoreKind.Location
        Me.PanelContents.Tag = "-"
        Me.myFieldSet = New FieldSets.Gui.ReportRecord()
        Me._outputter = New IDEP.Output.Report()
        SetIcon(MenuHandling.ImageIndex.Report)
    End Sub

#End Region

    Protected Overrides Sub OnSetupForm()
        Me.pckReturnFlow.AssignAlternateShowFields()

        ' The bindings are made before LoadDataRow and EvaluateAll below, so the loaded and
        ' evaluated values reach these controls.
        ConnectControl(myFieldSet.PartnerCountry, optPartnerCountry)
        ConnectControl(myFieldSet.OriginCountry, optOriginCountry)
        ConnectControl(myFieldSet.PartnerVat, optPartnerVat)
        ConnectControl(myFieldSet.TotalsByPsi, optTotalsByPsi)
        ConnectControl(myFieldSet.SpecialTotal, optSpecialTotal)
        ConnectControl(myFieldSet.Cn8Code, optCn8Code)
        ConnectControl(myFieldSet.TransactionsByPartner, optTransactionsByPartner)
        ConnectControl(myFieldSet.Procedure, optProcedure)

        ConnectControl(myFieldSet.ReturnFlow, pckReturnFlow)
        ConnectControl(myFieldSet.FromPeriod, pckFromPeriod)
        ConnectControl(myFieldSet.ToPeriod, pckToPeriod)
        ConnectControl(myFieldSet.ReturnNumber, pckReturnNumber)
        ConnectControl(myFieldSet.Selection, pckSelection)

        ConnectControl(myFieldSet.UsePsiGoodsCode, chkUsePsiGoodsCode)
        ConnectControl(myFieldSet.ShowUnitQualifier, chkShowUnitQualifier)
        ConnectControl(myFieldSet.Landscape, optLandscape)
        ConnectControl(myFieldSet.Portrait, optPortrait)

        myFieldSet.LoadDataRow(Nothing)
        myFieldSet.EvaluateAll(True)

        ' A stored selection that is non-empty but invalid is cleared, so a leftover value does
        ' not keep the form invalid when it opens.
        If Not (myFieldSet.Selection.IsEmpty OrElse myFieldSet.Selection.IsValid) Then
            myFieldSet.Selection.Value=String.Empty
            End If

        With New Settings.Preferences
            ' When no printer is found, the "NoPrinter" message becomes the label text; OnOkClick
            ' compares the label with that same message to refuse printing.
            Dim _printer As String = Printing.Utility.GetPrinter(.Printer)
            If (_printer Is Nothing) Then
                Me.lblPrinter.Text = Localisation.ResourceManager.GetMessage("NoPrinter")
            Else
                Me.lblPrinter.Text = _printer
                End If

            Utility.ConnectF2Handler(pckSelection)
            AddHandler pckSelection.F2, AddressOf StartCN8Selection

            ' Passes an array with one unset slot as the show columns.
            pckReturnNumber.AssignShowFields(New Caching.CacheColumn(0) {})
            Utility.ConnectF2Handler(pckReturnNumber)
            pckReturnNumber.OverruleAutomaticTab = True

            ExFR_ShowWarning()

            AlignCaptions(PanelContents)
            LayoutContainer(PanelContents)

            ' Both group boxes get the taller height, e.g. 120 and 150 become 150 each, before
            ' ShrinkToFit sizes the form around them.
            Dim _height As Integer = Math.Max(grpOptions.Height, grpReport.Height)
            grpOptions.Height = _height
            grpReport.Height = _height
            ShrinkToFit(False, False)

            grpReport.TabIndex = 0
            grpOptions.TabIndex = 1
            ' _tabIndex starts at 0, so the controls in grpOptions get 0, 1, 2… in collection
            ' order; this includes the warning label from ExFR_ShowWarning, whose TabStop is set
            ' back to True here.
            Dim _tabIndex As Integer
            Me.ActiveControl = pckSelection
            For Each _ctl As Control In grpOptions.Controls
                _ctl.TabStop = True
                _ctl.TabIndex = _tabIndex
                _tabIndex += 1
                Next

            End With


    End Sub

#Region "Form specifics"

    ''' <summary>
    ''' Does nothing unless the member state is FR.
    ''' </summary>
    Private Sub ExFR_ShowWarning()
        If (IDEP.Context.OverallContext.MemberState = Culture.EU.MemberState.FR) Then

            Dim _warning As String = Localisation.ResourceManager.GetCaption("HeaderTotalInfo", ContextName)
            Dim _warning1 As String = Localisation.ResourceManager.GetCaption("HeaderTotalInfo1", ContextName)
            Dim _warning2 As String = Localisation.ResourceManager.GetCaption("HeaderTotalInfo2", ContextName)
            If Localisation.ResourceManager.NoTranslation(_warning) Then _warning = Nothing
            If Localisation.ResourceManager.NoTranslation(_warning1) Then _warning1 = Nothing
            If Localisation.ResourceManager.NoTranslation(_warning2) Then _warning2 = Nothing
            ' Untranslated parts become Nothing, which joins as empty text; if only the second
            ' caption exists, " text " trims to "text", and if none exist the result is empty and
            ' no label is added.
            _warning = (_warning & " " & _warning1 & " " & _warning2).Trim()

            If _warning <> String.Empty Then
                Dim _label As New Label
                _label.Text = _warning
                ' Height is 2.3 font heights; a font height of 13 gives 29.9, which CInt rounds to
                ' 30.
                _label.Size = New Size(grpOptions.Width, CInt(2.3 * _label.Font.Height))
                _label.BorderStyle = BorderStyle.FixedSingle
                _label.TabStop = False
                _label.ForeColor = Color.Red
                Gui.LayoutManager.Position(_label, grpOptions, AttachPosition.Left)
                grpOptions.Controls.Add(_label)
                End If
            End If

        End Sub

#End Region

#Region "Selection"
 
    ''' <summary>
    ''' F2 is ignored unless the picker currently uses the goods-code list.
    ''' </summary>
    Private Sub StartCN8Selection(sender As Object, e As EventArgs)
        Dim _field As EnumField = DirectCast(sender, EnumField)
        If (_field.PickList Is Nothing) OrElse (_field.PickList.Name <> "CN8GoodsCodes") Then Return
        Me.ActiveControl = pckSelection
        ' The browser starts from the current selection and the context's maximum year, and
        ' returns a chosen code through FillInCN8Code.
        CN8.Browser.StartSelection(myFieldSet.Selection.Value, Context.OverallContext.MaxYear, AddressOf FillInCN8Code)
        End Sub

    ''' <summary>
    ''' Writes the picked code into the selection field, refocuses the picker and returns True in
    ''' every case.
    ''' </summary>
    Private Function FillInCN8Code(code As String) As Boolean
        Dim _field As EnumField = DirectCast(pckSelection.Field, EnumField)
        _field.Value = code
        Me.ActiveControl = pckSelection
        Me.BringToFront()
        Return True
        End Function

    ''' <summary>
    ''' Detaches FillInCN8Code from the browser so it cannot be called on the closed form.
    ''' </summary>
    Protected Overrides Sub OnClosed(e As System.EventArgs)
        CN8.Browser.EndSelection(AddressOf FillInCN8Code)
        MyBase.OnClosed(e)
        End Sub

#End Region

#Region "Print handling"

    Private _outputter As Output.Report
    ''' <summary>
    ''' True from the start of a report until AfterReport runs.
    ''' </summary>
    Private _busy As Boolean
    ''' <summary>
    ''' Form title plus report-kind caption, used in the abort and no-data messages.
    ''' </summary>
    Private _info As String

    ''' <summary>
    ''' While a report runs, Cancel keeps the form open and asks the progress bar to interrupt.
    ''' </summary>
    Protected Overrides Sub OnCancelClick()
        If (_busy) Then
            MayClose = False
            Main.ProgressBar.Interrupted = True
        Else
            MayClose = True
            End If
        MyBase.OnCancelClick()
        End Sub

    Private Function AfterReport() As Boolean
        ' The outputter may call back from another thread; Invoke reruns this method on the UI
        ' thread and returns its result.
        If (Me.InvokeRequired) Then
            Return CBool(Me.Invoke(New Output.OutputFinishedCallback(AddressOf AfterReport)))
        Else
            _busy = False
            OkButton.Enabled = True
            MayClose = True

            ' A print abort returns silently; an abort shows a warning, a run without success
            ' shows a notice, and only success closes the form.
            If (_outputter.PrintAborted) Then Return False
            If (_outputter.Aborted) Then
                Localisation.Message.ShowWarning("OperationAborted", _info)
                Return False
            ElseIf Not (_outputter.Success) Then
                Localisation.Message.ShowInformation("NoInformation", _info)
                Return False
            Else
                Me.Close()
                Return True
                End If

            End If

        End Function

    Protected Overrides Sub OnOkClick()
        ' Copies control values into the data row before ReportKind and the field values are read.
        myFieldSet.SaveDataRow(Nothing)

        Dim kind As Output.ReportType = myFieldSet.ReportKind
        _info = String.Format(Globalization.CultureInfo.InvariantCulture, "{0}: {1}", Me.Text, Localisation.ResourceManager.GetCaption(kind.ToString, ContextName))

        ' Keeps the dialog open after OK; AfterReport sets MayClose again once the report ends.
        Me.MayClose = False

        ' An empty label also counts as having no printer.
        If (lblPrinter.Text.Length = 0) OrElse (lblPrinter.Text = Localisation.ResourceManager.GetMessage("NoPrinter")) Then
            Localisation.Message.ShowInformation("NoPrinter")
            Return
            End If
		_busy = True
        OkButton.Enabled = False
        _outputter.Callback = AddressOf AfterReport

        ' flag stays False when the unit-qualifier field is hidden, whatever its stored value.
        Dim flag As Boolean
        If (myFieldSet.ShowUnitQualifier.Visible) Then
            flag = myFieldSet.ShowUnitQualifier.Value
            End If
        _outputter.ReportApp(kind, _info, Global.IDEP.Types.TypeConverter.ToFlow(myFieldSet.ReturnFlow.Value), myFieldSet.FromPeriod.Value, myFieldSet.ToPeriod.Value, myFieldSet.ReturnNumber.Value, myFieldSet.Selection.Value, myFieldSet.Landscape.Value, flag, Me)

        ' When the outputter leaves Callback unset after ReportApp, AfterReport is not called
        ' back, so it runs here and its result decides whether the dialog may close.
        If (_outputter.Callback Is Nothing) Then
            Me.MayClose = AfterReport()
            End If

        End Sub

#End Region

#Region "Actual fields"

    Private WithEvents myFieldSet As FieldSets.Gui.ReportRecord

#End Region

#Region "Reaction on field evaluations"

    Private Sub myFieldSet_Evaluated(isValid As Boolean) Handles myFieldSet.Evaluated
        ' OK is enabled only when the fields are valid, a report kind is chosen and no report is
        ' running.
        OkButton.Enabled = isValid AndAlso (myFieldSet.ReportKind <> Output.ReportType.Unknown) AndAlso Not _busy
        End Sub

    Private Sub pckSelection_Updated() Handles pckSelection.Updated
        ' Mirrors the picker's text and visibility in the label after each update.
        lblSelection.Text = pckSelection.Text
        lblSelection.Visible = pckSelection.Visible
        End Sub

#End Region

    ''' <summary>
    ''' Each activation, such as returning from the goods-code browser, puts focus back on the
    ''' selection picker.
    ''' </summary>
    Private Sub Report_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Me.ActiveControl = pckSelection
        End Sub

End Class
End Namespace
