' Reads entries of a string-keyed settings cache back as typed values, each getter looking the key
' up with _cache.Item and converting the entry's Description with invariant culture. A missing
' entry, and for most types empty text, gives a fixed fallback instead of an error. Conversion
' failures go to EH.Handler.Report and are rethrown only when EH.Handler.IsCritical says so. The
' parameterless constructor creates the cache; with the other constructor, Cache must be assigned
' before any Add or getter call.
Imports System.Globalization
Imports Jalvedor.Database

Namespace IDEP.Context

Public Class TypedCache
  Implements IDisposable

  Private _cache As Caching.Cache

  Public Sub New()
    MyBase.New()
    _cache = New Caching.Cache("Settings")
  End Sub

  ''' <summary>
  ''' noCache is not read; _cache stays Nothing, so every Add or getter throws a
  ''' NullReferenceException until Cache is set.
  ''' </summary>
  Public Sub New(ByVal noCache As Boolean)
    MyBase.New()
  End Sub

  Public Property Cache() As Caching.Cache
    Get
      Return _cache
    End Get
    Set(ByVal value As Caching.Cache)
      _cache = value
    End Set
  End Property

  Public Sub Add(ByVal key As String, ByVal description As String)
    _cache.Add(key, description)
  End Sub

  ''' <summary>
  ''' defaultValue is returned only for a missing key. Present text is True only when it equals
  ''' "True" ignoring case, so "1" or empty text gives False, not the default.
  ''' </summary>
  Public Function GetBoolean(ByVal name As String, ByVal defaultValue As Boolean) As Boolean
    Dim item As Caching.CacheItem = _cache.Item(name)
    If item Is Nothing Then
      Return defaultValue
    Else
      Return String.Compare(item.Description, Boolean.TrueString, True, Globalization.CultureInfo.InvariantCulture) = 0
    End If
  End Function

  Public Function GetBoolean(ByVal name As String) As Boolean
    Dim item As Caching.CacheItem = _cache.Item(name)
    If item Is Nothing Then
      Return False
    Else
      Return String.Compare(item.Description, Boolean.TrueString, True, Globalization.CultureInfo.InvariantCulture) = 0
    End If
  End Function

  ''' <summary>
  ''' Text that Convert.ToInt32 rejects, such as "12.5" or a value beyond Int32 range, also gives 0
  ''' once the failure is reported as non-critical.
  ''' </summary>
  Public Function GetInteger(ByVal name As String) As Integer
    Dim item As Caching.CacheItem = _cache.Item(name)
    Dim res As Integer
    If item Is Nothing Then
      Return 0
    ElseIf item.Description = String.Empty Then
      Return 0
    Else
      Try
        res = Convert.ToInt32(item.Description, CultureInfo.InvariantCulture)
        Return res
      Catch ex As Exception
        EH.Handler.Report(ex, name)
        If EH.Handler.IsCritical(ex) Then Throw
      End Try
      Return 0
    End If
  End Function

  Public Function GetDecimal(ByVal name As String) As Decimal
    Dim item As Caching.CacheItem = _cache.Item(name)
    Dim res As Decimal
    If item Is Nothing Then
      Return 0D
    ElseIf item.Description = String.Empty Then
      Return 0D
    Else
      Try
        res = Convert.ToDecimal(item.Description, CultureInfo.InvariantCulture)
        Return res
      Catch ex As Exception
        EH.Handler.Report(ex, name)
        If EH.Handler.IsCritical(ex) Then Throw
      End Try
      Return 0D
    End If
  End Function

  ''' <summary>
  ''' Nothing comes back for a missing entry, for empty text, and for "bidon" or "DEFAULT" in any
  ''' case. Otherwise each "%L" becomes the converted deployment language. A malformed result is
  ''' reported with the substituted text and is never rethrown.
  ''' </summary>
  Public Function GetUrl(ByVal name As String) As Uri
    Dim item As Caching.CacheItem = _cache.Item(name)
    Dim d As String
    If item Is Nothing Then
      Return Nothing
    Else
      d = item.Description
      Try
        If d Is Nothing OrElse d.Length = 0 Then Return Nothing
        If String.Compare(d, "bidon", True, CultureInfo.InvariantCulture) = 0 Then Return Nothing
        If String.Compare(d, "DEFAULT", True, CultureInfo.InvariantCulture) = 0 Then Return Nothing
        If d.IndexOf("%L") >= 0 Then
          d = d.Replace("%L", Culture.EU.ConvertLanguage(Deployment.Language))
        End If
        Return New Uri(d)
      Catch ex As UriFormatException
        EH.Handler.Report(ex, name, d)
        Return Nothing
      Catch ex As Exception
        EH.Handler.Report(ex, name)
        If EH.Handler.IsCritical(ex) Then Throw
        Return Nothing
      End Try
    End If
  End Function

  Public Function GetString(ByVal name As String) As String
    Dim item As Caching.CacheItem = _cache.Item(name)
    If item Is Nothing Then
      Return Nothing
    Else
      Return item.Description
    End If
  End Function

  Public Function GetOutputBitmap(ByVal name As String) As Types.OutputBitmap
    Dim item As Caching.CacheItem = _cache.Item(name)
    Dim res As Types.OutputBitmap
    If item Is Nothing Then
      Return Types.OutputBitmap.None
    ElseIf item.Description = String.Empty Then
      Return Types.OutputBitmap.None
    Else
      Try
        ' CType accepts any integer, so a number that matches no OutputBitmap member is still
        ' returned.
        res = CType(Convert.ToInt32(item.Description, CultureInfo.InvariantCulture), Types.OutputBitmap)
        Return res
      Catch ex As Exception
        EH.Handler.Report(ex, name)
        If EH.Handler.IsCritical(ex) Then Throw
      End Try
      Return Types.OutputBitmap.None
    End If
  End Function

  ''' <summary>
  ''' Nothing as a DateTime is DateTime.MinValue, which is what callers get for a missing entry,
  ''' empty text or a failed parse.
  ''' </summary>
  Public Function GetDate(ByVal name As String) As DateTime
    Dim item As Caching.CacheItem = _cache.Item(name)
    If item Is Nothing Then
      Return Nothing
    ElseIf item.Description = String.Empty Then
      Return Nothing
    Else
      Try
        ' A caret at index 1 or later selects the fixed layout dd^mm^yyyy, with digits read at 0,
        ' 3 and 6. A caret at index 0 goes to the XML parser instead.
        If item.Description.IndexOf("^"c) > 0 Then
          Dim d As Integer = Convert.ToInt32(item.Description.Substring(0, 2), CultureInfo.InvariantCulture)
          Dim m As Integer = Convert.ToInt32(item.Description.Substring(3, 2), CultureInfo.InvariantCulture)
          Dim y As Integer = Convert.ToInt32(item.Description.Substring(6, 4), CultureInfo.InvariantCulture)
          Return New Date(y, m, d)
        Else
          Return Xml.XmlConvert.ToDateTime(item.Description, Xml.XmlDateTimeSerializationMode.Local)
        End If
      Catch ex As System.FormatException
        ' The retry appends "0", so text one character short of a valid XML date-time can still
        ' parse; only a failure of this retry is reported.
        Try
          Return Xml.XmlConvert.ToDateTime(String.Concat(item.Description, "0"), Xml.XmlDateTimeSerializationMode.Local)
        Catch ex2 As Exception
          EH.Handler.Report(ex2, name)
          If EH.Handler.IsCritical(ex2) Then Throw
          Return Nothing
        End Try
      Catch ex As Exception
        EH.Handler.Report(ex, name)
        If EH.Handler.IsCritical(ex) Then Throw
      End Try
      Return Nothing
    End If
  End Function

#Region " IDisposable "

  ''' <summary>
  ''' After disposal _cache is Nothing, so any getter throws.
  ''' </summary>
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      If _cache IsNot Nothing Then
        _cache.Clear()
        _cache = Nothing
      End If
    End If
  End Sub

  'Implémentation de IDisposable
  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

#End Region
End Class

End Namespace
