Namespace IDEP.Views
Partial Class LineList
    Inherits ViewX.ListForm

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            _dataSet = Nothing
            _adapter = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private WithEvents scrlPages As Gui.Controls.Pager
    Private WithEvents lblReturnPeriod As EntryControls.LabelEntry
    Private WithEvents lblReturnType As EntryControls.LabelEntry
    Private WithEvents lblReturnCategory As EntryControls.LabelEntry
    Private WithEvents lblReturnFlow As EntryControls.LabelEntry
    Private WithEvents lblIsSent As EntryControls.LabelEntry
    Private WithEvents lblIsApproved As EntryControls.LabelEntry
    Private WithEvents lblIsCorrect As EntryControls.LabelEntry

    Private WithEvents lblCurrencyCode As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.scrlPages = New Gui.Controls.Pager()
        Me.lblReturnFlow = New EntryControls.LabelEntry()
        Me.lblReturnPeriod = New EntryControls.LabelEntry()
        Me.lblReturnType = New EntryControls.LabelEntry()
        Me.lblReturnCategory = New EntryControls.LabelEntry()
        Me.lblIsSent = New EntryControls.LabelEntry()
        Me.lblIsApproved = New EntryControls.LabelEntry()
        Me.lblIsCorrect = New EntryControls.LabelEntry()
        Me.lblCurrencyCode = New System.Windows.Forms.Label()
        Me.GroupTop.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupButtons
        '
        Me.GroupButtons.Location = New System.Drawing.Point(1, 324)
        Me.GroupButtons.Size = New System.Drawing.Size(694, 52)
        '
        'GroupTop
        '
        Me.GroupTop.Controls.Add(Me.lblCurrencyCode)
        Me.GroupTop.Controls.Add(Me.lblIsCorrect)
        Me.GroupTop.Controls.Add(Me.lblIsApproved)
        Me.GroupTop.Controls.Add(Me.lblIsSent)
        Me.GroupTop.Controls.Add(Me.lblReturnCategory)
        Me.GroupTop.Controls.Add(Me.lblReturnType)
        Me.GroupTop.Controls.Add(Me.lblReturnPeriod)
        Me.GroupTop.Controls.Add(Me.lblReturnFlow)
        Me.GroupTop.Controls.Add(Me.scrlPages)
        Me.GroupTop.Size = New System.Drawing.Size(694, 104)
        Me.GroupTop.Visible = True
        '
        'PanelContents
        '
        Me.PanelContents.Location = New System.Drawing.Point(1, 104)
        Me.PanelContents.Size = New System.Drawing.Size(694, 220)
        '
        'scrlPages
        '
        Me.scrlPages.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.scrlPages.Enabled = False
        Me.scrlPages.LargeChange = 0
        Me.scrlPages.Location = New System.Drawing.Point(389, 72)
        Me.scrlPages.Maximum = 0
        Me.scrlPages.Minimum = 0
        Me.scrlPages.Name = "scrlPages"
        Me.scrlPages.Size = New System.Drawing.Size(300, 24)
        Me.scrlPages.TabIndex = 0
        Me.scrlPages.Tag = "$"
        Me.scrlPages.Value = 0
        '
        'lblReturnFlow
        '
        Me.lblReturnFlow.CaptionWidth = 150
        Me.lblReturnFlow.Field = Nothing
        Me.lblReturnFlow.Format = Nothing
        Me.lblReturnFlow.Location = New System.Drawing.Point(8, 42)
        Me.lblReturnFlow.Name = "lblReturnFlow"
        Me.lblReturnFlow.Size = New System.Drawing.Size(264, 22)
        Me.lblReturnFlow.TabIndex = 1
        Me.lblReturnFlow.TabStop = False
        Me.lblReturnFlow.Text = "ReturnFlow"
        Me.lblReturnFlow.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblReturnFlow.TextValue = ""
        Me.lblReturnFlow.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblReturnFlow.ValueFormatter = Nothing
        '
        'lblReturnPeriod
        '
        Me.lblReturnPeriod.CaptionWidth = 150
        Me.lblReturnPeriod.Field = Nothing
        Me.lblReturnPeriod.Format = Nothing
        Me.lblReturnPeriod.Location = New System.Drawing.Point(8, 13)
        Me.lblReturnPeriod.Name = "lblReturnPeriod"
        Me.lblReturnPeriod.Size = New System.Drawing.Size(264, 22)
        Me.lblReturnPeriod.TabIndex = 2
        Me.lblReturnPeriod.TabStop = False
        Me.lblReturnPeriod.Text = "ReturnPeriod"
        Me.lblReturnPeriod.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblReturnPeriod.TextValue = ""
        Me.lblReturnPeriod.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblReturnPeriod.ValueFormatter = Nothing
        '
        'lblReturnType
        '
        Me.lblReturnType.CaptionWidth = 150
        Me.lblReturnType.Field = Nothing
        Me.lblReturnType.Format = Nothing
        Me.lblReturnType.Location = New System.Drawing.Point(224, 17)
        Me.lblReturnType.Name = "lblReturnType"
        Me.lblReturnType.Size = New System.Drawing.Size(264, 22)
        Me.lblReturnType.TabIndex = 3
        Me.lblReturnType.TabStop = False
        Me.lblReturnType.Text = "ReturnType"
        Me.lblReturnType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblReturnType.TextValue = ""
        Me.lblReturnType.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblReturnType.ValueFormatter = Nothing
        '
        'lblReturnCategory
        '
        Me.lblReturnCategory.CaptionWidth = 150
        Me.lblReturnCategory.Field = Nothing
        Me.lblReturnCategory.Format = Nothing
        Me.lblReturnCategory.Location = New System.Drawing.Point(224, 40)
        Me.lblReturnCategory.Name = "lblReturnCategory"
        Me.lblReturnCategory.Size = New System.Drawing.Size(264, 22)
        Me.lblReturnCategory.TabIndex = 4
        Me.lblReturnCategory.TabStop = False
        Me.lblReturnCategory.Text = "ReturnCategory"
        Me.lblReturnCategory.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblReturnCategory.TextValue = ""
        Me.lblReturnCategory.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblReturnCategory.ValueFormatter = Nothing
        '
        'lblIsSent
        '
        Me.lblIsSent.CaptionWidth = 150
        Me.lblIsSent.Field = Nothing
        Me.lblIsSent.Format = Nothing
        Me.lblIsSent.Location = New System.Drawing.Point(216, 56)
        Me.lblIsSent.Name = "lblIsSent"
        Me.lblIsSent.Size = New System.Drawing.Size(264, 22)
        Me.lblIsSent.TabIndex = 7
        Me.lblIsSent.TabStop = False
        Me.lblIsSent.Text = "IsSent"
        Me.lblIsSent.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblIsSent.TextValue = ""
        Me.lblIsSent.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblIsSent.ValueFormatter = Nothing
        '
        'lblIsApproved
        '
        Me.lblIsApproved.CaptionWidth = 150
        Me.lblIsApproved.Field = Nothing
        Me.lblIsApproved.Format = Nothing
        Me.lblIsApproved.Location = New System.Drawing.Point(384, 12)
        Me.lblIsApproved.Name = "lblIsApproved"
        Me.lblIsApproved.Size = New System.Drawing.Size(264, 22)
        Me.lblIsApproved.TabIndex = 8
        Me.lblIsApproved.TabStop = False
        Me.lblIsApproved.Text = "IsApproved"
        Me.lblIsApproved.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblIsApproved.TextValue = ""
        Me.lblIsApproved.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblIsApproved.ValueFormatter = Nothing
        '
        'lblIsCorrect
        '
        Me.lblIsCorrect.CaptionWidth = 150
        Me.lblIsCorrect.Field = Nothing
        Me.lblIsCorrect.Format = Nothing
        Me.lblIsCorrect.Location = New System.Drawing.Point(392, 38)
        Me.lblIsCorrect.Name = "lblIsCorrect"
        Me.lblIsCorrect.Size = New System.Drawing.Size(264, 22)
        Me.lblIsCorrect.TabIndex = 9
        Me.lblIsCorrect.TabStop = False
        Me.lblIsCorrect.Text = "IsCorrect"
        Me.lblIsCorrect.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblIsCorrect.TextValue = ""
        Me.lblIsCorrect.ValueAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblIsCorrect.ValueFormatter = Nothing
        '
        'lblCurrencyCode
        '
        Me.lblCurrencyCode.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.lblCurrencyCode.Location = New System.Drawing.Point(632, 30)
        Me.lblCurrencyCode.Name = "lblCurrencyCode"
        Me.lblCurrencyCode.Size = New System.Drawing.Size(48, 22)
        Me.lblCurrencyCode.TabIndex = 10
        Me.lblCurrencyCode.Tag = "$"
        Me.lblCurrencyCode.Text = "CurrencyIndicator"
        Me.lblCurrencyCode.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LineList
        '
        Me.ClientSize = New System.Drawing.Size(696, 376)
        Me.FindEnabled = True
        Me.Name = "LineList"
        Me.GroupTop.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
