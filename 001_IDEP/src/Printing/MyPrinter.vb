' Holds the setup and life cycle shared by the printers. The constructor picks the printer name
' from the user preferences or the system default, and creates a preview dialog only when a name
' was found. Callers describe the output through the header, column and GetData members, which
' pass straight to the wrapped MyPrintDocument. Print shows the preview modally and, in its
' Finally block, disposes both dialog and document, so an instance is meant to print once; after
' that Document is Nothing.
Imports EH.Handler
Imports EH
Imports Localisation

Imports System
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.Drawing

Namespace Printing
  Public MustInherit Class MyPrinter : Implements IDisposable

#Region "Constructors"

    Protected Sub New
    End Sub

    Protected Sub New(document As MyPrintDocument, parent As IWin32Window)
      ' A missing or broken document leaves the printer without document or dialog and with
      ' _canPrint False, so Print returns False at once.
      If document Is Nothing OrElse document.Broken
        Localisation.Message.ShowError("ErrorAction", "<Document>")
        Return
      End If

      Dim settings As New IDEP.Settings.Preferences
      Dim printerName As String = Nothing
      Try
        ' With no printers installed, the stored preference is cleared. A stored name is used as
        ' it is; only an empty one falls back to the system default printer, which is then written
        ' back to the preferences.
        If PrinterSettings.InstalledPrinters Is Nothing OrElse PrinterSettings.InstalledPrinters.Count = 0
          settings.Printer = Nothing
        Else
          printerName = settings.Printer
          If printerName Is Nothing OrElse printerName.Length = 0
            ' No printer is set in the preferences
            Dim defaultPrinter As New PrinterSettings
            If defaultPrinter.IsValid
              printerName = defaultPrinter.PrinterName
              settings.Printer = printerName
            Else
              settings.Printer = Nothing
            End If
          End If
        End If
      Catch fail As Exception
        Report(fail)
        If IsCritical(fail) Then Throw New AppException(fail)
      End Try

      ' Before Print runs, _dialog exists only when _canPrint is True, which lets Print use the
      ' dialog right after checking _canPrint.
      If printerName Is Nothing OrElse printerName.Length = 0
        Localisation.Message.ShowInformation("NoPrinter")
      Else
        _canPrint = True
        _dialog = New PreviewDialog
      End If
      _document = document
      If _dialog IsNot Nothing Then _dialog.Document = _document
      _document.Landscape = settings.Landscape
      _document.Printer = printerName
      _parent = parent
    End Sub

#End Region

#Region "Disposal"

    ''' <summary>
    ''' Releases the dialog and the document; both may already be Nothing after Print, which is why
    ''' each is checked.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
      If disposing Then
        _parent = Nothing
        If _dialog IsNot Nothing
          _dialog.Dispose()
          _dialog = Nothing
        End If
        If _document IsNot Nothing
          _document.Dispose()
          _document = Nothing
        End If
      End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Properties"

#Region "Document"

    Public ReadOnly Property Document() As MyPrintDocument
      Get
        Return _document
      End Get
    End Property

#End Region

#Region "Landscape"

    Public Property Landscape() As Boolean
      Get
        Return _document.Landscape
      End Get
      Set(value As Boolean)
        _document.Landscape = value
      End Set
    End Property

#End Region

#Region "GetData"

    Public Property GetData() As GetData
      Get
        Return _document.GetData
      End Get
      Set(value As GetData)
        _document.GetData = value
      End Set
    End Property

#End Region

#Region "ShowProgress"

    Public Property ShowProgress() As ShowProgress
      Get
        Return _document.ShowProgress
      End Get
      Set(value As ShowProgress)
        _document.ShowProgress = value
      End Set
    End Property

#End Region

#Region "PrinterBounds"

    Protected ReadOnly Property PrinterBounds As Rectangle
      Get
        Try
          ' On a non-critical failure the property logs and returns Rectangle.Empty, whose zero
          ' width callers can test for, as DataGridPrinter does.
          Return _document.DefaultPageSettings.Bounds
        Catch fail As Exception
          Log(fail)
          If IsCritical(fail) Then Throw New AppException(fail)
          Return Rectangle.Empty
        End Try
      End Get
    End Property

#End Region

#Region "CanPrint"

    Protected ReadOnly Property CanPrint As Boolean
      Get
        Return _canPrint
      End Get
    End Property

#End Region

#End Region

#Region "Interface to the inner PrintDocument"

    Public Sub AddHeader(fieldName As String, value As String)
      _document.AddHeader(fieldName, value)
    End Sub

    ' Prepares to add another header
    Public Sub AddHeaderWithNewLine(fieldName As String, value As String)
      _document.AddHeader(fieldName, value & Environment.NewLine)
    End Sub

    Public Sub AddDataField(fieldName As String)
      _document.AddColumn(fieldName)
    End Sub

    Public Sub AddDataField(fieldName As String, size As Integer)
      ' Columns added with only a size wrap their text.
      _document.AddColumn(fieldName, size, Positioning.Wrap)
    End Sub

    Public Sub AddDataField(fieldName As String, size As Integer, alignment As Positioning)
      _document.AddColumn(fieldName, size, alignment)
    End Sub

    Public Sub AddDataField(fieldName As String, size As Integer, alignRight As Boolean)
      ' When alignRight is False, the position keeps the default value of Positioning.
      Dim position As Positioning
      If alignRight Then position = Positioning.Right
      _document.AddColumn(fieldName, size, position)
    End Sub

#End Region

    Public Function Print(info As String) As Boolean
      Try
        ' Returning here still runs the Finally block, so even a printer that cannot print
        ' disposes its document.
        If _canPrint = False Then Return False
        _document.Title = info
        _dialog.Text = ResourceManager.GetCaption("Print") & ": " & info

        Dim result As DialogResult
        If _parent Is Nothing
          result = _dialog.ShowDialog(Nothing)
        Else
          result = _dialog.ShowDialog(_parent)
        End If
        ' Only an OK result counts as printed; closing or cancelling the dialog, including after
        ' Save As, returns False.
        Return result = DialogResult.OK
      Catch fail As Exception
        Report(fail)
        If IsCritical(fail) Then Throw New AppException(fail)
        Return False
      Finally
        ' Cleanup runs whether the dialog succeeded, failed or was never shown.
        _parent = Nothing
        If _dialog IsNot Nothing
          _dialog.Dispose
          _dialog = Nothing
        End If
        If _document IsNot Nothing
          _document.Dispose()
          _document = Nothing
        End If
      End Try
    End Function

#Region "Private"

    Private _dialog As PreviewDialog
    Private _document As MyPrintDocument
    Private _parent As IWin32Window
    Private _canPrint As Boolean

#End Region

  End Class

End Namespace
