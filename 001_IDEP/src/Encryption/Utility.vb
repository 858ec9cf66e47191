Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Text

Namespace Encryption
    Public NotInheritable Class Utility
        Private Const ENCRYPT_DLL As String = "encrypt.dll"

        Private Sub New()

        End Sub

        ''' <summary>
        ''' Encrypts a password using a XOR mechanism.
        ''' </summary>
        ''' <param name="value">Either a clear password or one encrypted with this
        ''' function. May be null.</param>
        ''' <returns>The encrypted password that substitutes the argument. May return
        ''' the original value if an exception is caught and logged.</returns>
        ''' <remarks>
        ''' PasswordWithoutBrackets = XOR(PasswordWithBrackets, 0x0f);
        ''' PasswordWithBrackets = XOR(PasswordWithoutBrackets, 0x0f);
        ''' </remarks>
        Public Shared Function EncryptPassword(ByVal value As String) As String
            If value Is Nothing OrElse value.Length = 0 Then Return Nothing
            Try
                Dim passBuffer() As Byte = Encoding.Default.GetBytes(value)
                For i As Integer = 0 To passBuffer.Length - 1
                    passBuffer(i) = CByte(passBuffer(i) Xor &HF)
                Next
                Dim base64 As String = Convert.ToBase64String(passBuffer)
                Return "[[" + base64 + "]]"
            Catch ex As Exception
                EH.Handler.Report(ex, value)
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, value)
                Return value
            End Try
        End Function
        ''' <summary>
        ''' Decrypts an encrypted password using a XOR mechanism.
        ''' </summary>
        ''' <param name="value">Result of an EncryptPassword operation or a
        ''' plaintext password. May be null.</param>
        ''' <returns>The decrypted password. If the input password is an 
        ''' encrypted one or a clear one without '[[' or ']]' start/end markers, 
        ''' this function returns the clear password. May return
        ''' the original value if an exception is caught and logged.</returns>
        ''' <remarks>
        ''' PasswordWithoutMarkers = XOR(PasswordWithMarkers, 0x0f);
        ''' PasswordWithMarkers = XOR(PasswordWithoutMarkers, 0x0f);
        ''' Plaintext passwords never contain the start/end markers.
        ''' </remarks>
        Public Shared Function DecryptPassword(ByVal value As String) As String
            If value Is Nothing OrElse value.Length = 0 Then Return Nothing
            Try
                If value.StartsWith("[[") AndAlso value.EndsWith("]]") Then
                    Dim passBuffer() As Byte = Convert.FromBase64String(value.Substring(2, value.Length - 4))
                    For i As Integer = 0 To passBuffer.Length - 1
                        passBuffer(i) = CByte(passBuffer(i) Xor &HF)
                    Next
                    Return Encoding.Default.GetString(passBuffer)
                Else
                    Return value
                End If
            Catch ex As Exception
                EH.Handler.Report(ex, value)
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, value)
                Return value
            End Try
        End Function
#If Not DUMP_TOOL Then
        Public Shared Function Encrypt(ByVal fromFile As String, ByVal toFile As String, ByRef info As EncryptInfo) As Boolean
            Dim currentDir As String = Nothing
            Try
                currentDir = Environment.CurrentDirectory
                Environment.CurrentDirectory = IO.Path.GetDirectoryName(info.Dll)

                If Not File.Exists(info.Dll) Then
                    info.Result = "Encrypt.dll missing"
                    Return False
                End If
                If Not File.Exists(info.PubRing) Then
                    info.Result = info.PubRing + " missing"
                    Return False
                End If
                If info.RecipientId Is Nothing OrElse info.RecipientId.Length = 0 Then
                    info.Result = "RecipientId missing"
                    Return False
                End If

                Dim retVal As Integer = SafeNativeMethods.Encrypt(fromFile, toFile, info.LogFile, info.RecipientId, info.PubRing, info.Comments)

                If retVal <> 0 Then
                    info.Result = "Encryption failure"
                    Return False
                End If

                If Not File.Exists(toFile) Then
                    info.Result = "Result file " & toFile & " does not exist"
                    Return False
                End If

                Return True
            Catch ex As Exception
                EH.Handler.Report(ex, fromFile, toFile)
                If EH.Handler.IsCritical(ex) Then Throw New EH.AppException(ex, fromFile, toFile)
                Return False
            Finally
                If currentDir IsNot Nothing Then
                    Environment.CurrentDirectory = currentDir
                End If
            End Try
        End Function
#End If
        Public Shared Function Encrypt(ByVal fileName As String, ByRef info As EncryptInfo) As Boolean
            Dim tempFile As String = FileSystem.Utility.GetTempFileName("enc")
            If tempFile Is Nothing Then Return False
            If Not Encrypt(fileName, tempFile, info) Then Return False
            If Not FileSystem.Utility.DeleteFile(fileName) Then Return False
            Return FileSystem.Utility.Rename(tempFile, fileName)
        End Function

        Private NotInheritable Class SafeNativeMethods
#If Not DUMP_TOOL Then
            <DllImport(ENCRYPT_DLL, EntryPoint:="encrypt", ExactSpelling:=True)> _
            Public Shared Function Encrypt(ByVal input As String, ByVal output As String, _
                                           ByVal logfile As String, ByVal recipientId As String, _
                                           ByVal pubRing As String, ByVal comments As String) As Integer
            End Function
#End If
            Private Sub New()
            End Sub
        End Class
    End Class
End Namespace
