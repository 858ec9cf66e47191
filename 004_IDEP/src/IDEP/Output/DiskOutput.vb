' Delivers a finished file either by copying it into a configured local folder or by splitting it
' across one or more floppy disks. In diskette mode, Output works out how many disks are needed.
' For each disk, DetectDrive finds an empty drive, offering to format it through FormatFloppy.
' WriteLabel then writes a LABEL file, and WriteDiskette copies that disk's slice of the file.
' WriteLabel reads the shared fields _directory, _diskNumber and _numberOfDisks, so Output must
' set them before each call. The drive found for the first disk stays in _directory and is reused
' for later disks.
Namespace IDEP.Output
    Public Class DiskOutput
        Implements IOutputTarget

#Region "Fields"

        ''' <summary>
        ''' Chosen at construction; True sends Output down the floppy path and leaves _directory
        ''' unset until a drive is detected.
        ''' </summary>
        Private _diskette As Boolean
        Private _label As String
        Private _fileStem As String
        ''' <summary>
        ''' Destination folder. In diskette mode it becomes the drive root returned by DetectDrive,
        ''' such as "A:\", and WriteLabel relies on that trailing separator when it builds its file
        ''' name.
        ''' </summary>
        Private _directory As String
        Private _targetFile As String
        ''' <summary>
        ''' Year-month folder name, set only for dated non-diskette output; FileName prefixes it to
        ''' the file stem.
        ''' </summary>
        Private _subDir As String
        Private _diskNumber As Integer
        Private _numberOfDisks As Integer
        ''' <summary>
        ''' Bytes per disk, equal to the 25 blocks of 57200 bytes that WriteDiskette copies for each
        ''' disk.
        ''' </summary>
        Private Const DISKETTE_SIZE As Long = 1430000
        Private Const PROGRESS_BAR_MAX As Integer = 10000
        Private _aborted As Boolean
        Private Const SHFD_CAPACITY_DEFAULT As Integer = 0
        Private Const SHFD_FORMAT_QUICK As Integer = 0

#End Region

#Region "Constructors"

        Public Sub New(ByVal diskette As Boolean)
            _diskette = diskette
            ' Need disk output path for non-diskette output only
            If Not _diskette Then
                ' Only the local setting decides the copy folder; it is made absolute once, here.
                _directory = FileSystem.Utility.EnsureAbsolutePath(Context.OverallContext.LocalSetting("TelecomOutputPath"))
            End If
        End Sub

        Public Sub New(ByVal diskette As Boolean, _
                ByVal datedDirectory As Boolean)
            Me.New(diskette)
            If datedDirectory AndAlso Not _diskette Then
                ' Taken from the clock once, at construction, with invariant culture so the digits
                ' do not depend on the user's locale.
                _subDir = Date.Now.ToString("yyyyMM", Globalization.CultureInfo.InvariantCulture)
                _directory = IO.Path.Combine(_directory, _subDir)
            End If
        End Sub

#End Region

#Region "IOutputTarget Members"

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        End Sub
        Public Sub Dispose() Implements IOutputTarget.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Public Function Output( _
                ByVal fileName As String) As Boolean _
                Implements IOutputTarget.Output
            ' A missing source returns False before any progress bar or drive prompt is shown.
            If Not IO.File.Exists(fileName) Then
                Return False
            End If
            Try

                _fileStem = IO.Path.GetFileName(fileName)
                If _diskette Then
                    Main.ProgressBar.Configure(1, PROGRESS_BAR_MAX, 1, Localisation.ResourceManager.GetCaption("DisketteTransfer"))
                    ' Calculate number of disks necessary
                    Dim oFI As New IO.FileInfo(fileName)
                    ' Rounds to the nearest whole disk. For example, 2,000,000 bytes gives 1.399 +
                    ' 0.5 = 1.899, so 2 disks; 1,000,000 bytes gives 0.699 + 0.5, so 1 disk.
                    _numberOfDisks = CInt(oFI.Length / DISKETTE_SIZE + 0.5)
                    ' A zero-length file gives 0 + 0.5, which CInt rounds to 0, so at least one
                    ' disk is forced.
                    If _numberOfDisks = 0 Then _numberOfDisks = 1

                    ' Loop here until confirmation for floppy disk to continue processing
                    ' or abort

                    Dim repeatWrite As Boolean = True
                    ' The loop only ends when the last disk is written. A failed write that the
                    ' user chooses to retry leaves repeatWrite True, and the whole set starts
                    ' again from disk 1.
                    While repeatWrite
                        For _diskNumber = 1 To _numberOfDisks
                            ' On the first disk _directory is Nothing, so the user picks A: or B:.
                            ' Later disks pass the same drive back in and only wait for an empty
                            ' disk.
                            _directory = DetectDrive(_directory)
                            If (_directory Is Nothing) Then
                                _aborted = True
                                Return False
                            End If
                            _targetFile = IO.Path.Combine(_directory, _fileStem)
                            ' Deleting first matters because WriteDiskette opens the target in
                            ' append mode.
                            FileSystem.Utility.DeleteFile(_targetFile)

                            If Not WriteLabel() Then
                                ' Seems not possible for write access to this drive
                                If Not Localisation.Message.Confirm("CannotWriteDisk", _directory) Then
                                    Return False
                                End If
                                Exit For
                            End If
                            If Not WriteDiskette(fileName, _diskNumber) Then
                                ' Seems not possible for write access to this drive
                                If Not Localisation.Message.Confirm("CannotWriteDisk", _directory) Then
                                    Return False
                                End If
                                Exit For
                            End If
                            ' Asks for the next disk between disks only. The last disk, or a
                            ' single-disk run, clears repeatWrite so the outer loop ends.
                            If _numberOfDisks > 1 And _diskNumber < _numberOfDisks Then
                                If Not Localisation.Message.Confirm("NextDisk") Then
                                    Return False
                                End If
                            Else
                                repeatWrite = False
                            End If
                        Next
                    End While

                    ' Write zipped version to disk if it's a single file
                    Try
                        ' A compressed copy is added only when everything fits on one disk and the
                        ' context asks for extra output. The local zip is deleted only after both
                        ' compressing and copying succeed.
                        If _numberOfDisks = 1 AndAlso Context.OverallContext.ExtraOutput Then
                            Dim zipFile As String = IO.Path.ChangeExtension(fileName, "zip")
                            If Compression.Utility.Compress(fileName, zipFile) AndAlso FileSystem.Utility.CopyFile(zipFile, _directory) Then
                                FileSystem.Utility.DeleteFile(zipFile)
                            End If
                        End If
                    Catch ex As Exception
                        ' Errors from the optional zip copy are logged but do not fail the
                        ' transfer unless they are critical.
                        EH.Handler.Ignore(ex)
                        EH.Handler.Log(ex, fileName)
                        If EH.Handler.IsCritical(ex) Then
                            Throw New EH.AppException(ex, _fileStem)
                        End If
                    End Try

                    Return True
                Else    ' Simple transfer to disk
                    ' Creates the (possibly dated) folder before copying; failure to create it
                    ' returns False.
                    If Not FileSystem.Utility.CreateDirectory(_directory) Then
                        Return False
                    End If
                    Return FileSystem.Utility.CopyFile(fileName, _directory)
                End If

            Catch ex As Exception
                EH.Handler.Report(ex, _fileStem)
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex, _fileStem)
                Else
                    Return False
                End If
            Finally
                ' Runs on every exit path, including the plain copy, so the progress bar never
                ' keeps a stale diskette value.
                If Main.ProgressBar IsNot Nothing Then
                    Main.ProgressBar.Reset()
                End If
            End Try
        End Function
        Private Function WriteLabel() As Boolean
            ' Returning True lets Output continue to the data copy as if the label had been
            ' written.
            If Context.OverallContext.MemberState = Culture.EU.MemberState.FR _
                    OrElse Context.OverallContext.MemberState = Culture.EU.MemberState.IE Then
                ' Don't create LABEL file for France and Ireland
                Return True
            End If
            Dim oSW As IO.StreamWriter = Nothing
            Try
                Dim fileName As String
                If _numberOfDisks > 1 Then
                    ' The label number follows the disk, e.g. disk 3 of a set on "A:\" gives
                    ' "A:\LABEL.003". A single-disk set always uses "A:\LABEL.000".
                    fileName = String.Format(Globalization.CultureInfo.InvariantCulture, _
                        "{0}LABEL.{1:000}", _directory, _diskNumber)
                Else
                    fileName = String.Format(Globalization.CultureInfo.InvariantCulture, _
                        "{0}LABEL.000", _directory)
                End If
                ' Overwrites any earlier label in ASCII. The single line holds the label, the disk
                ' number and the disk count, e.g. "X,2,3".
                oSW = New IO.StreamWriter(fileName, False, Text.Encoding.ASCII)
                oSW.Write(_label)
                oSW.Write(","c)
                oSW.Write(_diskNumber)
                oSW.Write(","c)
                oSW.WriteLine(_numberOfDisks)
                Return True
            Catch ex As IO.IOException
                EH.Handler.Log(ex, _fileStem)
                ' Don't throw
                Return False
            Catch ex As Exception
                EH.Handler.Report(ex, _fileStem)
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex, _fileStem)
                Else
                    Return False
                End If

            Finally
                If oSW IsNot Nothing Then
                    oSW.Close()
                    oSW = Nothing
                End If
            End Try

        End Function

        Private Function WriteDiskette( _
                ByVal fileName As String, _
                ByVal diskNumber As Integer) As Boolean
            Dim oInput As IO.Stream = Nothing
            Dim oOutput As IO.Stream = Nothing
            Try
                Dim oFI As New IO.FileInfo(fileName)
                Dim fileLength As Long = oFI.Length
                ' Start of this disk's slice. Disk 2 starts at 1 × 1,430,000 = 1,430,000 bytes.
                Dim position As Long = (diskNumber - 1) * DISKETTE_SIZE
                Dim totalWrote As Long = position
                Dim wrote As Integer = 57200    ' Must be greater than 56356
                Dim block(wrote - 1) As Byte
                Dim loopCount As Integer
                oInput = New IO.FileStream(fileName, _
                    IO.FileMode.Open, IO.FileAccess.Read)
                oInput.Seek(position, IO.SeekOrigin.Begin)
                ' Append mode adds to whatever is in the target, which Output has just deleted.
                oOutput = New IO.FileStream(_targetFile, _
                    IO.FileMode.Append, IO.FileAccess.Write)
                ' Write blocks of maximum 57200 bytes (25 blocks per disk)
                wrote = oInput.Read(block, 0, wrote)
                While wrote <> 0
                    totalWrote += wrote
                    oOutput.Write(block, 0, wrote)
                    ' Progress is measured against the whole file. The first block of disk 2 of a
                    ' 2,000,000-byte file gives 1,487,200 / 2,000,000 × 10000 = 7436.
                    Main.ProgressBar.Show(CInt(totalWrote / fileLength * PROGRESS_BAR_MAX))
                    loopCount += 1
                    ' Stops after 25 blocks even if input remains, so each disk gets at most
                    ' 1,430,000 bytes. The next disk resumes from its own computed offset.
                    If loopCount = 25 Then  ' 25 blocks of 57200 bytes = 1430000 bytes
                        Exit While
                    End If
                    wrote = oInput.Read(block, 0, block.Length)
                End While
                ' Closing here and setting to Nothing keeps the Finally block from closing the
                ' streams a second time.
                If oInput IsNot Nothing Then
                    oInput.Close()
                    oInput = Nothing
                End If
                If oOutput IsNot Nothing Then
                    oOutput.Close()
                    oOutput = Nothing
                End If
                Return True
            Catch ex As IO.IOException

                EH.Handler.Log(ex, _fileStem)
                Return False
            Catch ex As Exception
                EH.Handler.Report(ex, fileName, diskNumber)
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex, fileName, diskNumber)
                Else
                    Return False
                End If
            Finally
                If oInput IsNot Nothing Then
                    oInput.Close()
                    oInput = Nothing
                End If
                If oOutput IsNot Nothing Then
                    oOutput.Close()
                    oOutput = Nothing
                End If
            End Try
        End Function

#End Region

#Region "Implementation"

        Private Shared Function DetectDrive( _
                ByVal initialDrive As String) As String
            Try
                Dim drive As String
                If initialDrive Is Nothing Then
                    ' The user is asked to choose between A: and B: only when B: is a valid drive.
                    ' Otherwise A: is assumed.
                    If FileSystem.Utility.IsValidDrive("B:\", False) Then
                        drive = Prompting.Predefined.DriveAorB()
                        If drive Is Nothing Then
                            Return Nothing
                        End If
                    Else
                        drive = "A:\"
                    End If
                Else
                    drive = initialDrive
                End If
                Dim exists As Boolean = True
                ' Repeats the insert-disk prompt until the drive's root exists. Declining the
                ' prompt returns Nothing, which Output treats as an abort.
                While exists
                    If IO.Directory.Exists(drive) Then
                        exists = False
                    ElseIf Not Localisation.Message.Confirm("InsertFloppy", drive) Then
                        Return Nothing
                    End If
                End While
                Dim di As New IO.DirectoryInfo(drive)
                ' Any file or folder on the disk means it must be formatted. Declining or a failed
                ' format returns Nothing.
                If di.GetFiles().Length <> 0 OrElse _
                        di.GetDirectories().Length <> 0 Then
                    IO.Directory.GetFiles(Environment.CurrentDirectory, "*.*")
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
                Else
                    Return Nothing
                End If
            End Try
        End Function

        Private Shared Function FormatFloppy( _
                ByVal drive As String) As Boolean
            Try
                Dim codedDrive As Integer
                ' SHFormatDrive takes a zero-based drive index, so only A: and B: are accepted.
                ' Any other path returns False without calling the shell.
                Select Case drive
                    Case "A:\"
                        codedDrive = 0
                    Case "B:\"
                        codedDrive = 1
                    Case Else
                        Return False
                End Select
                Dim successCode As Integer
                Dim formatType As Integer
                ' Which option value is passed, and which return value counts as success, depends
                ' on whether the platform is Win32NT.
                If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                    successCode = 0
                    formatType = 1
                Else
                    successCode = 6
                    formatType = SHFD_CAPACITY_DEFAULT
                End If
                ' The main window's handle is the owner of the shell format dialog. The result is
                ' True only when the return value matches the platform's success code.
                Return SafeNativeMethods.SHFormatDrive( _
                    Main.MainWindow.Handle, codedDrive, _
                    SHFD_CAPACITY_DEFAULT, formatType) = _
                    successCode

            Catch ex As Exception
                EH.Handler.Report(ex)
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex)
                Else
                    Return False
                End If
            End Try
        End Function

#End Region

#Region "Properties"

        Public Property Label() As String
            Get
                Return _label
            End Get
            Set(ByVal value As String)
                _label = value
            End Set
        End Property

        ''' <summary>
        ''' For copy output this is the configured folder. For diskette output it is the drive used,
        ''' and it stays Nothing before the first successful detection.
        ''' </summary>
        Public ReadOnly Property Info() As String Implements IOutputTarget.Info
            Get
                Return _directory
            End Get
        End Property

        Public ReadOnly Property FileName() As String Implements IOutputTarget.FileName
            Get
                ' Relative name of the written file, e.g. "name.xml" or, for dated output, the
                ' year-month folder combined with it.
                If String.IsNullOrEmpty(_subDir) Then Return _fileStem
                Return IO.Path.Combine(_subDir, _fileStem)
            End Get
        End Property

        Public ReadOnly Property Aborted() As Boolean
            Get
                ' Set only when drive detection or the insert and format prompts are cancelled.
                ' Other False results from Output leave it False.
                Return _aborted
            End Get
        End Property

        ''' <summary>
        ''' Declares the shell32 SHFormatDrive entry point. The private constructor stops instances
        ''' from being created.
        ''' </summary>
        Private NotInheritable Class SafeNativeMethods
            <Runtime.InteropServices.DllImport("shell32.dll", _
                EntryPoint:="SHFormatDrive", ExactSpelling:=True)> _
            Public Shared Function _
                    SHFormatDrive( _
                    ByVal hwnd As IntPtr, _
                    ByVal drive As Integer, _
                    ByVal id As Integer, _
                    ByVal options As Integer _
                    ) As Integer
            End Function
            Private Sub New()
            End Sub
        End Class

#End Region

    End Class
End Namespace
