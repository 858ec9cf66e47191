Namespace IDEP.Prompting.Views
    Partial Class PromptView

        Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                ' Special code to remove events from Field Entries.
                For Each c As System.Windows.Forms.Control In Me.PanelContents.Controls
                    If TypeOf c Is EntryControls.AnyEntry Then
                        With CType(c, EntryControls.AnyEntry)
                            ' this permits GC to delete the Field
                            ' and other owned objects.
                            If (Not .Field Is Nothing) Then
                                .Field.Control = Nothing
                            End If
                        End With
                    End If
                Next
                If (Not components Is Nothing) Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

        Private components As System.ComponentModel.IContainer

#Region "Windows Form Designer generated code"

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Me.SuspendLayout()
            '
            'GroupButtons
            '
            Me.GroupButtons.Size = New System.Drawing.Size(422, 52)
            '
            'GroupTop
            '
            Me.GroupTop.Size = New System.Drawing.Size(422, 56)
            '
            'PanelContents
            '
            Me.PanelContents.Size = New System.Drawing.Size(422, 172)
            '
            'PromptView
            '
            Me.ClientSize = New System.Drawing.Size(424, 280)
            Me.Name = "PromptView"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
            Me.ResumeLayout(False)

        End Sub
#End Region

    End Class
End Namespace
