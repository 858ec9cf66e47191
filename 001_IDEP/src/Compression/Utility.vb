Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip

Namespace Compression
    Public NotInheritable Class Utility
        Private Const BLOCKSIZE As Integer = 100000

        Private Sub New()
        End Sub
        Private Shared _progress As ShowProgress
        Public Shared Property ShowProgress() As ShowProgress
            Get
                Return _progress
            End Get
            Set(ByVal value As ShowProgress)
                _progress = value
            End Set
        End Property

        Public Shared Function Compress(ByVal fromFile As String, ByVal toFile As String) As Boolean
            Return Compress(New ArrayList() From {fromFile}, toFile)
        End Function
        Public Shared Function Compress(ByVal fromFile As String, ByVal toFile As String, ByVal withPathInfo As Boolean) As Boolean
            Return Compress(New ArrayList() From {fromFile}, toFile, withPathInfo)
        End Function
        Public Shared Function Compress(ByVal fromFiles As ArrayList, ByVal toFile As String) As Boolean
            Return Compress(fromFiles, toFile, True)
        End Function
        Public Shared Function Compress(ByVal fromFiles As ArrayList, ByVal toFile As String, ByVal withPathInfo As Boolean) As Boolean
            Return Compress(fromFiles, toFile, withPathInfo, Nothing)
        End Function

        Private Shared Sub FixSharpZipCulture()
            Try
                ZipStrings.CodePage = 850
            Catch ex As Exception
                If EH.Handler.IsCritical(ex) Then Throw
                EH.Handler.Log(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Compresses a list of files into a zip file.
        ''' </summary>
        ''' <param name="fromFiles">The list of files to compress.</param>
        ''' <param name="toFile">The rooted name of the zip file to create, in a 
        ''' directory that exists.</param>
        ''' <param name="withPathInfo">If true, file paths can have deep structure, 
        ''' such as, 'bpool/Clients/Dependencies/dependencies.xml' or 'alias.xml'.
        ''' If false, all files are compressed into a flat list in the root of the archive.</param>
        ''' <param name="trimPath">If not empty, this leading path is removed from the zip entry names.</param>
        ''' <returns>FALSE if any failure; TRUE if completes cleanly.
        ''' Error caught and logged.</returns>
        ''' <remarks>Any existing file in the target location is overwritten - danger Robinson.</remarks>
        Public Shared Function Compress(ByVal fromFiles As ArrayList, ByVal toFile As String, ByVal withPathInfo As Boolean, ByVal trimPath As String) As Boolean
            Dim interruptedFile As Boolean = False
            Dim zipStream As ZipOutputStream = Nothing
            Dim streamReader As FileStream = Nothing
            Dim possibleProblemFile As String = Nothing
            Dim completedCleanly As Boolean = True

            If fromFiles Is Nothing OrElse fromFiles.Count = 0 Then Return False
            FixSharpZipCulture()

            Try
                Dim sizeBytes As Long = 0
                For Each fromFile As String In fromFiles
                    Dim finfo As New FileInfo(fromFile)
                    sizeBytes += finfo.Length
                Next

                zipStream = New ZipOutputStream(File.Create(toFile))
                zipStream.Password = Nothing
                zipStream.SetLevel(7)

                Dim soFarBytes As Long = 0
                For Each fromFile As String In fromFiles
                    Dim fromFileBase As String = Path.GetFileName(fromFile)
                    streamReader = New FileStream(fromFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    possibleProblemFile = fromFile.Replace(Path.GetDirectoryName(toFile), "")
                    If possibleProblemFile.StartsWith("\") Then
                        possibleProblemFile = possibleProblemFile.Substring(1, possibleProblemFile.Length - 1)
                    End If
                    ' Create an entry and set attributes.
                    Dim zipEntry As ZipEntry
                    If withPathInfo Then
                        If (Not String.IsNullOrEmpty(trimPath) AndAlso possibleProblemFile.StartsWith(trimPath, StringComparison.OrdinalIgnoreCase)) Then
                            possibleProblemFile = possibleProblemFile.Substring(trimPath.Length)
                        End If
                        zipEntry = New ZipEntry(ZipEntry.CleanName(possibleProblemFile))
                    Else
                        zipEntry = New ZipEntry(ZipEntry.CleanName(fromFileBase))
                    End If
                    zipEntry.Size = streamReader.Length
                    zipEntry.DateTime = DateTime.Now
                    ' Write the compressed zip file.
                    zipStream.PutNextEntry(zipEntry)
                    Dim data(BLOCKSIZE) As Byte
                    Dim byteCount As Integer = 0
                    Dim thisBatch As Integer = 0
                    Do While byteCount < streamReader.Length
                        thisBatch = streamReader.Read(data, 0, data.Length)
                        zipStream.Write(data, 0, thisBatch)
                        byteCount += thisBatch
                        soFarBytes += thisBatch
                        If _progress IsNot Nothing AndAlso _progress.Invoke(CInt(soFarBytes / sizeBytes * 100), fromFileBase) Then
                            completedCleanly = False
                            interruptedFile = True
                            Exit Do
                        End If
                    Loop
                    zipStream.CloseEntry()
                    streamReader.Close()
                    streamReader = Nothing
                    If Not completedCleanly Then Exit For
                Next
                zipStream.Finish()
                zipStream.Close()
                Return completedCleanly
            Catch ex As Exception
                If interruptedFile Then
                    EH.Handler.Log(ex, possibleProblemFile, toFile)
                Else
                    EH.Handler.Report(ex, possibleProblemFile, toFile)
                End If
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, possibleProblemFile, toFile)
                Return False
            Finally
                If zipStream IsNot Nothing Then
                    Try
                        zipStream.Close()
                    Catch ex As Exception
                        If EH.Handler.IsCritical(ex) Then Throw
                        EH.Handler.Log(ex)
                    End Try
                    zipStream = Nothing
                End If
                If streamReader IsNot Nothing Then
                    streamReader.Close()
                    streamReader = Nothing
                End If
            End Try
        End Function
        Public Shared Function Compress(ByVal fileName As String) As Boolean
            Dim tempFile As String = FileSystem.Utility.GetTempFileName("zip")
            If tempFile Is Nothing Then Return False
            If Not Compress(fileName, tempFile) Then Return False
            If Not FileSystem.Utility.DeleteFile(fileName) Then Return False
            Return FileSystem.Utility.Rename(tempFile, fileName)
        End Function

        Public Shared Function Inflate(ByVal zipFile As String, ByVal destination As String) As Boolean
            Return Inflate(zipFile, Nothing, destination, True)
        End Function
        Private Shared Function IsInsideDirectory(ByVal candidate As String, ByVal baseDirectory As String) As Boolean
            Dim basePath As String = Path.GetFullPath(baseDirectory)
            If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                basePath &= Path.DirectorySeparatorChar
            End If
            Return Path.GetFullPath(candidate).StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        End Function
        Public Shared Function Inflate(ByVal zipFile As String, ByVal destination As String, ByVal overwrite As Boolean) As Boolean
            Return Inflate(zipFile, Nothing, destination, overwrite)
        End Function
        ''' <summary>
        ''' Inflates a zip file into the destination file or directory according to the plan.
        ''' </summary>
        ''' <param name="zipFile">A zip file that exists.</param>
        ''' <param name="source">Maybe null, more typically a source file that ends a path 
        ''' inside the zip file to be extracted into the target directory.</param>
        ''' <param name="destination">Single file or directory. Existence unverified at this point.</param>
        ''' <param name="overwrite">Always FALSE for runtime safety. If TRUE, may overwrite
        ''' pre-existing files - DANGER ROBINSON!</param>
        ''' <returns>TRUE unless there was an exception or the target file could not be opened
        ''' or created.</returns>
        ''' <remarks>During development, 'overwrite' was TRUE. This was fine since the 
        ''' deployment instructions were carefully designed. However, we abuse the overwrite
        ''' flag in other situations. We do not want it to delete files when, say, the 
        ''' handbook or other support directories are being restored. Therefore, let clients
        ''' call the function at a higher level and deal with the file that will
        ''' be replaced.</remarks>
        Public Shared Function Inflate(ByVal zipFile As String, ByVal source As String, ByVal destination As String, ByVal overwrite As Boolean) As Boolean
            Dim completedCleanly As Boolean
            Dim targetFileStream As FileStream = Nothing
            Dim sourceZipStream As ZipInputStream = Nothing
            Dim zipEntry As ZipEntry
            Dim targetFile As String = Nothing
            Dim currentUICulture As Globalization.CultureInfo = Nothing
            Dim interruptedFile As Boolean

            Try
                FixSharpZipCulture()
                Dim sizeBytes As Long

                sourceZipStream = New ZipInputStream(File.OpenRead(zipFile))
                Dim destinationIsDirectory As Boolean = Directory.Exists(destination)
                Dim zipItselfInfo As New FileInfo(zipFile)
                sizeBytes = zipItselfInfo.Length

                zipEntry = sourceZipStream.GetNextEntry
                If source IsNot Nothing Then
                    source = source.ToUpper(Globalization.CultureInfo.InvariantCulture)
                End If

                While zipEntry IsNot Nothing
                    If source Is Nothing OrElse (zipEntry.Name.ToUpper(Globalization.CultureInfo.InvariantCulture)).EndsWith(source) Then
                        If destinationIsDirectory Then
                            targetFile = Path.Combine(destination, zipEntry.Name)
                            If Not IsInsideDirectory(targetFile, destination) Then
                                zipEntry = sourceZipStream.GetNextEntry
                                Continue While
                            End If
                        Else
                            targetFile = destination
                        End If
                        'non-null source means we are inflating a single file from what might be
                        'a zip with a directory structure - .../BPool/Sql/BPool/Abc.sql, for
                        'example, in which case the ZipEntry size property will have the uncompressed
                        'size too small to accurately calculate the bytes processed so far.
                        If source IsNot Nothing Then
                            sizeBytes = zipEntry.CompressedSize
                        End If
                        Dim inflationFactor As Double = zipEntry.CompressedSize / (zipEntry.Size + 1)
                        If File.Exists(targetFile) Then
                            If overwrite Then
                                If Not FileSystem.Utility.DeleteFile(targetFile) Then
                                    Return False
                                End If
                            Else
                                Return False
                            End If
                        End If
                        Dim targetFileBase As String = Path.GetFileName(targetFile)
                        Directory.CreateDirectory(Path.GetDirectoryName(targetFile))
                        targetFileStream = New FileStream(targetFile, FileMode.CreateNew, FileAccess.Write)
                        ' Write each block of uncompressed data to the target file stream.
                        Dim bytesRead As Integer
                        Dim count As Long
                        Dim data(BLOCKSIZE) As Byte
                        bytesRead = sourceZipStream.Read(data, 0, data.Length)
                        While bytesRead > 0
                            targetFileStream.Write(data, 0, bytesRead)
                            If _progress IsNot Nothing Then
                                ' compressedStream.Position does not monitor progress properly.
                                count += CLng(bytesRead * inflationFactor)
                                If _progress.Invoke(CInt(count / sizeBytes * 100), targetFileBase) Then
                                    completedCleanly = False
                                    interruptedFile = True
                                    Return completedCleanly
                                End If
                            End If
                            bytesRead = sourceZipStream.Read(data, 0, data.Length)
                        End While
                        targetFileStream.Close()
                        targetFileStream = Nothing

                        completedCleanly = True
                    End If
                    zipEntry = sourceZipStream.GetNextEntry
                End While

                Return completedCleanly
            Catch ex As Exception
                If interruptedFile Then
                    EH.Handler.Log(ex, zipFile, targetFile)
                Else
                    EH.Handler.Report(ex, zipFile, targetFile)
                End If
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, zipFile, targetFile)
                Return False
            Finally
                If targetFileStream IsNot Nothing Then
                    targetFileStream.Close()
                    targetFileStream = Nothing
                End If
                If sourceZipStream IsNot Nothing Then
                    sourceZipStream.Close()
                    sourceZipStream = Nothing
                End If
                If currentUICulture IsNot Nothing Then
                    Threading.Thread.CurrentThread.CurrentCulture = currentUICulture
                    currentUICulture = Nothing
                End If
            End Try
        End Function
    End Class

End Namespace
