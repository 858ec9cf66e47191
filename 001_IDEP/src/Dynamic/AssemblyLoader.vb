' Loads one assembly per instance and exposes it through Assembly for Wrapper to use. It loads
' either straight from a DLL path or from the bytes of a file read through CryptoIO. Load picks
' the route from the Encrypted flag or an .ell extension. Failures are reported and turned into
' False, except where IsCritical asks for a rethrow. SetupDomainHandlers hooks the domain's
' AssemblyResolve event, so assemblies the runtime cannot find are looked up with the same path
' rules as plain loads.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Reflection
Imports System.Globalization

Namespace Dynamic
Public Class AssemblyLoader
  Private _assembly As System.Reflection.Assembly
  Private _encrypted As Boolean

  Public Sub New()
    MyBase.New()
  End Sub

  Public ReadOnly Property Assembly() As System.Reflection.Assembly
    Get
      Return _assembly
    End Get
  End Property

  Public Property Encrypted() As Boolean
    Get
      Return _encrypted
    End Get
    Set(ByVal value As Boolean)
      _encrypted = value
    End Set
  End Property

  Public Function Load(ByVal fileName As String) As Boolean
    ' An instance holds at most one assembly; a second Load returns False and keeps the first.
    If Not (_assembly Is Nothing) Then Return False

    Try
      If _encrypted Then Return LoadCrypted(fileName)
      ' The .ell check is case-insensitive, so "Tools.ELL" also takes the CryptoIO route even when
      ' Encrypted is False.
      If Path.GetExtension(fileName).ToLower(CultureInfo.InvariantCulture) = ".ell" Then Return LoadCrypted(fileName)

      Return LoadPlain(fileName)
    Catch ex As Exception
      EH.Handler.Report(ex, fileName)
      If EH.Handler.IsCritical(ex) Then Throw

      Return False
    End Try
  End Function

  Private Function LoadCrypted(ByVal fileName As String) As Boolean
    If File.Exists(fileName) = False Then
      EH.Handler.Log(Nothing, "File does not exist", fileName)
      Return False
    End If

    Dim cryptoIo As Encryption.CryptoIO = Nothing
    Dim stream As Stream = Nothing
    Dim memoryStream As MemoryStream = Nothing

    Try
      cryptoIo = New Encryption.CryptoIO()

      stream = cryptoIo.Reader(fileName)
      Dim buffer(10240) As Byte

      memoryStream = New MemoryStream(10240)
      ' Copies the stream chunk by chunk into memory until Read returns 0, because Assembly.Load
      ' needs the whole image as one byte array.
      Dim length As Integer = stream.Read(buffer, 0, buffer.Length)

      While length > 0
        memoryStream.Write(buffer, 0, length)
        length = stream.Read(buffer, 0, buffer.Length)
      End While

      Dim data As Byte() = memoryStream.ToArray()

      ' An assembly loaded from a byte array has no file path of its own.
      _assembly = System.Reflection.Assembly.Load(data)

      Return True
    Catch ex As BadImageFormatException
      EH.Handler.Report(ex, fileName)
      Return False
    Catch ex As Exception
      EH.Handler.Report(ex, fileName)
      If EH.Handler.IsCritical(ex) Then Throw

      Return False
    Finally
      ' The memory stream and reader stream are closed and CryptoIO disposed on every path,
      ' whether the load succeeded or failed.
      If Not memoryStream Is Nothing Then
        memoryStream.Close()
        memoryStream = Nothing
      End If
      If Not (stream Is Nothing) Then
        stream.Close()
        stream = Nothing
      End If

      If Not (cryptoIo Is Nothing) Then
        cryptoIo.Dispose()
        cryptoIo = Nothing
      End If
    End Try
  End Function

  Private Function LoadPlain(ByVal fileName As String) As Boolean
    _assembly = LoadFile(fileName)
    Return Not (_assembly Is Nothing)
  End Function

  Private Shared Function LoadFile(ByVal fileName As String) As System.Reflection.Assembly

    'Add a range of rules that specify what files we will not try and load as assembly
    'Then we are guaranteed not to try and load known invalid meta types

    If fileName Is Nothing OrElse fileName.Length = 0 Then Return Nothing

    ' Any name not ending in .dll gets it appended: "Tools" becomes "Tools.dll" and "Tools.exe"
    ' becomes "Tools.exe.dll".
    If Path.GetExtension(fileName).ToLowerInvariant <> ".dll" Then
      fileName = fileName & ".dll"
    End If

    ' Relative names that are not UNC paths resolve under bin in the current directory, e.g.
    ' "Tools.dll" becomes <current dir>\bin\Tools.dll.
    If Not (fileName.StartsWith("\\")) AndAlso Not (Path.IsPathRooted(fileName)) Then
      fileName = Path.Combine(Path.Combine(Environment.CurrentDirectory, "bin"), fileName)
    End If

    If File.Exists(fileName) = False Then
      EH.Handler.Log(Nothing, "File does not exist", fileName)

      Return Nothing
    End If

    Try
      Return System.Reflection.Assembly.LoadFrom(fileName)
    Catch ex As BadImageFormatException
      EH.Handler.Report(ex, fileName)
      Return Nothing
    Catch ex As Exception
      EH.Handler.Report(ex, fileName)
      If EH.Handler.IsCritical(ex) Then Throw

      Return Nothing
    End Try
  End Function

  Private Shared Function AssemblyResolve(ByVal sender As Object, ByVal args As ResolveEventArgs) As System.Reflection.Assembly
    Try
      Dim domain As AppDomain = DirectCast(sender, AppDomain)
      ' The requested display name, e.g. "Tools, Version=..., Culture=neutral", is reduced to its
      ' simple name "Tools", which LoadFile then maps to bin\Tools.dll.
      Dim fullName As System.Reflection.AssemblyName = New System.Reflection.AssemblyName(args.Name)

      Dim name As String = fullName.Name
      ' Requests for satellite resource assemblies get Nothing, so the runtime treats them as not
      ' found here.
      If name.EndsWith(".resources") Then
        Return Nothing
      End If

      Return AssemblyLoader.LoadFile(name)
    Catch ex As Exception
      EH.Handler.Report(ex)
      If EH.Handler.IsCritical(ex) Then Throw

      Return Nothing
    End Try
  End Function

  Public Shared Sub SetupDomainHandlers()
    ' Each call adds another handler, so this should run once per domain.
    AddHandler AppDomain.CurrentDomain.AssemblyResolve, New ResolveEventHandler(AddressOf AssemblyResolve)
  End Sub
End Class
End Namespace
