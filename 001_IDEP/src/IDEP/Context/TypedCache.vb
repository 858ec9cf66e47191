' Reads settings stored as key and description pairs in a cache and converts the description to
' the requested type. Each getter looks up the name, returns a type-specific default when it is
' absent, and otherwise parses the description. Non-critical parse failures are reported and
' replaced by that default instead of being thrown. The cache is either created by the
' parameterless constructor or assigned through Cache, and Dispose clears it.
Imports System.Globalization
Imports System.Xml
Imports IDEP.Types

Namespace IDEP.Context
    Public Class TypedCache
        Implements IDisposable

#Region "Class data"

        Dim _cache As Caching.Cache
#End Region

#Region "Constructors/Destructor"

        Public Sub New()
            _cache = New Caching.Cache("Settings")
        End Sub

        ''' <summary>
        ''' Leaves the cache unset, so Cache must be assigned before Add or any getter is called;
        ''' the argument is not used.
        ''' </summary>
        Public Sub New(ByVal noCache As Boolean)
        End Sub

#End Region

#Region "Setting properties"


        Public Property Cache() As Caching.Cache
            Get
                Return _
                _cache
            End Get
            Set(ByVal Value As Caching.Cache)
                _cache = value
            End Set
        End Property

#End Region

#Region "Getting Settings"

        Public Sub Add(ByVal key As String, ByVal description As String)
            _cache.Add(key, description)
        End Sub


        ''' <summary>
        ''' Matches Boolean.TrueString case-insensitively: True or TRUE give True, and any other
        ''' text, such as yes or 1, gives False; defaultValue is used only when the name is missing.
        ''' </summary>
        Public Function GetBoolean(ByVal name As String, ByVal defaultValue As Boolean) As Boolean
            Dim item As Caching.CacheItem = _cache.Item(name)
            If item Is Nothing Then  ' This item was not found
                Return defaultValue
            Else
                Return String.Compare(item.Description, Boolean.TrueString, True, CultureInfo.InvariantCulture) = 0
            End If
        End Function

        ''' <summary>
        ''' Same as the overload above, with False as the default.
        ''' </summary>
        Public Function GetBoolean(ByVal name As String) As Boolean
            Dim item As Caching.CacheItem = _cache.Item(name)
            If item Is Nothing Then  ' This item was not found
                Return False
            Else
                Return String.Compare(item.Description, Boolean.TrueString, True, CultureInfo.InvariantCulture) = 0
            End If
        End Function

        ''' <summary>
        ''' Missing and empty values both give 0, since Nothing for an Integer is 0, and so does
        ''' unparsable text unless the exception is critical.
        ''' </summary>
        Public Function GetInteger(ByVal name As String) As Integer
            Dim item As Caching.CacheItem = _cache.Item(name)
            If item Is Nothing Then  ' This item was not found
                Return 0
            Else
                If item.Description = String.Empty Then Return Nothing
                Try
                    Return Convert.ToInt32(item.Description, CultureInfo.InvariantCulture)
                Catch ex As Exception
                    EH.Handler.Report(ex, name)
                    If EH.Handler.IsCritical(ex) Then Throw
                    Return 0
                End Try
            End If
        End Function


        ''' <summary>
        ''' Follows GetInteger's rules, parsing with the invariant culture so that 2.5 means two and
        ''' a half in every locale.
        ''' </summary>
        Public Function GetDecimal(ByVal name As String) As Decimal
            Dim item As Caching.CacheItem = _cache.Item(name)
            If item Is Nothing Then  ' This item was not found
                Return 0
            Else
                If item.Description = String.Empty Then Return Nothing
                Try
                    Return Convert.ToDecimal(item.Description, CultureInfo.InvariantCulture)
                Catch ex As Exception
                    EH.Handler.Report(ex, name)
                    If EH.Handler.IsCritical(ex) Then Throw
                    Return 0
                End Try
            End If
        End Function

        ''' <summary>
        ''' Returns Nothing for a missing or empty value, or for either of the two literal values
        ''' checked below, compared case-insensitively. Any %L is replaced with the converted
        ''' deployment language before parsing, and a malformed URI is reported with its text and
        ''' never rethrown.
        ''' </summary>
        Public Function GetUrl(ByVal name As String) As Uri
            Dim item As Caching.CacheItem = _cache.Item(name)
            Dim u As String
            If item Is Nothing Then  ' This item was not found
                Return Nothing
            Else
                u = item.Description
                Try
                    If u Is Nothing OrElse u.Length = 0 Then Return Nothing
                    If String.Compare(u, "bidon", True, CultureInfo.InvariantCulture) = 0 Then Return Nothing
                    If String.Compare(u, "DEFAULT", True, CultureInfo.InvariantCulture) = 0 Then Return Nothing
                    If u.IndexOf("%L") >= 0 Then u = u.Replace("%L", Culture.EU.ConvertLanguage(Deployment.Language))
                    Return New Uri(u)
                Catch ex As UriFormatException
                    EH.Handler.Report(ex, name, u)
                    Return Nothing
                Catch Ex As Exception
                    EH.Handler.Report(Ex, name)
                    If EH.Handler.IsCritical(Ex) Then Throw
                    Return Nothing
                End Try
            End If
        End Function

        Public Function GetString(ByVal name As String) As String
            Dim item As Caching.CacheItem = _cache.Item(name)
            If item Is Nothing Then  ' This item was not found
                Return Nothing
            Else
                Return item.Description
            End If
        End Function

        ''' <summary>
        ''' The description holds the enum's integer value; missing, empty or unparsable text gives
        ''' OutputBitmap.None.
        ''' </summary>
        Public Function GetOutputBitmap(ByVal name As String) As OutputBitmap
            Dim item As Caching.CacheItem = _cache.Item(name)
            If item Is Nothing Then  ' This item was not found
                Return OutputBitmap.None
            Else
                If item.Description = String.Empty Then Return OutputBitmap.None
                Try
                    Return CType(Convert.ToInt32(item.Description, CultureInfo.InvariantCulture), OutputBitmap)
                Catch ex As Exception
                    EH.Handler.Report(ex, name)
                    If EH.Handler.IsCritical(ex) Then Throw
                    Return OutputBitmap.None
                End Try
            End If
        End Function

        ''' <summary>
        ''' Missing or empty values give Nothing, which for a Date is Date.MinValue.
        ''' </summary>
        Public Function GetDate(ByVal name As String) As Date
            Dim item As Caching.CacheItem = _cache.Item(name)
            If item Is Nothing Then  ' This item was not found
                Return Nothing
            Else
                If item.Description = String.Empty Then Return Nothing
                Try
                    ' A ^ after the first character selects a fixed layout: the day comes from
                    ' characters 0-1, the month from 3-4 and the year from 6-9, and the separators
                    ' are not checked. A non-numeric slice throws FormatException and falls
                    ' through to the retry below.
                    If item.Description.IndexOf("^"c) > 0 Then
                        Dim dayp As Integer = Convert.ToInt32(item.Description.Substring(0, 2), CultureInfo.InvariantCulture)
                        Dim monthp As Integer = Convert.ToInt32(item.Description.Substring(3, 2), CultureInfo.InvariantCulture)
                        Dim yearp As Integer = Convert.ToInt32(item.Description.Substring(6, 4), CultureInfo.InvariantCulture)
                        Return New Date(yearp, monthp, dayp)
                    End If
                    ' Otherwise the text is read as an XML date-time and converted to local time.
                    Return XmlConvert.ToDateTime(item.Description, XmlDateTimeSerializationMode.Local)
                Catch ex As FormatException
                    Try
                        Return XmlConvert.ToDateTime(item.Description & "0", XmlDateTimeSerializationMode.Local)
                    Catch e As Exception
                        EH.Handler.Report(e, name)
                        If EH.Handler.IsCritical(e) Then Throw
                        Return Nothing
                    End Try
                Catch e As Exception
                    EH.Handler.Report(e, name)
                    If EH.Handler.IsCritical(e) Then Throw
                    Return Nothing
                End Try
            End If
        End Function

#End Region

#Region "IDisposable"


        ''' <summary>
        ''' Clears whichever cache is held, including one assigned through Cache, and drops the
        ''' reference, so any use after Dispose needs Cache to be assigned again.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not _cache Is Nothing Then
                    _cache.Clear()
                    _cache = Nothing
                End If
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class
End Namespace
