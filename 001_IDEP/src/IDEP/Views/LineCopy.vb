' Shows a dialog for copying a range of lines to a chosen target, identified by a picked id and a
' return number, and runs the copy off the UI thread. OnUpdateView binds each input control to a
' field of a validating field set, and the set's Evaluated event turns the OK button on or off.
' OnOkClick locks the form and starts StartCopy through an asynchronous delegate, which stores the
' actor's result in _success. The IAsyncResult overload of AfterCopy collects any error, then the
' parameterless overload moves to the UI thread, unlocks the form and closes it with OK or Cancel.
' Pressing Cancel during a copy only flags the progress bar as interrupted.
Imports Validation

Namespace IDEP.Views
Partial Public Class LineCopy
    Inherits ViewX.ManagedForm

    Private Delegate Sub AfterCopyCallback()
    Private Delegate Sub StartCopyDelegate()

    Public Sub New()
        InitializeComponent()
    End Sub

    Private _currentPsi As String
    Private _lineListActor As Actors.LineListActor

    ''' <summary>
    ''' Set from the OK click until AfterCopy runs, so that OnCancelClick interrupts the running
    ''' copy instead of closing the form.
    ''' </summary>
    Private _busy As Boolean

    Public Sub New(ByVal currentPsi As String, ByVal actor As Actors.LineListActor)
        Me.New()
        AssignContextName("Copy")
        _currentPsi = currentPsi
        _lineListActor = actor
        SetIcon(MenuHandling.ImageIndex.Copy)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
    End Sub

    Private ReadOnly Property PsiId() As String
        Get
            Return myFieldSet.PsiId.Value
        End Get
    End Property

    ''' <summary>
    ''' Invariant culture makes the text parse the same under any locale; text that is not a number
    ''' makes Convert.ToInt32 throw.
    ''' </summary>
    Private ReadOnly Property FromLine() As Integer
        Get
            Return Convert.ToInt32(myFieldSet.FromLine.Value, System.Globalization.CultureInfo.InvariantCulture)
        End Get
    End Property

    Private ReadOnly Property ToLine() As Integer
        Get
            Return Convert.ToInt32(myFieldSet.ToLine.Value, System.Globalization.CultureInfo.InvariantCulture)
        End Get
    End Property

    Private ReadOnly Property ReturnNumber() As Integer
        Get
            Return Convert.ToInt32(myFieldSet.ReturnNumber.Value, System.Globalization.CultureInfo.InvariantCulture)
        End Get
    End Property

    Private WithEvents myFieldSet As FieldSets.Gui.LineCopyRecord

    ''' <summary>
    ''' Written on the worker thread and read by AfterCopy; it stays False if the copy throws before
    ''' assigning it.
    ''' </summary>
    Private _success As Boolean

    Protected Overrides Sub OnUpdateView()
        Me.myFieldSet = New FieldSets.Gui.LineCopyRecord(_currentPsi)
        Validation.Utility.ConnectControl(myFieldSet.PsiId, Me.pckPsi)
        Me.pckPsi.AssignShowFields(Caching.CacheColumn.Extra, Caching.CacheColumn.Description)

        Validation.Utility.ConnectControl(myFieldSet.ReturnNumber, fldReturnNumber)
        fldReturnNumber.AssignShowFields(New Caching.CacheColumn(0) {})

        Validation.Utility.ConnectControl(myFieldSet.FromLine, fldFromLine)
        Validation.Utility.ConnectControl(myFieldSet.ToLine, fldToLine)
        fldReturnNumber.OverruleAutomaticTab = True

        ' Evaluating after every control is connected lets myFieldSet_Evaluated set the OK button
        ' from the loaded values.
        myFieldSet.LoadDataRow(Nothing)
        myFieldSet.EvaluateAll(True)

        Utility.ConnectF2Handler(fldReturnNumber)
        Gui.LayoutManager.AlignCaptions(PanelContents)

        Dim measureGraphics As System.Drawing.Graphics = fldReturnNumber.CreateGraphics
        ' The width is a run of nines as long as the field's MaxLength (3 gives "999"), plus the
        ' scroll bar width and 7 pixels of padding.
        Dim contentWidth As Integer = measureGraphics.MeasureString(New String("9"c, myFieldSet.ReturnNumber.MaxLength), fldReturnNumber.Font).ToSize.Width + SystemInformation.VerticalScrollBarWidth + 5 + 2
        pckPsi.CaptionWidth = pckPsi(measureGraphics)
        measureGraphics.Dispose()
        fldReturnNumber.Width = contentWidth + fldReturnNumber.CaptionWidth
        fldFromLine.AutoSizeField()
        fldToLine.AutoSizeField()

        ' Runs last so the form shrinks around the final field widths.
        MyBase.ShrinkToFit(False)
    End Sub

    Private Sub myFieldSet_Evaluated(ByVal isValid As Boolean) Handles myFieldSet.Evaluated
        okButton.Enabled = isValid
    End Sub

    Private Sub pckPsi_Updated() Handles pckPsi.Updated
        If myFieldSet.PsiId.IsValid Then
            ' Guarded by IsValid because an invalid value may have no pick list entry to look up.
            Me.lblPsiName.Text = myFieldSet.PsiId.PickList.Item(myFieldSet.PsiId.Value).Description
        Else
            lblPsiName.Text = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread; AsyncState holds the delegate that OnOkClick passed as state.
    ''' </summary>
    Private Sub AfterCopy(ByVal ar As IAsyncResult)
        Try
            ' EndInvoke rethrows any exception from StartCopy. In that case the exception is
            ' reported here and AfterCopy() still runs.
            CType(ar.AsyncState, StartCopyDelegate).EndInvoke(ar)
        Catch ex As Exception
            EH.Handler.Report(ex)
            If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
        Finally
            AfterCopy()
        End Try
    End Sub

    Private Sub AfterCopy()
        ' Controls may only be changed on the UI thread, so the call re-enters itself there
        ' through Invoke.
        If InvokeRequired Then
            Invoke(New AfterCopyCallback(AddressOf AfterCopy))
            Exit Sub
        End If

        Try
            Main.ProgressBar.Reset()
            _busy = False
            MyBase.MayClose = True
            okButton.Enabled = True
            PanelContents.Enabled = True

            ' _success from StartCopy decides the dialog result, so a copy that threw closes the
            ' form as Cancel.
            If _success Then
                DialogResult = System.Windows.Forms.DialogResult.OK
            Else
                DialogResult = System.Windows.Forms.DialogResult.Cancel
            End If
            Me.Close()
        Catch ex As Exception
            MyBase.MayClose = True
            EH.Handler.Report(ex)
            If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
        End Try
    End Sub

    Protected Overrides Sub OnCancelClick()
        If _busy Then
            ' Keeps the form open; the copy still finishes and AfterCopy closes the form.
            MyBase.MayClose = False
            Main.ProgressBar.Interrupted = True
        Else
            MyBase.MayClose = True
        End If

        MyBase.OnCancelClick()
    End Sub

    Private Sub StartCopy()
        ' Runs on a thread pool thread and reads the field properties from there; the form's title
        ' text goes to the actor.
        _success = _lineListActor.Copy(PsiId, ReturnNumber, FromLine, ToLine, Me.Text)
    End Sub

    Protected Overrides Sub OnOkClick()
        Try
            MyBase.MayClose = False
            _busy = True
            okButton.Enabled = False
            PanelContents.Enabled = False

            _lineListActor.SuspendUpdating(True)
            Dim copyDelegate As New StartCopyDelegate(AddressOf StartCopy)
            ' Passing the delegate itself as state lets AfterCopy call EndInvoke on it.
            copyDelegate.BeginInvoke(AddressOf AfterCopy, copyDelegate)
        Catch ex As Exception
            EH.Handler.Report(ex)
            If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex)
            ' Unlocks the form only when starting the copy fails, since AfterCopy will never run
            ' then.
            MyBase.MayClose = True
            okButton.Enabled = True
            PanelContents.Enabled = True
        End Try
    End Sub

End Class
End Namespace
