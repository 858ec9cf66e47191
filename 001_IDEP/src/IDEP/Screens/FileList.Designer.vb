Namespace IDEP.Screens

    Partial Public Class FileList : Inherits ViewX.ListForm

        Private components As System.ComponentModel.IContainer

        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Me.SuspendLayout()
            '
            'FileList
            '
            Me.ClientSize = New System.Drawing.Size(624, 312)
            Me.FindEnabled = True
            Me.Name = "FileList"
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
