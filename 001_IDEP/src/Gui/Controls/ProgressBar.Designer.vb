Option Explicit On

Namespace Gui.Controls

  Partial Public Class ProgressBar
    Inherits System.Windows.Forms.UserControl

    Private components As System.ComponentModel.IContainer

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      If disposing Then
        If _brush IsNot Nothing Then
          _brush.Dispose()
          _brush = Nothing
        End If
        If _actionTextFormat IsNot Nothing Then
          _actionTextFormat.Dispose()
          _actionTextFormat = Nothing
        End If
        If Not (components Is Nothing) Then
          components.Dispose()
        End If
      End If
      MyBase.Dispose(disposing)
    End Sub 'Dispose


#Region " Designer generated code "

    'Required by the Windows.Forms Form Designer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
      '
      'ProgressBar
      '
      Me.Name = "ProgressBar"
      Me.Size = New System.Drawing.Size(128, 24)

    End Sub 'InitializeComponent

#End Region

  End Class 'ProgressBar

End Namespace
