Namespace CN8.Views
	''' <summary>
	''' Shows an introductory, chapter or footnote text of the CN8 browser, read-only. Title
	''' becomes the window title once the form is set up.
	''' </summary>
	Partial Public Class Texts
		Inherits ViewX.DetailsForm

		Private _kind As TextKind
		Private _title As String

		Public Sub New()
			MyBase.New()
			InitializeComponent()
		End Sub

		Public Sub New(ByVal kind As TextKind)
			Me.New()
			_kind = kind
			AssignContextName("Texts")
			SetIcon(MenuHandling.ImageIndex.Texts)
			ConsultOnly = True
			' A footnote is short, so its window is smaller.
			If kind = TextKind.Footnote Then Me.ClientSize = New Size(480, 220)
		End Sub

		Public ReadOnly Property Kind() As TextKind
			Get
				Return _kind
			End Get
		End Property

		Public Property Title() As String
			Get
				Return _title
			End Get
			Set(ByVal value As String)
				_title = value
				If value IsNot Nothing Then Me.Text = value
			End Set
		End Property

		''' <summary>
		''' The text shown; bare LF or CR line ends are shown as line breaks.
		''' </summary>
		Public Property Info() As String
			Get
				Return txtInfo.Text
			End Get
			Set(ByVal value As String)
				If value Is Nothing Then value = String.Empty
				txtInfo.Text = value.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf)
				txtInfo.SelectionStart = 0
				txtInfo.SelectionLength = 0
			End Set
		End Property

		Protected Overrides Sub OnSetupForm()
			' SetupForm has just put the default title in place; the caller's title wins.
			If _title IsNot Nothing Then Me.Text = _title
		End Sub

	End Class
End Namespace
