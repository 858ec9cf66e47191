Option Explicit On

Namespace Gui.MessageBox

  ''' <summary>
  ''' The form of Utility.Show: icon, message and a row of buttons at the bottom right.
  ''' </summary>
  Friend Class MessageForm
    Inherits System.Windows.Forms.Form

    Private Const Gap As Integer = 12
    Private Const ButtonWidth As Integer = 88
    Private Const ButtonHeight As Integer = 26
    Private Const ButtonSpacing As Integer = 8
    Private Const MaxTextWidth As Integer = 420

    ''' <summary>
    ''' Lays out everything in the constructor: icon at top left, message to its right, and buttons
    ''' right-aligned in one row under the taller of icon and text. The client size is set last from
    ''' these measures.
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal title As String, ByVal iconKind As MessageBoxIcon, ByVal buttons As MessageBoxButtons, ByVal buttonCaptions As String(), ByVal defaultButton As MessageBoxDefaultButton)
      MyBase.New()
      Me.Text = title
      Me.FormBorderStyle = FormBorderStyle.FixedDialog
      Me.MinimizeBox = False
      Me.MaximizeBox = False
      Me.ShowInTaskbar = False
      Me.KeyPreview = True

      Dim left As Integer = Gap
      Dim contentHeight As Integer = 0
      Dim image As Icon = IconOf(iconKind)
      If image IsNot Nothing Then
        Dim picture As New PictureBox()
        picture.Image = image.ToBitmap()
        picture.SizeMode = PictureBoxSizeMode.AutoSize
        picture.Location = New Point(Gap, Gap)
        Me.Controls.Add(picture)
        ' The text starts one gap after the icon. With no icon it starts at Gap.
        left = Gap + picture.Width + Gap
        contentHeight = picture.Height
      End If

      Dim label As New Label()
      label.AutoSize = True
      label.MaximumSize = New Size(MaxTextWidth, 0)
      label.Text = message
      label.Location = New Point(left, Gap)
      Me.Controls.Add(label)
      ' A height of 0 leaves the height open, so the text wraps at MaxTextWidth and grows
      ' downward. Its measured size drives the form's width and the button row's top.
      Dim textSize As Size = label.GetPreferredSize(New Size(MaxTextWidth, 0))
      label.Size = textSize
      contentHeight = Math.Max(contentHeight, textSize.Height)

      Dim results() As DialogResult = ResultsOf(buttons)
      ' For example, YesNoCancel gives a row of 3 * 88 + 2 * 8 = 280 pixels.
      Dim buttonRow As Integer = results.Length * ButtonWidth + (results.Length - 1) * ButtonSpacing
      ' The form is as wide as the wider of text and button row, plus margins. A 280-pixel row
      ' needs at least 304.
      Dim width As Integer = Math.Max(left + textSize.Width + Gap, buttonRow + 2 * Gap)
      Dim top As Integer = Gap + contentHeight + Gap
      ' The row ends one gap from the right edge: with width 304, x = 304 - 12 - 280 = 12.
      Dim x As Integer = width - Gap - buttonRow
      Dim defaultIndex As Integer = 0
      ' Any other default value means the first button.
      If defaultButton = MessageBoxDefaultButton.Button2 Then defaultIndex = 1
      If defaultButton = MessageBoxDefaultButton.Button3 Then defaultIndex = 2

      For i As Integer = 0 To results.Length - 1
        Dim button As New Button()
        button.DialogResult = results(i)
        ' The caption is the result's name (such as "Yes") unless a non-empty caption sits at the
        ' same index. Extra captions are ignored.
        button.Text = results(i).ToString()
        If buttonCaptions IsNot Nothing AndAlso i < buttonCaptions.Length AndAlso Not String.IsNullOrEmpty(buttonCaptions(i)) Then
          button.Text = buttonCaptions(i)
        End If
        button.SetBounds(x, top, ButtonWidth, ButtonHeight)
        button.TabIndex = i
        Me.Controls.Add(button)
        ' The index is clamped to the last button, so Button3 on a two-button box picks the
        ' second.
        If i = Math.Min(defaultIndex, results.Length - 1) Then
          Me.AcceptButton = button
          Me.ActiveControl = button
        End If
        ' CancelButton lets Escape close the box with that result. A lone OK button takes Escape
        ' too.
        If results(i) = DialogResult.Cancel OrElse (results.Length = 1) Then Me.CancelButton = button
        x += ButtonWidth + ButtonSpacing
      Next

      Me.ClientSize = New Size(width, top + ButtonHeight + Gap)
    End Sub

    ''' <summary>
    ''' None and any unlisted value give Nothing, so no picture is added.
    ''' </summary>
    Private Shared Function IconOf(ByVal icon As MessageBoxIcon) As Icon
      Select Case icon
        Case MessageBoxIcon.Error
          Return SystemIcons.Error
        Case MessageBoxIcon.Warning
          Return SystemIcons.Warning
        Case MessageBoxIcon.Information
          Return SystemIcons.Information
        Case MessageBoxIcon.Question
          Return SystemIcons.Question
        Case Else
          Return Nothing
      End Select
    End Function

    ''' <summary>
    ''' This order sets both the left-to-right placement and the index used for captions and the
    ''' default button. OK and any unlisted value give a single OK button.
    ''' </summary>
    Private Shared Function ResultsOf(ByVal buttons As MessageBoxButtons) As DialogResult()
      Select Case buttons
        Case MessageBoxButtons.OKCancel
          Return New DialogResult() {DialogResult.OK, DialogResult.Cancel}
        Case MessageBoxButtons.AbortRetryIgnore
          Return New DialogResult() {DialogResult.Abort, DialogResult.Retry, DialogResult.Ignore}
        Case MessageBoxButtons.YesNoCancel
          Return New DialogResult() {DialogResult.Yes, DialogResult.No, DialogResult.Cancel}
        Case MessageBoxButtons.YesNo
          Return New DialogResult() {DialogResult.Yes, DialogResult.No}
        Case MessageBoxButtons.RetryCancel
          Return New DialogResult() {DialogResult.Retry, DialogResult.Cancel}
        Case Else
          Return New DialogResult() {DialogResult.OK}
      End Select
    End Function

  End Class

End Namespace
