Namespace IDEP.Screens
    ''' <summary>
    ''' Shows the start-up message of the ExtraInfo file in the current language
    ''' (OverallContext.GetExtraInfo); an MDI child with a Close button.
    ''' </summary>
    Public Class LatestInfo

        Public Sub New()
            MyBase.New()
            InitializeComponent()
            Dim info As String = Context.OverallContext.GetExtraInfo()
            If info Is Nothing Then info = String.Empty
            ' The file may hold bare LF or CR line ends; the text box needs CRLF.
            txtInfo.Text = info.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf)
            txtInfo.SelectionStart = 0
            txtInfo.SelectionLength = 0
        End Sub

        Public Property CloseButtonText() As String
            Get
                Return btnClose.Text
            End Get
            Set(ByVal value As String)
                btnClose.Text = value
            End Set
        End Property

        Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
            Close()
        End Sub

    End Class
End Namespace
