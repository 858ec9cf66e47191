Imports System.IO
Imports System.Security.Cryptography
Imports ICSharpCode.SharpZipLib.GZip

Namespace Encryption
    Public Class CryptoIO
        Implements IDisposable
        Private _cryptoProvider As New DESCryptoServiceProvider
        Private Const KEY_STRING As String = "YOUR_KEY_STRING"
        Private Const IV_STRING As String = "YOUR_IV_STRING"
        Private Const ALT_KEY_STRING As String = "YOUR_ALT_KEY_STRING"
        Private Const ALT_IV_STRING As String = "YOUR_ALT_IV_STRING"

        Sub New()
            _cryptoProvider.KeySize = _cryptoProvider.LegalKeySizes(0).MinSize
            _cryptoProvider.Key = System.Text.Encoding.ASCII.GetBytes(RestoreString(KEY_STRING))
            _cryptoProvider.IV = System.Text.Encoding.ASCII.GetBytes(RestoreString(IV_STRING))
        End Sub

        Private _mode As Mode
        ''' <summary>
        ''' Sets or gets the mode.
        ''' </summary>
        Public Property Mode() As Mode
            Get
                Return _mode
            End Get
            Set(ByVal value As Mode)
                _mode = value
                Select Case _mode
                    Case Mode.Vanilla
                        _cryptoProvider.Key = System.Text.Encoding.ASCII.GetBytes(RestoreString(KEY_STRING))
                        _cryptoProvider.IV = System.Text.Encoding.ASCII.GetBytes(RestoreString(IV_STRING))
                    Case Mode.France, Mode.Portugal
                        _cryptoProvider.Key = System.Text.Encoding.ASCII.GetBytes(Strings.Utility.Left(RestoreString(ALT_KEY_STRING), 8))
                        _cryptoProvider.IV = System.Text.Encoding.ASCII.GetBytes(Strings.Utility.Left(RestoreString(ALT_IV_STRING), 8))
                End Select
            End Set
        End Property
        Private Shared Function RestoreString(ByVal value As String) As String
            Return System.Text.Encoding.ASCII.GetString(System.Convert.FromBase64String(value.Substring(2, value.Length - 4)))
        End Function
        ''' <summary>
        ''' Get a stream to open an encrypted, compressed file.
        ''' </summary>
        ''' <param name="file">Rooted path to an encrypted, compressed file.</param>
        ''' <returns>The stream. It is safe to close this stream.</returns>
        ''' <remarks>Could throw an exception.</remarks>
        Public Function Reader(ByVal file As String) As Stream
            Dim innerStream As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim outStream As Stream = New CryptoStream(innerStream, _cryptoProvider.CreateDecryptor, CryptoStreamMode.Read)
            Return New GZipInputStream(outStream)
        End Function

        ''' <summary>
        ''' Get a stream to unpack (special bytes) and decrypt and decompress a file.
        ''' </summary>
        ''' <param name="stream">Open stream presumably for reading.</param>
        ''' <returns>Stream for unpacking and decrypting and decompressing.</returns>
        ''' <remarks>It is safe to close this stream.</remarks>
        Public Function Reader(ByVal stream As Stream) As Stream
            If Me._mode > 0 Then
                stream.Seek(2, SeekOrigin.Begin)
            End If
            Dim outStream As Stream = New CryptoStream(stream, _cryptoProvider.CreateDecryptor, CryptoStreamMode.Read)
            Return New GZipInputStream(outStream)
        End Function

        ''' <summary>
        ''' Gets a stream to pack (special bytes) and encrypt and compress a file.
        ''' </summary>
        ''' <param name="fileName">File to create.</param>
        ''' <returns>Stream for packing, encrypting and compressing.</returns>
        ''' <remarks>It is safe to close this stream.</remarks>
        Public Function Writer(ByVal fileName As String) As Stream
            Dim directoryStream As New FileStream(fileName, FileMode.Create, FileAccess.Write, FileShare.Read)
            If Me._mode > 0 Then
                directoryStream.WriteByte(1)
                directoryStream.WriteByte(CByte(Me._mode))
            End If
            Dim cryptoStream As New CryptoStream(directoryStream, _cryptoProvider.CreateEncryptor, CryptoStreamMode.Write)
            Dim gzipWriter As New GZipOutputStream(cryptoStream)
            gzipWriter.SetLevel(7)
            Return gzipWriter
        End Function

#Region "IDisposable Support"
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If (disposing) Then
                If (_cryptoProvider IsNot Nothing) Then
                    _cryptoProvider.Clear()
                    _cryptoProvider = Nothing
                End If
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class


End Namespace
