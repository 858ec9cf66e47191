Option Explicit On

Namespace Gui.Controls

  ''' <summary>
  ''' The push button of the program's forms. Under the mouse it takes Colours.ButtonFocusColor.
  ''' </summary>
  Public Class FlatButton
    Inherits System.Windows.Forms.Button

    Public Sub New()
      MyBase.New()
      FlatAppearance.MouseOverBackColor = Colours.ButtonFocusColor
    End Sub

    Public Sub SetImage(ByVal image As Image)
      SetImage(image, True)
    End Sub

    ''' <summary>
    ''' Puts the image on the button: left of the text, or alone in the middle when showText is
    ''' False (the text is then cleared).
    ''' </summary>
    Public Sub SetImage(ByVal image As Image, ByVal showText As Boolean)
      Me.Image = image
      If showText Then
        Me.ImageAlign = ContentAlignment.MiddleLeft
        Me.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
      Else
        Me.Text = String.Empty
        Me.ImageAlign = ContentAlignment.MiddleCenter
        Me.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
      End If
    End Sub

    ''' <summary>
    ''' A click on a button with a DialogResult in a modal form. On .NET the form takes the result
    ''' at once, the Click handlers run, and then its modal loop closes it if the result is still
    ''' set: the closing events run then, and a cancel (OnClosing, e.g. MayClose False) resets the
    ''' result and keeps the form open. Mono's Form raises the closing events as soon as the result
    ''' is set, before the handlers, so a handler could not keep the form open. Here the result goes
    ''' into Mono's field without events, the handlers run, and the form then takes the result the
    ''' usual way (its closing events; none again when a handler has closed it already).
    ''' </summary>
    Protected Overrides Sub OnClick(ByVal e As EventArgs)
      Dim result As DialogResult = Me.DialogResult
      Dim form As Form = Me.FindForm()
      Dim monoResult As Reflection.FieldInfo = GetType(Form).GetField("dialog_result", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
      If result = DialogResult.None OrElse form Is Nothing OrElse Not form.Modal OrElse monoResult Is Nothing Then
        MyBase.OnClick(e)
        Return
      End If
      monoResult.SetValue(form, result)
      Me.DialogResult = DialogResult.None
      Try
        MyBase.OnClick(e)
      Finally
        Me.DialogResult = result
      End Try
      If form.DialogResult <> DialogResult.None Then form.DialogResult = form.DialogResult
    End Sub

    ''' <summary>
    ''' Mono draws the text of a flat button only when a whole line fits inside 9 pixels of its
    ''' height (border and margin), so a 20-pixel button of the program's forms showed none: the
    ''' text is drawn here then, in the middle.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
      MyBase.OnPaint(e)
      If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso Me.FlatStyle = FlatStyle.Flat AndAlso Me.Image Is Nothing AndAlso Me.ClientSize.Height - 9 < Me.Font.GetHeight(e.Graphics) Then
        TextRenderer.DrawText(e.Graphics, Me.Text, Me.Font, Me.ClientRectangle, If(Me.Enabled, Me.ForeColor, SystemColors.GrayText), TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine)
      End If
    End Sub

    ''' <summary>
    ''' Makes the button just wide enough for its text and image, with 8 pixels on each side. The
    ''' height stays.
    ''' </summary>
    Public Sub ShrinkToFit()
      Dim width As Integer = TextRenderer.MeasureText(Me.Text, Me.Font).Width + 16
      If Me.Image IsNot Nothing Then width += Me.Image.Width + 4
      Me.Width = width
    End Sub

  End Class

End Namespace
