Namespace IDEP.Views
    ''' <summary>
    ''' Consult-only list of the SentMessages rows of one sending, with the header lines above
    ''' it: 0 the declarant or time line, 1 the file, 2 an optional link (web site or e-mail)
    ''' and 3 the media caption or a warning. After a sending (JustSent) the View button opens
    ''' the file that was written.
    ''' </summary>
    Partial Public Class SentMessages : Inherits ViewX.ListForm

        Private _media As Types.OutputBitmap
        Private _justSent As Boolean
        Private _file As String
        Private _link As String

        Public Sub New()
            InitializeComponent()
        End Sub

        Public Sub New(ByVal contextName As String, ByVal view As DataView, ByVal styles As Gui.Grid.ColumnStyles, ByVal media As Types.OutputBitmap)
            MyBase.New(contextName, view, styles)
            Me.InitializeComponent()
            _media = media
            Me.GroupTop.Visible = True
        End Sub

        Public ReadOnly Property Media() As Types.OutputBitmap
            Get
                Return _media
            End Get
        End Property

        Public Property JustSent() As Boolean
            Get
                Return _justSent
            End Get
            Set(ByVal value As Boolean)
                _justSent = value
                UpdateViewButton()
            End Set
        End Property

        ''' <summary>
        ''' Shows the header lines; missing or empty lines leave their place empty.
        ''' </summary>
        Public Sub ShowInfo(ByVal info As String())
            lblInfo0.Text = InfoLine(info, 0)
            _file = InfoLine(info, 1)
            lblInfo1.Text = _file
            _link = InfoLine(info, 2)
            lnkInfo2.Text = _link
            lnkInfo2.Visible = _link.Length <> 0
            lblInfo3.Text = InfoLine(info, 3)
            UpdateViewButton()
        End Sub

        Private Shared Function InfoLine(ByVal info As String(), ByVal index As Integer) As String
            If info Is Nothing OrElse index >= info.Length OrElse info(index) Is Nothing Then Return String.Empty
            Return info(index)
        End Function

        Private Sub UpdateViewButton()
            btnView.Visible = _justSent AndAlso Not String.IsNullOrEmpty(_file) AndAlso IO.File.Exists(_file)
        End Sub

        Private Sub lnkInfo2_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkInfo2.LinkClicked
            If String.IsNullOrEmpty(_link) Then Return
            Try
                SystemSupport.Utility.Open(_link)
            Catch ex As Exception
                EH.Handler.Report(ex, _link)
                If EH.Handler.IsCritical(ex) Then Throw
            End Try
        End Sub

        Private Sub btnView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnView.Click
            Try
                SystemSupport.Utility.Open(_file)
            Catch ex As Exception
                EH.Handler.Report(ex, _file)
                If EH.Handler.IsCritical(ex) Then Throw
            End Try
        End Sub

    End Class
End Namespace
