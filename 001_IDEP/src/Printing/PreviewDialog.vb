' Customises the framework's print preview form. After the base form is built, private toolbar
' controls are fetched by field name through reflection and relabelled from resources, and a
' copies drop-down and a Save As button are added. The chosen copy count is stored in _copies and
' written to the document's printer settings when a print button is clicked. That click also sets
' _mayClose, so CloseIfAllowed can close the form. While it exists, the dialog is published in
' IDEP.Main.PreviewDialog and logs thread exceptions; ShowDialog, FormClosed and Dispose undo
' these registrations.
Imports EH.Handler
Imports EH
Imports MenuHandling
Imports System.Windows.Forms
Imports System.IO
Imports System.Drawing.Printing
Imports Localisation

Namespace Printing

  Public Class PreviewDialog : Inherits PrintPreviewDialog

#Region "Constructor"

    Public Sub New
      ' Publishes this dialog in a shared field of IDEP.Main; FormClosed sets it back to Nothing.
      IDEP.Main.PreviewDialog = Me
      _closeCaption = ResourceManager.GetCaptionUI("Close", "Print")

      ' Track exceptions on form border, whatever the reason
      AddHandler Application.ThreadException, AddressOf ThreadException

      ' Any control lookup may return Nothing when the base form has no field of that name, so
      ' each customisation below is guarded.
      Dim strip As ToolStrip = CType(GetControl("toolStrip1"), ToolStrip)
      If strip IsNot Nothing
        AddHandler strip.ItemClicked, AddressOf OnToolStripItemClicked
        Dim copiesButton As New ToolStripDropDownButton
        copiesButton.Text = ResourceManager.GetCaption("NumCopies", "PrintPreview")
        copiesButton.DisplayStyle = ToolStripItemDisplayStyle.Text
        AddHandler copiesButton.DropDownItemClicked, AddressOf OnDropDownItemClicked
        copiesButton.DropDownItems.AddRange(New ToolStripItem() {New ToolStripMenuItem("1"), New ToolStripMenuItem("2"), New ToolStripMenuItem("3"), New ToolStripMenuItem("4"), New ToolStripMenuItem("5"), New ToolStripMenuItem("6"), New ToolStripMenuItem("7"), New ToolStripMenuItem("8"), New ToolStripMenuItem("9")})
        ' The copies button goes in at index 8 before the Save button is inserted at index 1,
        ' which then shifts it to index 9.
        strip.Items.Insert(8, copiesButton)
      End If
      ' Mono's dialog has a ToolBar instead, whose print button only logs "do print here".
      For Each bar As ToolBar In Controls.OfType(Of ToolBar)()
        AddHandler bar.ButtonClick, AddressOf OnToolBarButtonClick
      Next

      Dim printButton As ToolStripButton = CType(GetControl("printToolStripButton"), ToolStripButton)
      If printButton IsNot Nothing
        printButton.ToolTipText = ResourceManager.GetToolTip("Print", "PrintPreview")
      End If

      ' The Save button runs SaveAs through its own click handler, not through
      ' OnToolStripItemClicked.
      Dim saveButton As New ToolStripButton(String.Empty, MenuHandler.GetImage(ImageIndex.Export), AddressOf SaveAs, "Save")
      saveButton.ToolTipText = ResourceManager.GetToolTip("Save", "PrintPreview")
      If strip IsNot Nothing Then strip.Items.Insert(1, saveButton)

      Icon = MenuHandler.GetIcon(ImageIndex.Print)
      ShowInTaskbar = True

      ' Each tooltip becomes the page count followed by the translated text: prefix "2" and a
      ' translation T give "2 T". Untranslated resources keep the framework's tooltip.
      LocaliseToolBarButton("onepageToolStripButton", "Page", "1")
      LocaliseToolBarButton("twopagesToolStripButton", "Pages", "2")
      LocaliseToolBarButton("threepagesToolStripButton", "Pages", "3")
      LocaliseToolBarButton("fourpagesToolStripButton", "Pages", "4")
      LocaliseToolBarButton("sixpagesToolStripButton", "Pages", "6")

      Dim zoomButton As ToolStripSplitButton = CType(GetControl("zoomToolStripSplitButton"), ToolStripSplitButton)
      If zoomButton IsNot Nothing
        zoomButton.Text = ResourceManager.GetToolTip("Zoom", "PrintPreview")
      End If

      Dim pageLabel As ToolStripLabel = CType(GetControl("pageToolStripLabel"), ToolStripLabel)
      If pageLabel IsNot Nothing
        Dim pageCaption As String = ResourceManager.GetCaption("Page", "PrintPreview")
        If Not ResourceManager.NoTranslation(pageCaption)
          pageLabel.Text = pageCaption
        End If
      End If

      ' Auto zoom is switched off so the preview opens at 100 percent.
      PrintPreviewControl.AutoZoom = False
      PrintPreviewControl.Zoom = 1
      BringToFront
      ' Integer arithmetic sizes the form to 60 percent of the working area's width and 75 percent
      ' of its height: 1920 by 1040 gives 1152 by 780.
      Dim dialogWidth As Integer = SystemInformation.WorkingArea.Width * 60 \ 100
      Dim dialogHeight As Integer = SystemInformation.WorkingArea.Height * 75 \ 100
      Me.Size = New Size(dialogWidth, dialogHeight)
      StartPosition = FormStartPosition.CenterScreen
    End Sub

#End Region

#Region "Close specific if allowed"

    ''' <summary>
    ''' Closes only after one of the print buttons has set _mayClose; otherwise the call does
    ''' nothing.
    ''' </summary>
    Public Sub CloseIfAllowed
      If _mayClose Then Close
    End Sub

#End Region

#Region "Private"

    ''' <summary>
    ''' While attached, this handler logs exceptions on the UI thread in place of the framework's
    ''' default exception dialog.
    ''' </summary>
    Private Sub ThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
      Log(e.Exception)
    End Sub

#End Region

#Region "Overrides"

    Public Overloads Function ShowDialog(owner As IWin32Window) As DialogResult
      Try
        ' The owner must be a Form for this cast. An owner that needs invoking, or no owner at
        ' all, is dropped and the form is centred on screen instead. A failed cast or show is
        ' reported and returned as Cancel.
        If owner IsNot Nothing AndAlso Not DirectCast(owner, Form).InvokeRequired
          Return MyBase.ShowDialog(owner)
        Else
          Me.StartPosition = FormStartPosition.CenterScreen
          Return MyBase.ShowDialog
        End If
      Catch fail As Exception
        Report(fail)
        If IsCritical(fail) Then Throw New AppException(fail)
        Return DialogResult.Cancel
      Finally
        ' The thread-exception handler is detached as soon as the modal dialog ends.
        RemoveHandler Application.ThreadException, AddressOf ThreadException
      End Try
    End Function

    Protected Overrides Sub OnLoad(e As System.EventArgs)
      Dim close As ToolStripButton = CType(GetControl("closeToolStripButton"), ToolStripButton)
      If close IsNot Nothing
        close.Text = _closeCaption
        Dim gr As Graphics = close.Owner.CreateGraphics
        ' The close button is widened to the caption plus 25 pixels but never narrowed: a caption
        ' measuring 40 gives 65, while a button already 70 wide stays 70.
        Dim width As Integer = gr.MeasureString(_closeCaption, close.Font).ToSize.Width + 25
        close.Width = Math.Max(close.Width, width)
        gr.Dispose
      End If
      BringToFront
      MyBase.OnLoad(e)
    End Sub

    Private Sub PreviewDialog_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
      IDEP.Main.PreviewDialog = Nothing
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
      If disposing Then RemoveHandler Application.ThreadException, AddressOf ThreadException
      MyBase.Dispose(disposing)
    End Sub
#End Region

#Region "Private"

    ' Get a control
    Private Function GetControl(ByVal name As String) As Object
      Try
        ' Searches the base PrintPreviewDialog's public and private instance fields by name, which
        ' reaches its designer-created toolbar controls; callers cast the result to the type they
        ' expect.
        Dim setting As System.Reflection.FieldInfo = GetType(PrintPreviewDialog).GetField(name, System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
        If setting Is Nothing Then Return Nothing
        Return setting.GetValue(Me)
      Catch fail As Exception
        Report(fail)
        If IsCritical(fail) Then Throw New AppException(fail)
        Return Nothing
      End Try
    End Function

    ' Set up printing options on top of the preview form
    Private Sub LocaliseToolBarButton(ByVal name As String, ByVal mnemonic As String, ByVal prefix As String)
      Dim button As ToolStripButton = CType(GetControl(name), ToolStripButton)
      If button IsNot Nothing
        Dim temp As String = ResourceManager.GetToolTip(mnemonic, "PrintPreview")
        If Not ResourceManager.NoTranslation(temp)
          button.ToolTipText = (prefix & " " & temp).Trim
        End If
      End If
    End Sub

    ' Printing into a potential file system file on disk
    Private Sub SaveAs(ByVal sender As Object, ByVal e As System.EventArgs)
      Dim mainForm As Form = Gui.MessageBox.Utility.MainForm
      Dim caption As String = ResourceManager.GetCaption("SpecifyPath", "PrintPreview")
      Dim thePath As String
      Try
        ' Prompts are owned by the preview while the file dialog and messages are shown; Finally
        ' restores the previous main form, even on the early returns.
        Gui.MessageBox.Utility.MainForm = Me
        thePath = FileSystem.Prompt.GetFile(Nothing, caption, FileSystem.FileType.Image, True)
        If String.IsNullOrEmpty(thePath) Then Return
        If File.Exists(thePath)
          ' An existing file is replaced only after confirmation and a successful delete;
          ' otherwise nothing is printed.
          If Not Localisation.Message.Confirm("FileExistsOverwrite", thePath) Then Return
          If Not FileSystem.Utility.DeleteFile(thePath)
            Localisation.Message.ShowWarning("ErrorAction", ResourceManager.GetCaption("Delete"), thePath)
            Return
          End If
        End If
      Finally
        Gui.MessageBox.Utility.MainForm = mainForm
      End Try
      DirectCast(Document, MyPrintDocument).SaveAsFileName = thePath
      Dim printController As PrintController = Document.PrintController
      Try
        ' The document is printed once through a PreviewPrintController with the chosen path set
        ' in SaveAsFileName; the original controller and cursor are restored whatever happens.
        Document.PrintController = New PreviewPrintController
        Visible = False
        Cursor = Cursors.WaitCursor
        Document.Print
        ' Cancel closes the modal dialog, so MyPrinter.Print returns False after a save.
        DialogResult = DialogResult.Cancel
      Catch fail As Exception
        Report(fail)
        If IsCritical(fail) Then Throw New AppException(fail)
      Finally
        Document.PrintController = printController
        Cursor = Cursors.Default
      End Try
    End Sub

    ' Toolstrip menu item clicked
    Private Sub OnToolStripItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs)
      If "printToolStripButton".Equals(e.ClickedItem.Name) Then
        ' Applies the selected copy count to the previewed document and lets CloseIfAllowed close
        ' the form.
        Me.PrintPreviewControl.Document.PrinterSettings.Copies = _copies
        _mayClose = True
      End If
    End Sub

    ' Mono's print button (tag 0): prints the document as the base dialog's button does on
    ' Windows, with a printing controller in place of the preview's.
    Private Sub OnToolBarButtonClick(ByVal sender As Object, ByVal e As ToolBarButtonClickEventArgs)
      ' Only the button tagged 0 is handled. StandardPrintController sends the pages to the
      ' printer instead of the preview, and the previous controller is put back afterwards.
      If Not (TypeOf e.Button.Tag Is Integer AndAlso CInt(e.Button.Tag) = 0) Then Return
      Document.PrinterSettings.Copies = _copies
      _mayClose = True
      Dim printController As PrintController = Document.PrintController
      Try
        Document.PrintController = New StandardPrintController
        Document.Print
      Finally
        Document.PrintController = printController
      End Try
    End Sub

    ' Catch the dropdown item clicked
    Private Sub OnDropDownItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs)
      Dim dropButton As ToolStripDropDownButton = TryCast(sender, ToolStripDropDownButton)
      If dropButton IsNot Nothing
        Dim copies As String = e.ClickedItem.Text
        ' One copy uses the singular caption and any other count the plural one; the items hold
        ' only 1 to 9, so the Int16 conversion always succeeds.
        If copies = "1"
          dropButton.Text = "1 " & ResourceManager.GetCaption("Copy", "PrintPreview")
        Else
          dropButton.Text = copies & " " & ResourceManager.GetCaption("Copies", "PrintPreview")
        End If
        _copies = Convert.ToInt16(copies, Globalization.CultureInfo.InvariantCulture)
      End If
    End Sub

    Private _closeCaption As String
    ''' <summary>
    ''' Stays 1 until an item of the copies drop-down is picked.
    ''' </summary>
    Private _copies As Short = 1
    Private _mayClose As Boolean

#End Region

  End Class

End Namespace
