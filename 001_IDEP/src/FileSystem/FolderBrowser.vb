Imports System.IO

Namespace FileSystem


''' <summary>
''' Encapsulates a System.Windows.Forms.FolderBrowserDialog.
''' </summary>
Public Class FolderBrowser
	Implements IDisposable

	''' <summary>
	''' The dialog is created with the wrapper and owned by it until Dispose.
	''' </summary>
	Private _browser As FolderBrowserDialog = New FolderBrowserDialog()

	''' <summary>
	''' Gets or sets the selected path.
	''' </summary>
	''' <value>The selected path.</value>
	Public Property SelectedPath() As String
		Get
			Return _browser.SelectedPath
		End Get
		Set(ByVal value As String)
			_browser.SelectedPath = value
		End Set
	End Property

	''' <summary>
	''' Gets or sets a descriptive string to display.
	''' </summary>
	''' <value>The descriptive string to display.</value>
	Public Property Description() As String
		Get
			Return _browser.Description
		End Get
		Set(ByVal value As String)
			_browser.Description = value
		End Set
	End Property

	''' <summary>
	''' Gets or sets a value indicating
	''' whether the New Folder button is visible.
	''' </summary>
	''' <value>
	''' 	<c>true</c> if the New Folder button is visible, otherwise <c>false</c>.
	''' </value>
	Public Property ShowNewFolderButton() As Boolean
		Get
			Return _browser.ShowNewFolderButton
		End Get
		Set(ByVal value As Boolean)
			_browser.ShowNewFolderButton = value
		End Set
	End Property

	''' <summary>
	''' Gets or sets the root folder
	''' where browsing starts.
	''' </summary>
	''' <value>The root folder.</value>
	Public Property RootFolder() As System.Environment.SpecialFolder
		Get
			Return _browser.RootFolder
		End Get
		Set(ByVal value As System.Environment.SpecialFolder)
			_browser.RootFolder = value
		End Set
	End Property

	''' <summary>
	''' Shows the inner folder browser dialog.
	''' </summary>
	''' <remarks>This member is a standard method (and easily confused with a property).</remarks>
	Public Function ShowDialog() As DialogResult
		' The dialog is modal; closing it without choosing a folder yields Cancel.
		Return _browser.ShowDialog
	End Function

#Region " IDisposable Support "

	''' <summary>
	''' Releases allocated resources.
	''' </summary>
	Public Sub Dispose() Implements System.IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

	''' <summary>
	''' Releases unmanaged and - optionally - managed resources.
	''' </summary>
	''' <param name="disposing"><c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.</param>
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		' The inner dialog is touched only when disposing. Setting it to Nothing makes a repeated
		' Dispose do nothing.
		If disposing AndAlso Not _browser Is Nothing Then
			_browser.Dispose()
			_browser = Nothing
		End If
	End Sub

#End Region

End Class


End Namespace
