' Delivers a finished output file in one of two ways: it copies the file into a configured output
' folder, optionally into a year-month subfolder, or it splits the file across one or more floppy
' diskettes. In diskette mode Output drives the whole run. It works out the disk count, then for
' each disk calls DetectDrive to get an empty drive root, offering FormatFloppy when the disk is
' not empty, followed by WriteLabel and WriteDiskette. These methods share the current disk
' number, the disk count, the target path and the drive root through instance fields. A failed
' write that the user chooses to retry restarts from disk one on the same drive, and afterwards
' Info, FileName and Aborted report where the file went and whether drive selection was cancelled.
Imports System.Globalization
Imports System.Text
Imports System.IO
Imports EH
Imports Localisation

Namespace IDEP.Output
Public Class DiskOutput
    Implements IOutputTarget
    ''' <summary>
    ''' True selects floppy output; it is fixed at construction and decides which branch Output
    ''' takes.
    ''' </summary>
    Private _diskette As Boolean
    ''' <summary>
    ''' Text written at the start of each LABEL file; callers set it before calling Output.
    ''' </summary>
    Private _label As String
    Private _fileStem As String
    ''' <summary>
    ''' Destination folder in folder mode. In diskette mode it stays Nothing until DetectDrive
    ''' returns a drive root, which is then reused for every later disk and retry.
    ''' </summary>
    Private _directory As String
    Private _targetFile As String
    Private _subDir As String
    ''' <summary>
    ''' The current disk, counted from 1, shared by the loop in Output and by WriteLabel.
    ''' </summary>
    Private _diskNumber As Integer
    Private _numberOfDisks As Integer
    ''' <summary>
    ''' Equals 25 blocks of 57200 bytes, so WriteDiskette's 25-block limit fills exactly one disk's
    ''' share.
    ''' </summary>
    Private Const DISKETTE_SIZE As Long = 1430000 'bytes
    Private Const PROGRESS_BAR_MAX As Integer = 10000
    ''' <summary>
    ''' Set only when drive selection returns Nothing; reported through Aborted.
    ''' </summary>
    Private _aborted As Boolean
    Private Const SHFD_CAPACITY_DEFAULT As Integer = 0
    Private Const SHFD_FORMAT_QUICK As Integer = 0

    ''' <summary>
    ''' In folder mode the destination comes from the TelecomOutputPath local setting, made
    ''' absolute; diskette mode leaves _directory empty for DetectDrive to fill.
    ''' </summary>
    Public Sub New(ByVal diskette As Boolean)
        _diskette = diskette
        If Not _diskette Then
            _directory = FileSystem.Utility.EnsureAbsolutePath(Context.OverallContext.LocalSetting("TelecomOutputPath"))
        End If
    End Sub

    ''' <summary>
    ''' Chains to the one-argument constructor first, so _directory is already set before the
    ''' year-month subfolder is appended; the flag is ignored in diskette mode.
    ''' </summary>
    Public Sub New(ByVal diskette As Boolean, ByVal datedDirectory As Boolean)
        Me.New(diskette)
        If datedDirectory AndAlso Not _diskette Then
            _subDir = System.DateTime.Now.ToString("yyyyMM", CultureInfo.InvariantCulture)
            _directory = Path.Combine(_directory, _subDir)
        End If
    End Sub

    ''' <summary>
    ''' Nothing to release; kept so derived classes can take part in the standard dispose pattern.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


#Region "Public members"
    ''' <summary>
    ''' Returns False before the Try, without touching the progress bar, when the source is missing.
    ''' Folder mode creates the directory and copies the file; diskette mode runs the disk loop
    ''' below.
    ''' </summary>
    Public Function Output(ByVal fileName As String) As Boolean Implements IOutputTarget.Output
        If Not File.Exists(fileName) Then
            Return False
        End If
        Try
            _fileStem = Path.GetFileName(fileName)
            If _diskette Then
                Main.ProgressBar.Configure(1, PROGRESS_BAR_MAX, 1, Localisation.ResourceManager.GetCaption("DisketteTransfer"))
                Dim sourceInfo As New FileInfo(fileName)
                ' Rounds the size ratio to the nearest whole disk count. For example, 2,000,000
                ' bytes gives 1.399 + 0.5 = 1.899, so 2 disks, while 500,000 bytes gives 0.85, so
                ' 1 disk.
                _numberOfDisks = CInt(sourceInfo.Length / DISKETTE_SIZE + 0.5)
                ' An empty file gives CInt(0.5), which rounds to 0 under banker's rounding, so a
                ' minimum of one disk is forced.
                If _numberOfDisks = 0 Then
                    _numberOfDisks = 1
                End If
                Dim done As Boolean = False
                ' The outer loop repeats only when a failed write is retried: Exit For leaves done
                ' False, and the For starts again at disk 1.
                While Not done
                    For _diskNumber = 1 To _numberOfDisks
                        ' Passing the current value means only the first pass asks for a drive;
                        ' later disks reuse it but are still checked for presence and emptiness.
                        _directory = DetectDrive(_directory)
                        If _directory Is Nothing Then
                            _aborted = True
                            Return False
                        End If
                        _targetFile = Path.Combine(_directory, _fileStem)
                        ' Removing any old copy matters because WriteDiskette opens the target in
                        ' append mode.
                        FileSystem.Utility.DeleteFile(_targetFile)
                        If Not WriteLabel() Then
                            If Localisation.Message.Confirm("CannotWriteDisk", _directory) Then
                                Exit For
                            Else
                                Return False
                            End If
                        End If
                        If Not WriteDiskette(fileName, _diskNumber) Then
                            If Localisation.Message.Confirm("CannotWriteDisk", _directory) Then
                                Exit For
                            Else
                                Return False
                            End If
                        End If
                        ' Intermediate disks skip done = True through Continue For, so done is set
                        ' only after the last disk is written. Declining the next-disk prompt
                        ' returns False without setting Aborted.
                        If _numberOfDisks > 1 And _diskNumber < _numberOfDisks Then
                            If Localisation.Message.Confirm("NextDisk") Then
                                Continue For
                            Else
                                Return False
                            End If
                        End If
                        done = True
                    Next _diskNumber
                End While
                Try
                    ' For a single disk with extra output enabled, a zip of the source is also
                    ' placed on the disk. The local zip is deleted only if both compression and
                    ' copy succeed, and failures here are logged but still return True unless
                    ' critical.
                    If _numberOfDisks = 1 AndAlso Context.OverallContext.ExtraOutput Then
                        Dim zipName As String = Path.ChangeExtension(fileName, "zip")
                        If Compression.Utility.Compress(fileName, zipName) AndAlso _
                                FileSystem.Utility.CopyFile(zipName, _directory) Then
                            FileSystem.Utility.DeleteFile(zipName)
                        End If
                    End If
                Catch ex As Exception
                    EH.Handler.Ignore(ex)
                    EH.Handler.Log(ex, fileName)
                    If EH.Handler.IsCritical(ex) Then
                        Throw New EH.AppException(ex, _fileStem)
                    End If
                End Try
                Return True
            Else
                If Not FileSystem.Utility.CreateDirectory(_directory) Then
                    Return False
                End If
                Return FileSystem.Utility.CopyFile(fileName, _directory)
            End If
        Catch ex As Exception
            EH.Handler.Report(ex, _fileStem)
            If EH.Handler.IsCritical(ex) Then
                Throw New EH.AppException(ex, _fileStem)
            End If
            Return False
        Finally
            ' Runs on every exit from the Try, including early returns, so the bar is cleared
            ' after partial transfers too.
            If Not Main.ProgressBar Is Nothing Then
                Main.ProgressBar.Reset()
            End If
        End Try
    End Function


    Public Property Label() As String
        Get
            Return _label
        End Get
        Set(ByVal Value As String)
            _label = Value
        End Set
    End Property


    Public ReadOnly Property Info() As String Implements IOutputTarget.Info
        Get
            Return _directory
        End Get
    End Property


    ''' <summary>
    ''' Relative path of the written file: the subfolder plus the file name in dated mode, otherwise
    ''' the bare name; Nothing before Output has run.
    ''' </summary>
    Public ReadOnly Property FileName() As String Implements IOutputTarget.FileName
        Get
            If String.IsNullOrEmpty(_subDir) Then
                Return _fileStem
            Else
                Return Path.Combine(_subDir, _fileStem)
            End If
        End Get
    End Property


    Public ReadOnly Property Aborted() As Boolean Implements IOutputTarget.Aborted
        Get
            Return _aborted
        End Get
    End Property
#End Region ' Public members

#Region "New private members"
    ''' <summary>
    ''' Writes "label,disk,count" in ASCII to a LABEL file in the drive root; for example, disk 2 of
    ''' 3 on A:\ gives A:\LABEL.002 holding the label followed by ",2,3". IO errors are logged and
    ''' return False, so Output can offer a retry.
    ''' </summary>
    Private Function WriteLabel() As Boolean
        ' no LABEL file in France and Ireland
        If Context.OverallContext.MemberState = Culture.EU.MemberState.FR OrElse Context.OverallContext.MemberState = Culture.EU.MemberState.IE Then
            Return True
        End If

        Dim writer As StreamWriter = Nothing
        Try
            Dim labelName As String
            If _numberOfDisks > 1 Then
                ' Plain concatenation depends on _directory ending with a separator, as a drive
                ' root such as A:\ does.
                labelName = String.Format(CultureInfo.InvariantCulture, "{0}LABEL.{1:000}", _directory, _diskNumber)
            Else
                labelName = String.Format(CultureInfo.InvariantCulture, "{0}LABEL.000", _directory)
            End If
            writer = New StreamWriter(labelName, False, Encoding.ASCII)
            writer.Write(_label)
            writer.Write(","c)
            writer.Write(_diskNumber)
            writer.Write(","c)
            writer.WriteLine(_numberOfDisks)

            Return True
        Catch ex As IOException
            EH.Handler.Log(ex, _fileStem)
            Return False
        Catch ex As Exception
            EH.Handler.Report(ex, _fileStem)
            If EH.Handler.IsCritical(ex) Then
                Throw New EH.AppException(ex, _fileStem)
            End If
            Return False
        Finally
            If Not writer Is Nothing Then
                writer.Close()
                writer = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Copies this disk's slice of the source, starting at (diskNumber - 1) × DISKETTE_SIZE, onto
    ''' the target file, and returns False on IO errors so Output can offer a retry.
    ''' </summary>
    Private Function WriteDiskette(ByVal sourceFile As String, ByVal diskNumber As Integer) As Boolean
        Dim source As Stream = Nothing
        Dim target As Stream = Nothing
        Try
            Dim sourceInfo As New FileInfo(sourceFile)
            Dim totalToCopy As Long = sourceInfo.Length
            ' For example, disk 2 of a 2,000,000-byte file seeks to 1,430,000 and copies the
            ' remaining 570,000 bytes as nine full blocks and one block of 55,200.
            Dim soFar As Long = (diskNumber - 1) * DISKETTE_SIZE
            Dim copiedSoFar As Long = soFar
            Dim blockSize As Integer = 57200
            Dim buffer(0 To blockSize - 1) As Byte
            source = New FileStream(sourceFile, FileMode.Open, FileAccess.Read)
            source.Seek(soFar, SeekOrigin.Begin)
            target = New FileStream(_targetFile, FileMode.Append, FileAccess.Write)
            Dim bytesRead As Integer
            Dim n As Integer = 0
            bytesRead = source.Read(buffer, 0, blockSize)
            While bytesRead <> 0
                copiedSoFar += bytesRead
                target.Write(buffer, 0, bytesRead)
                ' Progress is measured against the whole file, including earlier disks, so it
                ' keeps rising across disks and reaches PROGRESS_BAR_MAX with the final block.
                Main.ProgressBar.Show(CInt(copiedSoFar / totalToCopy * PROGRESS_BAR_MAX))
                n += 1
                ' Stops after 25 blocks, which is DISKETTE_SIZE bytes, leaving the rest for the
                ' next disk.
                If n = 25 Then
                    Exit While
                End If
                bytesRead = source.Read(buffer, 0, blockSize)
            End While
            If Not (source Is Nothing) Then
                source.Close()
                source = Nothing
            End If
            If Not (target Is Nothing) Then
                target.Close()
                target = Nothing
            End If
            Return True
        Catch ex As IOException
            EH.Handler.Log(ex, _fileStem)
            Return False
        Catch ex As Exception
            EH.Handler.Report(ex, sourceFile, diskNumber)
            If EH.Handler.IsCritical(ex) Then
                Throw New EH.AppException(ex, sourceFile, diskNumber)
            End If
            Return False
        Finally
            If Not source Is Nothing Then
                source.Close()
                source = Nothing
            End If
            If Not target Is Nothing Then
                target.Close()
                target = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns a usable, empty drive root, or Nothing when the user cancels or an error is handled.
    ''' With no drive chosen yet, a valid B:\ triggers a prompt to choose A or B; otherwise A:\ is
    ''' used.
    ''' </summary>
    Private Shared Function DetectDrive(ByVal initialDrive As String) As String
        Try
            Dim drive As String
            If initialDrive Is Nothing Then
                If FileSystem.Utility.IsValidDrive("B:\", False) Then
                    drive = Prompting.Predefined.DriveAorB()
                Else
                    drive = FileSystem.Utility.DriveRoot("A:\")
                End If
                If drive Is Nothing Then
                    Return Nothing
                End If
            Else
                drive = initialDrive
            End If
            Dim done As Boolean = False
            ' Keeps asking the user to insert a floppy until the drive root exists; declining
            ' returns Nothing.
            While Not done
                If Directory.Exists(drive) Then
                    done = True
                Else
                    If Localisation.Message.Confirm("InsertFloppy", drive) Then
                        ' try again
                    Else
                        Return Nothing
                    End If
                End If
            End While

            Dim data As New DirectoryInfo(drive)
            ' A disk holding any file or folder must be formatted before use; declining or a
            ' failed format gives Nothing.
            If data.GetFiles.Length <> 0 OrElse _
               data.GetDirectories.Length <> 0 Then
                ' there's something there
                Directory.GetFiles(Environment.CurrentDirectory, "*.*")
                If Localisation.Message.Confirm("FormatFloppy", drive) Then
                    If Not FormatFloppy(drive) Then
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            End If
            Return drive
        Catch ex As Exception
            EH.Handler.Report(ex)
            If EH.Handler.IsCritical(ex) Then
                Throw New EH.AppException(ex)
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only A:\ and B:\ map to shell drive indexes 0 and 1; any other root returns False without
    ''' formatting.
    ''' </summary>
    Private Shared Function FormatFloppy(ByVal drive As String) As Boolean
        Try
            Dim driveNr As Integer
            Select Case drive
                Case "A:\"
                    driveNr = 0
                Case "B:\"
                    driveNr = 1
                Case Else
                    Return False
            End Select

            Dim errorCode As Integer
            Dim options As Integer
            ' Both the options value and the return code counted as success differ between
            ' NT-based platforms and others; the result is True only when SHFormatDrive returns
            ' the expected code.
            If System.Environment.OSVersion.Platform = PlatformID.Win32NT Then ' NT or above
                errorCode = 0
                options = 1
            Else
                errorCode = 6
                options = 0
            End If

            Return (SafeNativeMethods.SHFormatDrive(Main.MainWindow.Handle, _
                                driveNr, _
                                SHFD_CAPACITY_DEFAULT, _
                                options) = errorCode)

        Catch ex As Exception
            EH.Handler.Report(ex)
            If EH.Handler.IsCritical(ex) Then
                Throw New EH.AppException(ex)
            End If
            Return False
        End Try
    End Function

#End Region ' New private members

    ''' <summary>
    ''' Platform invoke declaration for the shell32 format call; the private constructor stops
    ''' instances from being created.
    ''' </summary>
    Private NotInheritable Class SafeNativeMethods
        <System.Runtime.InteropServices.DllImport("shell32.dll", EntryPoint:="SHFormatDrive", ExactSpelling:=True)> _
        Public Shared Function SHFormatDrive( _
            ByVal hwnd As IntPtr, _
            ByVal drive As Integer, _
            ByVal id As Integer, _
            ByVal options As Integer) As Integer
        End Function

        Private Sub New()
        End Sub
    End Class


End Class
End Namespace
