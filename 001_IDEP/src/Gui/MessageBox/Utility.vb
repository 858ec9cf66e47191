Option Explicit On

Namespace Gui.MessageBox

  ''' <summary>
  ''' The program's message box: like the WinForms one, but the buttons can have captions of the
  ''' caller's choice. It is shown over MainForm when that is set.
  ''' </summary>
  Public NotInheritable Class Utility

    Private Shared _mainForm As Form
    Private Shared _useSounds As Boolean = True

    Private Sub New()
    End Sub

    Public Shared Property MainForm() As Form
      Get
        Return _mainForm
      End Get
      Set(ByVal value As Form)
        _mainForm = value
      End Set
    End Property

    ''' <summary>
    ''' True: the system sound of the icon plays when a message box opens.
    ''' </summary>
    Public Shared Property UseSounds() As Boolean
      Get
        Return _useSounds
      End Get
      Set(ByVal value As Boolean)
        _useSounds = value
      End Set
    End Property

    ''' <summary>
    ''' Shows the message and returns the DialogResult of the button clicked (Escape or closing
    ''' the box gives the result of Cancel, or of OK when OK is the only button).
    ''' buttonCaptions: one caption per button, in the order of the MessageBoxButtons value (for
    ''' example Yes, No, Cancel); Nothing or a missing entry keeps the standard caption.
    ''' </summary>
    Public Shared Function Show(ByVal message As String, ByVal title As String, ByVal icon As MessageBoxIcon, ByVal buttons As MessageBoxButtons, ByVal buttonCaptions As String(), ByVal defaultButton As MessageBoxDefaultButton) As DialogResult
      ' Mono, without a window manager, knows no active form and gives the keyboard back to no
      ' control when the box closes: the control that had it (in the active MDI child) gets it again.
      Dim window As Form = If(Form.ActiveForm, _mainForm)
      Dim focused As Control = Nothing
      If window IsNot Nothing AndAlso Not window.InvokeRequired AndAlso window.ContainsFocus Then focused = If(window.ActiveMdiChild, window)
      While TypeOf focused Is ContainerControl AndAlso CType(focused, ContainerControl).ActiveControl IsNot Nothing
        focused = CType(focused, ContainerControl).ActiveControl
      End While
      Using box As New MessageForm(message, title, icon, buttons, buttonCaptions, defaultButton)
        If _useSounds Then PlaySound(icon)
        Dim owner As Form = _mainForm
        If owner IsNot Nothing AndAlso (owner.IsDisposed OrElse Not owner.Visible) Then owner = Nothing
        If owner Is Nothing Then
          box.StartPosition = FormStartPosition.CenterScreen
          Return GiveBack(box.ShowDialog(), focused)
        End If
        box.StartPosition = FormStartPosition.CenterParent
        Return GiveBack(box.ShowDialog(owner), focused)
      End Using
    End Function

    ' The control that had the keyboard before the box gets it again (its window stayed active).
    Private Shared Function GiveBack(ByVal result As DialogResult, ByVal focused As Control) As DialogResult
      If focused IsNot Nothing Then focused.Focus()
      Return result
    End Function

    Private Shared Sub PlaySound(ByVal icon As MessageBoxIcon)
      Select Case icon
        Case MessageBoxIcon.Error
          System.Media.SystemSounds.Hand.Play()
        Case MessageBoxIcon.Warning
          System.Media.SystemSounds.Exclamation.Play()
        Case MessageBoxIcon.Information
          System.Media.SystemSounds.Asterisk.Play()
        Case MessageBoxIcon.Question
          System.Media.SystemSounds.Question.Play()
      End Select
    End Sub

  End Class

End Namespace
