Namespace IDEP.Views
    ''' <summary>
    ''' Lets the user choose the successor of a CN8 code from its transposition list. Each code is
    ''' shown with its description of the given year; OK (or a double-click) accepts the
    ''' selected code, which SelectedCode returns.
    ''' </summary>
    Public Class TranspositionSelection

        Private _code As String
        Private _year As Integer

        Public Sub New()
            MyBase.New()
            InitializeComponent()
        End Sub

        Public Sub New(ByVal code As String, ByVal transpositions As ArrayList, ByVal year As Integer)
            Me.New()
            AssignContextName("TranspositionSelection")
            SetIcon(MenuHandling.ImageIndex.Texts)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
            _code = code
            _year = year
            If transpositions IsNot Nothing Then
                For Each candidate As Object In transpositions
                    Dim newCode As String = CStr(candidate)
                    Dim index As Integer = lstCodes.Items.Add(New CodeItem(newCode, CN8.Browser.Description(newCode, year, True)))
                    If newCode = code Then lstCodes.SelectedIndex = index
                Next
            End If
            If lstCodes.SelectedIndex < 0 AndAlso lstCodes.Items.Count > 0 Then lstCodes.SelectedIndex = 0
        End Sub

        ''' <summary>The code chosen, or Nothing without a selection.</summary>
        Public ReadOnly Property SelectedCode() As String
            Get
                Dim item As CodeItem = TryCast(lstCodes.SelectedItem, CodeItem)
                If item Is Nothing Then Return Nothing
                Return item.Code
            End Get
        End Property

        Protected Overrides Sub OnSetupForm()
            ' The caption of the label is followed by the code being replaced and the year.
            lblCode.Text = String.Format(Culture.Settings.LocalCulture, "{0} {1} ({2})", lblCode.Text, CN8.Browser.FormatCn8Code(_code), _year)
            OkButton.Enabled = lstCodes.SelectedIndex >= 0
        End Sub

        Private Sub lstCodes_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstCodes.SelectedIndexChanged
            OkButton.Enabled = lstCodes.SelectedIndex >= 0
        End Sub

        Private Sub lstCodes_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstCodes.DoubleClick
            If lstCodes.SelectedIndex < 0 Then Return
            DialogResult = System.Windows.Forms.DialogResult.OK
            MayClose = True
            OnOkClick()
        End Sub

        Private Class CodeItem
            Public ReadOnly Code As String
            Private ReadOnly _display As String

            Public Sub New(ByVal code As String, ByVal description As String)
                Me.Code = code
                _display = CN8.Browser.FormatCn8Code(code)
                If Not String.IsNullOrEmpty(description) Then _display &= "   " & description
            End Sub

            Public Overrides Function ToString() As String
                Return _display
            End Function
        End Class

    End Class
End Namespace
