Namespace IDEP.Screens
    ''' <summary>
    ''' The Help/About dialog: banner and logo images, the information lines, an optional
    ''' branding line and a link that opens Url.
    ''' </summary>
    Public Class About

        ''' <summary>
        ''' The link's target. The Url property only stores it, and it is read when the link is
        ''' clicked. Nothing means a click does nothing.
        ''' </summary>
        Private _url As Uri

        Public Sub New()
            MyBase.New()
            InitializeComponent()
            ' The link and the branding line start hidden. Setting LinkText or Branding to a
            ' non-empty text is what shows them.
            lnkUrl.Visible = False
            lblBranding.Visible = False
        End Sub

        ''' <summary>Image file shown across the top.</summary>
        Public Property Banner() As String
            Get
                Return CStr(picBanner.Tag)
            End Get
            Set(ByVal value As String)
                ' The file name is kept in the picture box's Tag, so the getter returns the name
                ' rather than the loaded image.
                picBanner.Tag = value
                picBanner.Image = LoadImage(value)
            End Set
        End Property

        ''' <summary>Image file shown on the left.</summary>
        Public Property Logo() As String
            Get
                Return CStr(picLogo.Tag)
            End Get
            Set(ByVal value As String)
                picLogo.Tag = value
                picLogo.Image = LoadImage(value)
            End Set
        End Property

        Public Property Branding() As String
            Get
                Return lblBranding.Text
            End Get
            Set(ByVal value As String)
                lblBranding.Text = value
                ' An empty or Nothing value hides the line again rather than leaving a blank
                ' label.
                lblBranding.Visible = Not String.IsNullOrEmpty(value)
            End Set
        End Property

        ''' <summary>
        ''' The information text; a literal \n starts a new line.
        ''' </summary>
        Public Property Info() As String
            Get
                Return lblInfo.Text
            End Get
            Set(ByVal value As String)
                ' Nothing becomes an empty string so that Replace has a string to work on.
                If value Is Nothing Then value = String.Empty
                ' The two characters backslash and n are replaced, so "Line one\nLine two" shows
                ' as two lines. Reading Info back gives the CRLF form, not the \n form.
                lblInfo.Text = value.Replace("\n", vbCrLf)
            End Set
        End Property

        Public Property LinkText() As String
            Get
                Return lnkUrl.Text
            End Get
            Set(ByVal value As String)
                lnkUrl.Text = value
                lnkUrl.Visible = Not String.IsNullOrEmpty(value)
            End Set
        End Property

        Public Property Url() As Uri
            Get
                Return _url
            End Get
            Set(ByVal value As Uri)
                _url = value
            End Set
        End Property

        Public Property CloseButtonText() As String
            Get
                Return btnClose.Text
            End Get
            Set(ByVal value As String)
                btnClose.Text = value
            End Set
        End Property

        ''' <summary>
        ''' The extension is free: .jpg, .gif or .bmp is looked for.
        ''' </summary>
        Private Shared Function LoadImage(ByVal fileName As String) As Drawing.Image
            ' A Nothing or empty name gives no image, which clears the picture.
            If String.IsNullOrEmpty(fileName) Then Return Nothing
            Return Resource.Utility.ImageFromFile(fileName)
        End Function

        Private Sub lnkUrl_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkUrl.LinkClicked
            If _url Is Nothing Then Return
            Try
                ' AbsoluteUri gives the full escaped URI string for the system to open.
                SystemSupport.Utility.Open(_url.AbsoluteUri)
            Catch ex As Exception
                ' The failure is reported together with the URL first. Only an error that
                ' EH.Handler judges critical is thrown on; the others end here.
                EH.Handler.Report(ex, _url.AbsoluteUri)
                If EH.Handler.IsCritical(ex) Then Throw
            End Try
        End Sub

        Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
            Close()
        End Sub

    End Class
End Namespace
