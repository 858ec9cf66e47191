Namespace IDEP.Views
    ''' <summary>
    ''' Lists the files of the output folder that are still to be sent. OK deletes the ticked
    ''' files; Cancel leaves them all.
    ''' </summary>
    Public Class DeleteFiles

        Private _directory As String

        Public Sub New()
            MyBase.New()
            InitializeComponent()
            AssignContextName("DeleteFiles")
            SetIcon(MenuHandling.ImageIndex.Delete)
            OkButton.Text = "Delete"
        End Sub

        ''' <summary>The folder the files were found in; shown above the list.</summary>
        Public Property Directory() As String
            Get
                Return _directory
            End Get
            Set(ByVal value As String)
                _directory = value
            End Set
        End Property

        ''' <summary>
        ''' Adds full file paths; each shows as its name relative to Directory with its date.
        ''' </summary>
        Public Sub AddFiles(ByVal files As ArrayList)
            If files Is Nothing Then Return
            For Each file As String In files
                lstFiles.Items.Add(New FileItem(file, _directory))
            Next
        End Sub

        Protected Overrides Sub OnSetupForm()
            lblDirectory.Text = _directory
            OkButton.Enabled = False
        End Sub

        Private Sub lstFiles_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles lstFiles.ItemCheck
            ' ItemCheck fires before the change, so the count is corrected by the new state.
            Dim count As Integer = lstFiles.CheckedItems.Count
            If e.NewValue = CheckState.Checked Then count += 1 Else count -= 1
            OkButton.Enabled = count > 0
        End Sub

        Private Sub chkAll_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkAll.CheckedChanged
            For i As Integer = 0 To lstFiles.Items.Count - 1
                lstFiles.SetItemChecked(i, chkAll.Checked)
            Next
        End Sub

        Protected Overrides Sub OnOkClick()
            For Each item As FileItem In lstFiles.CheckedItems
                EH.Handler.Log(Nothing, "Delete", item.Path)
                FileSystem.Utility.DeleteFile(item.Path)
            Next
            MyBase.OnOkClick()
        End Sub

        Private Class FileItem
            Public ReadOnly Path As String
            Private ReadOnly _display As String

            Public Sub New(ByVal path As String, ByVal directory As String)
                Me.Path = path
                Dim name As String = path
                If Not String.IsNullOrEmpty(directory) AndAlso path.StartsWith(directory, StringComparison.OrdinalIgnoreCase) Then
                    name = path.Substring(directory.Length).TrimStart(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
                End If
                _display = name & ControlChars.Tab & IO.File.GetLastWriteTime(path).ToString("g", Culture.Settings.LocalCulture)
            End Sub

            Public Overrides Function ToString() As String
                Return _display
            End Function
        End Class

    End Class
End Namespace
