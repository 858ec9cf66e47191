Namespace IDEP.Screens
    ''' <summary>
    ''' The start-up window: logo, version and two lines of progress information. While
    ''' AllowInterrupt is True a Cancel button lets the user stop the running download, which
    ''' ShowInterrupted reports to its Inet.Progress caller.
    ''' </summary>
    Public Class Splash

        Private _interrupted As Boolean

        Public Sub New()
            MyBase.New()
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' Path of the image shown, with or without extension; a missing file leaves the picture
        ''' empty.
        ''' </summary>
        Public Property Logo() As String
            Get
                Return _logo
            End Get
            Set(ByVal value As String)
                _logo = value
                If picLogo.Image IsNot Nothing Then
                    picLogo.Image.Dispose()
                    picLogo.Image = Nothing
                End If
                ' The extension is free: .jpg, .gif or .bmp is looked for.
                If Not String.IsNullOrEmpty(value) Then picLogo.Image = Resource.Utility.ImageFromFile(value)
            End Set
        End Property
        Private _logo As String

        Public Property Version() As String
            Get
                Return lblVersion.Text
            End Get
            Set(ByVal value As String)
                lblVersion.Text = value
                Refresh()
            End Set
        End Property

        Public Property AllowInterrupt() As Boolean
            Get
                Return btnCancel.Visible
            End Get
            Set(ByVal value As Boolean)
                _interrupted = False
                btnCancel.Visible = value
                prgBar.Visible = value
                prgBar.Value = 0
                Application.DoEvents()
            End Set
        End Property

        Public Sub ShowInfo(ByVal info As String)
            lblInfo.Text = info
            lblInfo2.Text = String.Empty
            Refresh()
            Application.DoEvents()
        End Sub

        Public Sub ShowInfo2(ByVal info As String)
            lblInfo2.Text = info
            Refresh()
            Application.DoEvents()
        End Sub

        ''' <summary>
        ''' Inet.Progress callback: shows the percentage and the text; True means the user
        ''' pressed Cancel and the caller must stop.
        ''' </summary>
        Public Function ShowInterrupted(ByVal percentage As Integer, ByVal info As String) As Boolean
            prgBar.Value = Math.Max(0, Math.Min(100, percentage))
            If info IsNot Nothing Then lblInfo2.Text = info
            Refresh()
            Application.DoEvents()
            Return _interrupted
        End Function

        Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
            _interrupted = True
        End Sub

    End Class
End Namespace
