Imports System.IO
Imports System.Globalization
Imports EH

Namespace FileSystem

    ''' <summary>
    ''' File and folder helpers. They return False (or Nothing) instead of throwing, log the
    ''' reason, and leave any message to the caller. Paths may use "\" or "/" as separator.
    ''' </summary>
    Public NotInheritable Class Utility

        ''' <summary>
        ''' The extensions of each file type; the first one is given by ChangeExtension.
        ''' </summary>
        Private Shared ReadOnly _extensions As New Hashtable

        Shared Sub New()
            _extensions(FileType.Excel) = New String() {".xls", ".xlsx", ".xlsm"}
            _extensions(FileType.ExcelFull) = New String() {".xlsx", ".xlsm"}
            _extensions(FileType.Access) = New String() {".mdb", ".accdb"}
            _extensions(FileType.dBase) = New String() {".dbf"}
            _extensions(FileType.Text) = New String() {".txt", ".csv", ".sdf", ".asc", ".dat"}
            _extensions(FileType.Html) = New String() {".htm", ".html"}
            _extensions(FileType.Xml) = New String() {".xml"}
            _extensions(FileType.Zip) = New String() {".zip"}
            _extensions(FileType.Image) = New String() {".tif", ".tiff"}
            _extensions(FileType.Backup) = New String() {".pritalor", ".zip"}
        End Sub

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Turns every "\" and "/" into the separator of this system and drops a trailing one
        ''' (but not that of a root). "out\telecom\" becomes "out/telecom" on Linux.
        ''' </summary>
        Public Shared Function NormalisePath(ByVal path As String) As String
            If path Is Nothing Then Return Nothing
            Dim s As String = path.Trim().Replace("\"c, IO.Path.DirectorySeparatorChar).Replace("/"c, IO.Path.DirectorySeparatorChar)
            Do While s.Length > 1 AndAlso s.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) AndAlso Not s.EndsWith(":" & IO.Path.DirectorySeparatorChar)
                s = s.Substring(0, s.Length - 1)
            Loop
            Return s
        End Function

        ''' <summary>
        ''' A relative path is taken from the current directory; an empty one gives the current
        ''' directory itself. With mustExist, a path that is neither a file nor a folder gives
        ''' Nothing.
        ''' </summary>
        Public Shared Function EnsureAbsolutePath(ByVal path As String) As String
            Return EnsureAbsolutePath(path, False)
        End Function

        Public Shared Function EnsureAbsolutePath(ByVal path As String, ByVal mustExist As Boolean) As String
            Try
                Dim s As String = NormalisePath(path)
                If s Is Nothing OrElse s.Length = 0 Then
                    s = Environment.CurrentDirectory
                Else
                    s = IO.Path.GetFullPath(s)
                End If
                If mustExist AndAlso Not File.Exists(s) AndAlso Not Directory.Exists(s) Then
                    Return Nothing
                End If
                Return s
            Catch ex As Exception
                Handler.Log(ex, path)
                If Handler.IsCritical(ex) Then Throw
                Return Nothing
            End Try
        End Function

        Public Shared Function HasValidPathChars(ByVal path As String) As Boolean
            If path Is Nothing OrElse path.Length = 0 Then Return False
            Return path.IndexOfAny(IO.Path.GetInvalidPathChars()) < 0
        End Function

        ''' <summary>
        ''' True for a path that can name a folder: it need not exist, but must not be a file.
        ''' </summary>
        Public Shared Function IsValidDirectory(ByVal path As String) As Boolean
            If Not HasValidPathChars(path) Then Return False
            Dim full As String = EnsureAbsolutePath(path)
            Return full IsNot Nothing AndAlso Not File.Exists(full)
        End Function

        ''' <summary>
        ''' True when the drive exists ("A:\", "a:", or a mount point such as "/"), and with
        ''' checkReady only when it is also ready for use.
        ''' </summary>
        Public Shared Function IsValidDrive(ByVal drive As String, ByVal checkReady As Boolean) As Boolean
            If drive Is Nothing OrElse drive.Length = 0 Then Return False
            Dim root As String = DriveRoot(drive)
            If root <> drive Then Return Directory.Exists(root)
            Try
                Dim wanted As String = NormalisePath(drive).TrimEnd(IO.Path.DirectorySeparatorChar)
                For Each d As DriveInfo In DriveInfo.GetDrives()
                    Dim name As String = NormalisePath(d.Name).TrimEnd(IO.Path.DirectorySeparatorChar)
                    If String.Compare(name, wanted, True, CultureInfo.InvariantCulture) = 0 Then
                        Return Not checkReady OrElse d.IsReady
                    End If
                Next
            Catch ex As Exception
                Handler.Log(ex, drive)
                If Handler.IsCritical(ex) Then Throw
            End Try
            Return False
        End Function

        ''' <summary>
        ''' The folder that stands in for the floppy drive A: (this machine has none): the one the
        ''' environment variable IDEP_DRIVE_A names, with a closing separator. Any other drive, and
        ''' A: without that setting, is given back as it is.
        ''' </summary>
        Public Shared Function DriveRoot(ByVal drive As String) As String
            Dim folder As String = Environment.GetEnvironmentVariable("IDEP_DRIVE_A")
            If drive Is Nothing OrElse String.IsNullOrEmpty(folder) OrElse String.Compare(NormalisePath(drive).TrimEnd(IO.Path.DirectorySeparatorChar), "A:", True, CultureInfo.InvariantCulture) <> 0 Then Return drive
            Return NormalisePath(folder) & IO.Path.DirectorySeparatorChar
        End Function

        ''' <summary>
        ''' The root of the path, e.g. "A:\" for "A:\decl.txt", "/" on Linux.
        ''' </summary>
        Public Shared Function DriveOfPath(ByVal path As String) As String
            Dim full As String = EnsureAbsolutePath(path)
            If full Is Nothing Then Return String.Empty
            Return IO.Path.GetPathRoot(full)
        End Function

        ''' <summary>
        ''' True when the file is gone afterwards (also when it was never there). A read-only
        ''' file is deleted too. Failures are logged unless quiet.
        ''' </summary>
        Public Shared Function DeleteFile(ByVal path As String) As Boolean
            Return DeleteFile(path, False)
        End Function

        Public Shared Function DeleteFile(ByVal path As String, ByVal quiet As Boolean) As Boolean
            If path Is Nothing OrElse path.Length = 0 Then Return True
            Try
                If Not File.Exists(path) Then Return True
                File.SetAttributes(path, FileAttributes.Normal)
                File.Delete(path)
                Return Not File.Exists(path)
            Catch ex As Exception
                If Not quiet Then Handler.Log(ex, path)
                If Handler.IsCritical(ex) Then Throw
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes the files matching a pattern such as "C:\cn8\Off_*.xml". True when all went.
        ''' </summary>
        Public Shared Function DeleteFiles(ByVal pattern As String) As Boolean
            Dim folder As String = IO.Path.GetDirectoryName(NormalisePath(pattern))
            If folder Is Nothing OrElse folder.Length = 0 Then folder = Environment.CurrentDirectory
            If Not Directory.Exists(folder) Then Return True
            Dim result As Boolean = True
            For Each f As String In Directory.GetFiles(folder, IO.Path.GetFileName(pattern))
                If Not DeleteFile(f) Then result = False
            Next
            Return result
        End Function

        ''' <summary>
        ''' Copies and overwrites. A target that is an existing folder receives the file under
        ''' its own name.
        ''' </summary>
        Public Shared Function CopyFile(ByVal source As String, ByVal target As String) As Boolean
            Try
                If Directory.Exists(target) Then target = IO.Path.Combine(target, IO.Path.GetFileName(source))
                If File.Exists(target) Then File.SetAttributes(target, FileAttributes.Normal)
                File.Copy(source, target, True)
                Return True
            Catch ex As Exception
                Handler.Log(ex, source, target)
                If Handler.IsCritical(ex) Then Throw
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Copies the file of that name from one folder to another.
        ''' </summary>
        Public Shared Function CopyFile(ByVal fileName As String, ByVal sourceDirectory As String, ByVal targetDirectory As String) As Boolean
            Return CopyFile(IO.Path.Combine(sourceDirectory, fileName), IO.Path.Combine(targetDirectory, fileName))
        End Function

        ''' <summary>
        ''' Moves a file; an existing target is not replaced (callers delete it first).
        ''' </summary>
        Public Shared Function Rename(ByVal source As String, ByVal target As String) As Boolean
            Try
                File.Move(source, target)
                Return True
            Catch ex As Exception
                Handler.Log(ex, source, target)
                If Handler.IsCritical(ex) Then Throw
                Return False
            End Try
        End Function

        Public Shared Function RenameDirectory(ByVal source As String, ByVal target As String) As Boolean
            Try
                Directory.Move(source, target)
                Return True
            Catch ex As Exception
                Handler.Log(ex, source, target)
                If Handler.IsCritical(ex) Then Throw
                Return False
            End Try
        End Function

        ''' <summary>
        ''' True when the folder exists afterwards.
        ''' </summary>
        Public Shared Function CreateDirectory(ByVal path As String) As Boolean
            Try
                Directory.CreateDirectory(path)
                Return True
            Catch ex As Exception
                Handler.Log(ex, path)
                If Handler.IsCritical(ex) Then Throw
                Return False
            End Try
        End Function

        Public Shared Function CreateDirectoryForFile(ByVal file As String) As Boolean
            Dim folder As String = IO.Path.GetDirectoryName(EnsureAbsolutePath(file))
            If folder Is Nothing Then Return False
            Return CreateDirectory(folder)
        End Function

        ''' <summary>
        ''' True when the folder is gone afterwards (also when it was never there). Recursive
        ''' deletion clears read-only flags first.
        ''' </summary>
        Public Shared Function DeleteDirectory(ByVal path As String, ByVal recursive As Boolean) As Boolean
            Try
                If Not Directory.Exists(path) Then Return True
                If recursive Then
                    For Each f As String In Directory.GetFiles(path, "*", SearchOption.AllDirectories)
                        File.SetAttributes(f, FileAttributes.Normal)
                    Next
                End If
                Directory.Delete(path, recursive)
                Return True
            Catch ex As Exception
                Handler.Log(ex, path)
                If Handler.IsCritical(ex) Then Throw
                Return False
            End Try
        End Function

        Public Shared Function SetAttribute(ByVal path As String, ByVal attribute As FileAttributes) As Boolean
            Try
                File.SetAttributes(path, File.GetAttributes(path) Or attribute)
                Return True
            Catch ex As Exception
                Handler.Log(ex, path)
                If Handler.IsCritical(ex) Then Throw
                Return False
            End Try
        End Function

        ''' <summary>
        ''' True when the flag is off afterwards; a missing file has no flags and gives True.
        ''' </summary>
        Public Shared Function ClearAttribute(ByVal path As String, ByVal attribute As FileAttributes) As Boolean
            Try
                If Not File.Exists(path) Then Return True
                File.SetAttributes(path, File.GetAttributes(path) And Not attribute)
                Return True
            Catch ex As Exception
                Handler.Log(ex, path)
                If Handler.IsCritical(ex) Then Throw
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Creates (or updates the time of) the file named by path with the given extension,
        ''' e.g. TouchFile("out\decl", ".tch") makes "out\decl.tch". True when that worked.
        ''' </summary>
        Public Shared Function TouchFile(ByVal path As String, ByVal extension As String) As Boolean
            Try
                Dim name As String = IO.Path.ChangeExtension(path, extension)
                Using s As New FileStream(name, FileMode.OpenOrCreate, FileAccess.Write)
                End Using
                File.SetLastWriteTime(name, DateTime.Now)
                Return True
            Catch ex As Exception
                Handler.Log(ex, path)
                If Handler.IsCritical(ex) Then Throw
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A new name in the temporary folder with the extension ("xml" or ".xml"); the file
        ''' does not exist yet.
        ''' </summary>
        Public Shared Function GetTempFileName(ByVal extension As String) As String
            If extension Is Nothing Then extension = String.Empty
            If extension.Length > 0 AndAlso Not extension.StartsWith(".") Then extension = "." & extension
            Dim name As String
            Do
                name = IO.Path.Combine(IO.Path.GetTempPath(), "idep" & Guid.NewGuid().ToString("N").Substring(0, 12) & extension)
            Loop While File.Exists(name)
            Return name
        End Function

        ''' <summary>
        ''' The type told by the extension, e.g. Excel for "a.xlsx", Text for "a.csv"; Any when
        ''' the extension tells nothing.
        ''' </summary>
        Public Shared Function FileTypeOfFile(ByVal path As String) As FileType
            If path Is Nothing Then Return FileType.Any
            Dim ext As String = IO.Path.GetExtension(path).ToLower(CultureInfo.InvariantCulture)
            For Each t As FileType In New FileType() {FileType.Excel, FileType.Access, FileType.dBase, FileType.Text, FileType.Html, FileType.Xml, FileType.Zip, FileType.Image, FileType.Backup}
                If Array.IndexOf(CType(_extensions(t), String()), ext) >= 0 Then Return t
            Next
            Return FileType.Any
        End Function

        ''' <summary>
        ''' Keeps an extension that fits the type, otherwise puts the type's first one, so
        ''' ("a.csv", Text) stays and ("a", Excel) becomes "a.xls". Types without extensions
        ''' (Any, Unknown) leave the name alone.
        ''' </summary>
        Public Shared Function ChangeExtension(ByVal path As String, ByVal type As FileType) As String
            If path Is Nothing Then Return Nothing
            Dim list As String() = CType(_extensions(type), String())
            If list Is Nothing Then Return path
            Dim ext As String = IO.Path.GetExtension(path).ToLower(CultureInfo.InvariantCulture)
            If Array.IndexOf(list, ext) >= 0 Then Return path
            Return IO.Path.ChangeExtension(path, list(0))
        End Function

        ''' <summary>
        ''' True for an existing file with no NUL byte in its first 4 KB (a UTF-16 file, which
        ''' starts with a byte order mark, counts as text too).
        ''' </summary>
        Public Shared Function CouldBeTextFile(ByVal path As String) As Boolean
            Try
                If Not File.Exists(path) Then Return False
                Dim buffer(4095) As Byte
                Dim count As Integer
                Using s As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    count = s.Read(buffer, 0, buffer.Length)
                End Using
                If count >= 2 AndAlso ((buffer(0) = &HFF AndAlso buffer(1) = &HFE) OrElse (buffer(0) = &HFE AndAlso buffer(1) = &HFF)) Then Return True
                Return Array.IndexOf(buffer, CByte(0), 0, count) < 0
            Catch ex As Exception
                Handler.Log(ex, path)
                If Handler.IsCritical(ex) Then Throw
                Return False
            End Try
        End Function

        ''' <summary>
        ''' True when the derived file exists and is not older than the file it was made from.
        ''' </summary>
        Public Shared Function FileIsDerivedFrom(ByVal source As String, ByVal derived As String) As Boolean
            If Not File.Exists(source) OrElse Not File.Exists(derived) Then Return False
            Return File.GetLastWriteTime(derived) >= File.GetLastWriteTime(source)
        End Function

    End Class

End Namespace
