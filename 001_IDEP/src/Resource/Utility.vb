Imports EH
Namespace Resource
'''<summary>Provides utility methods for loading and manipulating resources</summary>
Public NotInheritable Class Utility
    Private Sub New()
        'Do not allow instantiation
    End Sub
#Region "Subroutines for the main routines"
    'Create an Image object stored in several possible file formats
    '<param name="baseName">The base name of the file. The extension
    'is not taken into account: that is replaced by .jpg, .gif and
    '.bmp as appropriate until the file is found</param>
    '<returns>The image, if found and supported, or Nothing</returns>
    Public Shared Function ImageFromFile(ByVal baseName As String) As Image
        Dim stream As IO.Stream = Nothing
        Dim bmp As Bitmap = Nothing
        Dim fileName As String
        Try
            ' Extensions are tried in this order and the first existing file wins, so a .jpg hides
            ' a .gif or .bmp with the same base name.
            For Each ext As String In New String() {".jpg", ".gif", ".bmp"}
                fileName = IO.Path.ChangeExtension(baseName, ext)
                If IO.File.Exists(fileName) Then
                    ' ReadWrite sharing lets the file open while another process has it open for
                    ' writing.
                    stream = New IO.FileStream(fileName, IO.FileMode.Open, _
                        IO.FileAccess.Read, IO.FileShare.ReadWrite)
                    bmp = New Bitmap(stream)
                    ' GDI+ needs a Bitmap's source stream to stay open for the Bitmap's lifetime.
                    ' Copying detaches the returned image, so the Finally can close the file.
                    Return New Bitmap(bmp)
                End If
            Next
            Return Nothing
        Catch ex As Exception
            EH.Handler.Report(ex, baseName)
            ' Only critical exceptions propagate, wrapped with the base name. Others yield
            ' Nothing.
            If EH.Handler.IsCritical(ex) Then Throw New AppException(ex, baseName)
            Return Nothing
        Finally
            If bmp IsNot Nothing Then
                bmp.Dispose()
                bmp = Nothing
            End If
            If stream IsNot Nothing Then
                stream.Close()
                stream = Nothing
            End If
        End Try
    End Function
    'Load a "logo"
    Public Shared Function LoadLogo(ByVal name As String, ByVal box As PictureBox) As Boolean
        If box Is Nothing Then Return False
        If name Is Nothing Then Return False
        ' The box is made visible before loading, so it stays visible when loading fails.
        box.Visible = True
        ' A directory separator marks a file path. Any other name is looked up as a manifest resource of
        ' this assembly.
        If name.IndexOf(IO.Path.DirectorySeparatorChar) >= 0 Then
            'Logo is a self-standing file
            Dim logo As Image = Utility.ImageFromFile(IO.Path.ChangeExtension(name, Nothing))
            If logo Is Nothing Then Return False
            box.Image = logo
            Return True
        End If
        'Be sure to close the stream...
        Dim strm As IO.Stream = Nothing
        Try
            strm = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(name)
            ' The lookup gives Nothing when no resource has that name.
            If strm Is Nothing Then Return False
            ' Copying detaches the image from the stream, so the Finally can close it.
            Using bmp As New Bitmap(strm)
                box.Image = New Bitmap(bmp)
            End Using
            Return True
        Catch ex As Exception
            EH.Handler.Log(ex)
            If EH.Handler.IsCritical(ex) Then Throw New AppException(ex)
            Return False
        Finally
            If strm IsNot Nothing Then
                strm.Close()
                strm = Nothing
            End If
        End Try
    End Function

#End Region
End Class
End Namespace
