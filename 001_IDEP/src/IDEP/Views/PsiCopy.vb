' A modal dialog for choosing a target declarant and the tables to copy, shown with the excluded
' declarant's formatted PSI appended to its title. The constructor builds a private cache of every
' known declarant except the excluded one, and Load connects that cache to a mandatory EnumField
' behind the pckPsi picker. OK stays enabled only while the field is valid and at least one table
' box is checked. Checkbox changes and picker updates both re-run that check. Closing with OK asks
' for confirmation, and after the dialog closes the caller reads Psi, Tables and
' DiscardDuplicates.
Namespace IDEP.Views
Public Class PsiCopy
    Public Sub New(ByVal excludePsi As String)
        Me.New()

        _currentPsi = Formatters.FormatPsi(excludePsi)
        _declarants = New Caching.Cache("DeclarantsToCopy")
        For Each item As Caching.CacheItem In Context.OverallContext.CcDeclarants
            ' Keys are compared unformatted with excludePsi, while Extra holds the formatted key
            ' that the picker shows and the confirmation quotes.
            If item.Key <> excludePsi Then _declarants.Add(item.Key, item.Description, Formatters.FormatPsi(item.Key))
        Next

        _psiIdField = New Validation.EnumField("PsiId", Nothing)

        Me.SetIcon(MenuHandling.ImageIndex.Copy)
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
    End Sub

    Public ReadOnly Property Psi() As String
        Get
            If _psiIdField.IsValid Then Return _psiIdField.Value
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Set this before the form loads, because Load removes the checkbox from the panel when it is
    ''' disabled.
    ''' </summary>
    Public Property DuplicatesPossible() As Boolean
        Get
            Return chkDiscardDuplicates.Enabled
        End Get
        Set(ByVal value As Boolean)
            chkDiscardDuplicates.Enabled = value
        End Set
    End Property

    Public ReadOnly Property DiscardDuplicates() As Boolean
        Get
            Return Me.chkDiscardDuplicates.Checked
        End Get
    End Property

    Public ReadOnly Property Tables() As ArrayList
        Get
            Dim result As New ArrayList(5)
            For Each ctrl As Control In grpTables.Controls
                ' Every control in grpTables is cast to CheckBox, so only checkboxes may live
                ' there; the name minus its three-letter prefix is returned, e.g. chkLineModels
                ' gives LineModels.
                If DirectCast(ctrl, CheckBox).Checked Then result.Add(ctrl.Name.Substring(3))
            Next
            ' Returns Nothing rather than an empty list when no table is checked.
            If result.Count = 0 Then Return Nothing Else Return result
        End Get
    End Property

    Private Sub PsiCopy_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text &= " -> " & _currentPsi
        If Not chkDiscardDuplicates.Enabled Then PanelContents.Controls.Remove(chkDiscardDuplicates)
        ' Boxes for features switched off in the overall context are removed, so they are neither
        ' counted by CheckEnabled nor returned by Tables.
        If Not Context.OverallContext.UseStatisticalFormulas Then grpTables.Controls.Remove(chkStatisticalFormulas)
        If Not Context.OverallContext.UsePsiPartners Then grpTables.Controls.Remove(chkPsiPartners)
        If Not Context.OverallContext.UsePsiRanges Then grpTables.Controls.Remove(chkMinMaxRanges)
        lblPsiName.Text = Nothing

        ' Connect the fields
        _psiIdField.Mandatory = True
        _psiIdField.PickList = _declarants
        If Context.OverallContext.MemberState = Culture.EU.MemberState.LU Then
            ' For LU the field accepts two characters more than the VAT format length.
            _psiIdField.MaxLength = Context.OverallContext.PsiVatFormat.Length + 2
        Else
            _psiIdField.MaxLength = Context.OverallContext.PsiVatFormat.Length
        End If
        Validation.Utility.ConnectControl(_psiIdField, pckPsi)

        ' Assignment of variables
        pckPsi.AssignShowFields(New Caching.CacheColumn() {Caching.CacheColumn.Extra, Caching.CacheColumn.Description})

        ' Default
        If _declarants.Count = 1 Then _psiIdField.Value = _declarants.GetByIndex(0).Key

        ' Evaluating here makes IsValid reflect any preselected value before OK's state is
        ' computed.
        _psiIdField.Evaluate()
        Me.OkButton.Enabled = CheckEnabled()

        AddHandler chkNetMassFactors.CheckedChanged, AddressOf CheckedChanged
        AddHandler chkPsiGoodsCodes.CheckedChanged, AddressOf CheckedChanged
        AddHandler chkLineModels.CheckedChanged, AddressOf CheckedChanged
        AddHandler chkPsiPartners.CheckedChanged, AddressOf CheckedChanged
        AddHandler chkStatisticalFormulas.CheckedChanged, AddressOf CheckedChanged
        AddHandler chkMinMaxRanges.CheckedChanged, AddressOf CheckedChanged

        ' The graphics object is only needed to measure the caption width and is disposed straight
        ' away.
        Dim g As Graphics = Me.CreateGraphics()
        pckPsi.CaptionWidth = pckPsi.CaptionPreferredWidth(g)
        g.Dispose()

        Me.ShrinkToFit(False)
    End Sub

    ''' <summary>
    ''' True only when the PSI is valid and at least one remaining table box is checked.
    ''' </summary>
    Private Function CheckEnabled() As Boolean
        If Not _psiIdField.IsValid Then Return False
        For Each ctrl As Control In grpTables.Controls
            If DirectCast(ctrl, CheckBox).Checked Then Return True
        Next

        Return False
    End Function

    Private Sub CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        OkButton.Enabled = CheckEnabled()
    End Sub

    Private Sub pckPsi_Updated() Handles pckPsi.Updated
        If _psiIdField.IsValid Then
            ' The description is looked up in the filtered cache by the validated key.
            lblPsiName.Text = _declarants.Item(_psiIdField.Value).Description
        Else
            lblPsiName.Text = Nothing
        End If

        OkButton.Enabled = CheckEnabled()
    End Sub

    ''' <summary>
    ''' Detaches the handlers that Load attached.
    ''' </summary>
    Private Sub PsiCopy_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        RemoveHandler chkNetMassFactors.CheckedChanged, AddressOf CheckedChanged
        RemoveHandler chkPsiGoodsCodes.CheckedChanged, AddressOf CheckedChanged
        RemoveHandler chkLineModels.CheckedChanged, AddressOf CheckedChanged
        RemoveHandler chkPsiPartners.CheckedChanged, AddressOf CheckedChanged
        RemoveHandler chkStatisticalFormulas.CheckedChanged, AddressOf CheckedChanged
        RemoveHandler chkMinMaxRanges.CheckedChanged, AddressOf CheckedChanged
    End Sub

#Region "Private declarations"
    Private _declarants As Caching.Cache
    Private _psiIdField As Validation.EnumField
    Private _currentPsi As String
#End Region

    Private Sub PsiCopy_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If DialogResult = Windows.Forms.DialogResult.OK Then
            ' If the user declines, the close is cancelled and the dialog stays open with its
            ' selections intact.
            If Not Localisation.Message.Confirm(
                    "Proceed", _
                    DefaultText & " " & _declarants.Item(_psiIdField.Value).Extra, _
                    " -> " & _currentPsi) Then e.Cancel = True
        End If
    End Sub

End Class
End Namespace
