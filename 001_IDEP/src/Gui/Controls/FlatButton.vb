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
