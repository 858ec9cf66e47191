' Keeps four in-memory string tables (captions, tool tips, messages and help texts), filled from
' XML files that a deployer supplies, and answers lookups by mnemonic and optional context.
' Initialise must run first so that LoadGui and LoadHelp can ask the deployer for the file paths.
' Each load throws away the old tables and rebuilds them through row callbacks registered with an
' XmlProcessor. Caption lookups try "mnemonic#context", then the bare mnemonic, and cache both
' fallback hits and misses, a miss being stored as the marker followed by the mnemonic. Callers
' test results with NoTranslation or NotApplicable.
Option Explicit On 
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.IO

Namespace Localisation
''' <summary>
''' Holds only shared state; the private constructor blocks instances, so one set of tables serves
''' every caller.
''' </summary>
Public NotInheritable Class ResourceManager

  Private Sub New()

  End Sub

  'Object containing the GUI captions
  Private Shared _captionsCache As GuiCache

  'Object containing the GUI tool tips
  Private Shared _toolTipsCache As GuiCache

  'Object containing the GUI messages
  Private Shared _messagesCache As GuiCache

  'Object containing the GUI Help
  Private Shared _helpCache As GuiCache

  ''' <summary>
  ''' LoadGui and LoadHelp call through this field, so Initialise must have set it before either
  ''' runs.
  ''' </summary>
  Private Shared _deployer As FileSystem.IDeployment

  ''' <summary>
  ''' These are initial hashtable capacities only; each table grows past them as rows are added.
  ''' </summary>
  Private Const NUMBER_OF_CAPTIONS As Integer = 800
  Private Const NUMBER_OF_TOOL_TIPS As Integer = 50
  Private Const NUMBER_OF_MESSAGES As Integer = 150
  Private Const NUMBER_OF_HELPTEXTS As Integer = 80

  'No caption available marker
	Public Const NoMatchIndicator As String = "»"
	''' <summary>
	''' NotApplicable looks for this text anywhere inside a caption, not only at its start.
	''' </summary>
	Private Const NOT_APPLICABLE As String = "$OMIT$"

  ''' <summary>
  ''' Builds the placeholder cached for a missing mnemonic, e.g. "Save" becomes "»Save"; the context
  ''' passed alongside does not appear in the output.
  ''' </summary>
  Private Const NOMATCH_FORMAT As String = "»{0}"
  ''' <summary>
  ''' This is the two characters backslash and n as written in the text; message and help lookups
  ''' turn it into Environment.NewLine.
  ''' </summary>
  Private Const NEWLINE_MARKER As String = "\n"

  ''' <summary>
  ''' A Nothing deployer is ignored, so an earlier deployer stays in place.
  ''' </summary>
  Public Shared Sub Initialise(ByVal deployer As FileSystem.IDeployment)
    If Not deployer Is Nothing Then
      _deployer = deployer
    End If
  End Sub

  Public Shared Sub LoadGui()
    LoadGuiDatabase(_deployer.Deploy("Gui"))
  End Sub

  Public Shared Sub LoadHelp()
    LoadHelpDatabase(_deployer.Deploy("Topics"))
  End Sub

  ''' <summary>
  ''' This is an exact-key lookup with no fallback to the bare mnemonic, no placeholder and no
  ''' caching, so a miss returns Nothing.
  ''' </summary>
  Public Shared Function GetCaptionWithoutFallback(ByVal mnemonic As String, ByVal context As String) As String
    Return _captionsCache.GetString(mnemonic, context)
  End Function

  'This function retrieves the caption mapped by the name mnemonic of the caption
  Public Shared Function GetCaptionUI(ByVal mnemonic As String, ByVal context As String) As String
    ' Ampersand access-key markers are kept here, unlike GetCaption.
    Return CacheLookup(_captionsCache, mnemonic, context)
  End Function

  'This function retrieves the caption mapped by the name mnemonic of the caption
  Public Shared Function GetCaptionUI(ByVal mnemonic As String) As String
    Return GetCaptionUI(mnemonic, Nothing)
  End Function

  'This function retrieves the caption mapped by the name mnemonic of the caption
  Public Shared Function GetCaption(ByVal mnemonic As String) As String
    Return GetCaption(mnemonic, Nothing)
  End Function

  'This function retrieves the caption mapped by the name mnemonic of the caption
  Public Shared Function GetCaption(ByVal mnemonic As String, ByVal context As String) As String
    Dim value As String = CacheLookup(_captionsCache, mnemonic, context)
    If value Is Nothing Then Return Nothing
    ' Every ampersand is removed, so "&Save" comes back as "Save"; a placeholder such as "»Save"
    ' passes through unchanged.
    Return value.Replace("&"c, String.Empty)
  End Function

  'This function retrieves the tool tip mapped by the name mnemonic of the tool tip
  Public Shared Function GetToolTip(ByVal mnemonic As String) As String
    Return GetToolTip(mnemonic, Nothing)
  End Function

  'This function retrieves the tool tip mapped by the name mnemonic of the tool tip
  Public Shared Function GetToolTip(ByVal mnemonic As String, ByVal contextName As String) As String
    Return CacheLookupWithFallback(_toolTipsCache, mnemonic, contextName)
  End Function

  ''' <summary>
  ''' Example: with only "Save" mapped to "&amp;Save", a lookup of ("Save","File") misses
  ''' "Save#File", finds "&amp;Save" and stores it under "Save#File" so the next call hits directly.
  ''' If both keys miss, "»Save" is stored under "Save#File" and returned, so later misses skip the
  ''' search too. Nothing comes back only for an unloaded cache or a null or empty mnemonic.
  ''' </summary>
  Private Shared Function CacheLookup(ByVal cache As GuiCache, ByVal mnemonic As String, ByVal context As String) As String
    If cache Is Nothing Then Return Nothing
    If mnemonic Is Nothing OrElse mnemonic.Length = 0 Then Return Nothing

    Dim text As String = Nothing
    Dim useFallback As Boolean
    If Not context Is Nothing Then
      text = cache.GetString(mnemonic, context)
      ' This is set only when a context was given and missed, so a later bare-mnemonic hit is
      ' copied under the contextual key below; lookups without a context never write a copy.
      useFallback = text Is Nothing
    End If
    If text Is Nothing Then
      text = cache.GetString(mnemonic)
    End If
    If text Is Nothing Then
      text = String.Format(CultureInfo.InvariantCulture, NOMATCH_FORMAT, mnemonic, context)
      ' Add skips keys that already exist, so loaded text is never replaced by a placeholder.
      cache.Add(mnemonic, context, text)
      Return text
    End If

    If useFallback Then
      cache.Add(mnemonic, context, text)
    End If

    Return text
  End Function

  ''' <summary>
  ''' A result that is missing or starts with the marker counts as absent, so callers get Nothing
  ''' instead of a placeholder, although both lookups still leave placeholders in their caches. For
  ''' example, with no tool tip and a caption "&amp;Open", the result is "Open".
  ''' </summary>
  Private Shared Function CacheLookupWithFallback(ByVal cache As GuiCache, ByVal mnemonic As String, ByVal context As String) As String
    Dim value As String = CacheLookup(cache, mnemonic, context)

    If value Is Nothing OrElse value.StartsWith(NoMatchIndicator) Then
      value = CacheLookup(_captionsCache, mnemonic, context)
      If value Is Nothing OrElse value.StartsWith(NoMatchIndicator) Then
        Return Nothing
      Else
        Return value.Replace("&"c, String.Empty)
      End If
    End If

    Return value.Replace("&"c, String.Empty)
  End Function

  ''' <summary>
  ''' Help misses are not cached and no placeholder is made; an unloaded or empty help table gives
  ''' Nothing.
  ''' </summary>
  Public Shared Function GetHelpString(ByVal mnemonic As String, ByVal contextName As String) As String
    If _helpCache Is Nothing OrElse _helpCache.Count = 0 Then Return Nothing

    Dim value As String = _helpCache.GetString(mnemonic, contextName)
    If value Is Nothing Then
      value = _helpCache.GetString(mnemonic)
    End If

    If value Is Nothing Then Return Nothing
    Return value.Replace(NEWLINE_MARKER, Environment.NewLine)
  End Function

  ''' <summary>
  ''' Titles are stored under the context "Topic". With no help loaded, the mnemonic is echoed back;
  ''' with help loaded, a missing entry gives Nothing and an empty entry gives the mnemonic.
  ''' </summary>
  Public Shared Function GetTopic(ByVal mnemonic As String) As String
    If _helpCache Is Nothing OrElse _helpCache.Count = 0 Then Return mnemonic

    Dim value As String = _helpCache.GetString(mnemonic, "Topic")
    If value Is Nothing Then Return Nothing
    If value.Length = 0 Then Return mnemonic

    Return value
  End Function

  'This function retrieves a message mapped by the name mnemonic of the message
  Public Shared Function GetMessage(ByVal mnemonic As String) As String
    Dim number As Integer
    Return GetMessage(mnemonic, number)
  End Function

  'This function retrieves a message mapped by the name mnemonic of the message
  Public Shared Function GetMessage(ByVal mnemonic As String, ByRef number As Integer) As String
    If _messagesCache Is Nothing Then Return Nothing

    Dim value As String = _messagesCache.GetMessage(mnemonic, number)
    If Not value Is Nothing Then
      Return value.Replace(NEWLINE_MARKER, Environment.NewLine)
    Else
      Return mnemonic
    End If
  End Function

  'This function checks if a message exists
  Public Shared Function MessageExists(ByVal mnemonic As String) As Boolean
    If _messagesCache Is Nothing Then Return False

    Dim num As Integer
    Dim value As String = _messagesCache.GetMessage(mnemonic, num)
    ' An entry with empty text counts as absent.
    If value Is Nothing OrElse value.Length = 0 Then Return False
    Return True
  End Function

  ''' <summary>
  ''' This is true for null, empty or marker-prefixed text, which covers the placeholders that
  ''' CacheLookup creates.
  ''' </summary>
  Public Shared Function NoTranslation(ByVal caption As String) As Boolean
    If caption Is Nothing Then Return True
    If caption = String.Empty Then Return True
    If caption.StartsWith(NoMatchIndicator) Then Return True

    Return False
  End Function

  Public Shared Function NotApplicable(ByVal caption As String) As Boolean
    If caption Is Nothing Then Return True
    If caption = String.Empty Then Return True
    If caption.IndexOf(NOT_APPLICABLE) >= 0 Then Return True
    Return False
  End Function

  Public Shared Function MonthName(ByVal month As Integer) As String
    ' The key is the month number in invariant digits, e.g. 3 looks up "3#Month" and then "3".
    ' Without a real caption, the current culture's name is used, and GetMonthName throws for
    ' values outside 1 to 13.
    Dim name As String = GetCaption(month.ToString(CultureInfo.InvariantCulture), "Month")
    If ResourceManager.NoTranslation(name) Then
      Return CultureInfo.CurrentCulture.DateTimeFormat.GetMonthName(month)
    Else : Return name
    End If
  End Function

  ''' <summary>
  ''' The caption is copied only when the source has real text and the target has none or a
  ''' placeholder. Both reads use the exact key, with no bare-mnemonic fallback.
  ''' </summary>
  Public Shared Sub TweakMnemonic(ByVal mnemonic As String, ByVal context As String, ByVal newMnemonic As String)
    If _captionsCache Is Nothing Then Return

    Dim caption As String = _captionsCache.GetString(mnemonic, context)
    Dim existing As String = _captionsCache.GetString(newMnemonic, context)
    If Not NoTranslation(caption) AndAlso NoTranslation(existing) Then
      _captionsCache.SetText(newMnemonic, context, caption)
    End If
  End Sub

  ''' <summary>
  ''' SetText overwrites, so a placeholder left by an earlier miss is replaced, while real text
  ''' already under the exact key is kept.
  ''' </summary>
  Public Shared Sub AddIfMissing(ByVal mnemonic As String, ByVal context As String, ByVal text As String)
    If _captionsCache Is Nothing Then Return
    If Not NoTranslation(_captionsCache.GetString(mnemonic, context)) Then Return

    _captionsCache.SetText(mnemonic, context, text)
  End Sub

#Region " Callback functions "

  ''' <summary>
  ''' Mnemonics read from the files are trimmed so that stray spaces do not break key matching; a
  ''' missing M value becomes an empty mnemonic.
  ''' </summary>
  Private Shared Function NormaliseMnemonic(ByVal value As String) As String
    If value Is Nothing Then Return String.Empty
    Return value.Trim
  End Function

  ''' <summary>
  ''' In each row, M, C and T are mnemonic, context and text. For duplicate rows the first text
  ''' wins, because Add skips existing keys.
  ''' </summary>
  Private Shared Sub StoreHelpText( _
      ByVal tableName As String, _
      ByVal strings As StringDictionary)

    _helpCache.Add(NormaliseMnemonic(strings("M")), strings("C"), strings("T"))
  End Sub

  Private Shared Sub StoreCaption( _
        ByVal tableName As String, _
        ByVal strings As StringDictionary)

    _captionsCache.Add(NormaliseMnemonic(strings("M")), strings("C"), strings("T"))
  End Sub

  Private Shared Sub StoreToolTip( _
      ByVal tableName As String, _
      ByVal strings As StringDictionary)

    _toolTipsCache.Add(NormaliseMnemonic(strings("M")), strings("C"), strings("T"))
  End Sub

  ''' <summary>
  ''' Message rows carry a number N instead of a context; Convert.ToInt16 throws on non-numeric or
  ''' out-of-range text.
  ''' </summary>
  Private Shared Sub StoreMessage( _
      ByVal tableName As String, _
      ByVal strings As StringDictionary)

    _messagesCache.Add( _
              NormaliseMnemonic(strings("M")), _
              Convert.ToInt16(strings("N"), CultureInfo.InvariantCulture), _
              strings("T"))
  End Sub

  ''' <summary>
  ''' This is a case-insensitive table. Captions, tool tips and help use "mnemonic#context" keys, or
  ''' just the mnemonic when the context is null or empty. Messages use the bare mnemonic with a
  ''' number attached. Add keeps the first entry per key, while SetText replaces it.
  ''' </summary>
  Private Class GuiCache

    Private NotInheritable Class GuiCacheEntry
      Private _text As String
      Private _number As Short

      Public Sub New( _
          ByVal text As String)

        _text = text
      End Sub

      Public Sub New( _
          ByVal number As Short, _
          ByVal text As String)

        _text = text
        _number = number
      End Sub

      Public ReadOnly Property Number() As Integer
        Get
          Return _number
        End Get
      End Property

      Public ReadOnly Property Text() As String
        Get
          Return _text
        End Get
      End Property
    End Class

    Private _list As Hashtable

    Public Sub New( _
        ByVal initialCapacity As Integer)

      ' With InvariantCultureIgnoreCase, "save#file" and "Save#File" are the same key.
      _list = New Hashtable(initialCapacity, StringComparer.InvariantCultureIgnoreCase)
    End Sub

    Private Shared Function GetKey(ByVal mnemonic As String, ByVal context As String) As String
      If context Is Nothing OrElse context.Length = 0 Then
        Return mnemonic
      Else
        Return String.Format(CultureInfo.InvariantCulture, "{0}#{1}", mnemonic, context)
      End If
    End Function

    Public Sub Add( _
        ByVal mnemonic As String, _
        ByVal context As String, _
        ByVal text As String)

      ' A context of exactly two double-quote characters is treated as no context, so such rows
      ' are stored under the bare mnemonic.
      If """""".Equals(context) Then context = Nothing
      Dim key As String = GetKey(mnemonic, context)
      If _list.ContainsKey(key) Then Exit Sub

      _list.Add(key, New GuiCacheEntry(text))
    End Sub

    Public Sub Add( _
        ByVal mnemonic As String, _
        ByVal number As Short, _
        ByVal text As String)

      If _list.ContainsKey(mnemonic) Then Exit Sub
      _list.Add(mnemonic, New GuiCacheEntry(number, text))
    End Sub

    Public Sub SetText( _
        ByVal mnemonic As String, _
        ByVal context As String, _
        ByVal text As String)

      If """""".Equals(context) Then context = Nothing
      _list(GetKey(mnemonic, context)) = New GuiCacheEntry(text)
    End Sub

    Public Function GetString( _
        ByVal mnemonic As String, _
        ByVal context As String) As String

      Dim key As String = GetKey(mnemonic, context)
      If _list.ContainsKey(key) Then
        Return CType(_list(key), GuiCacheEntry).Text
      End If

      Return Nothing
    End Function

    Public Function GetString( _
        ByVal mnemonic As String) As String

      Return GetString(mnemonic, Nothing)
    End Function

    ''' <summary>
    ''' The number is written only on a hit.
    ''' </summary>
    Public Function GetMessage( _
        ByVal mnemonic As String, _
        ByRef number As Integer) As String

      If mnemonic Is Nothing Then Return Nothing

      If _list.ContainsKey(mnemonic) Then
        Dim entry As GuiCacheEntry = DirectCast(_list(mnemonic), GuiCacheEntry)
        number = entry.Number
        Return entry.Text
      End If

      Return Nothing
    End Function

    Public ReadOnly Property Count() As Integer
      Get
        Return _list.Count
      End Get
    End Property

    ''' <summary>
    ''' The table itself is dropped, so this instance is unusable afterwards; the loaders create a
    ''' new GuiCache straight after.
    ''' </summary>
    Public Sub Clear()
      _list.Clear()
      _list = Nothing
    End Sub
  End Class '~class GuiCache

#End Region

#Region " XML parsing "

  'This function opens the XML file containing the help texts
  Private Shared Function LoadHelpDatabase(ByVal file As String) As Boolean
    ' The old table is replaced before the file check, so a missing file leaves an empty help
    ' table and returns False.
    If Not _helpCache Is Nothing Then
      _helpCache.Clear()
      _helpCache = Nothing
    End If
    _helpCache = New GuiCache(NUMBER_OF_HELPTEXTS)

    If Not System.IO.File.Exists(file) Then Return False

    ' StoreHelpText is registered for HT rows with columns M, C and T, and the Boolean from Read
    ' becomes the result.
    Dim helpProcessor As New Jalvedor.Xml.XmlProcessor(1)
    helpProcessor.AddTable( _
        "HT", _
        AddressOf StoreHelpText, _
        New String() {"M", "C", "T"})

    Return helpProcessor.Read(file)
  End Function

  'This function opens the XML GUI file containing the captions, tooltips, messages
  Private Shared Function LoadGuiDatabase( _
      ByVal file As String) As Boolean

    If Not _captionsCache Is Nothing Then
      _captionsCache.Clear()
      _captionsCache = Nothing
    End If

    If Not _toolTipsCache Is Nothing Then
      _toolTipsCache.Clear()
      _toolTipsCache = Nothing
    End If

    If Not _messagesCache Is Nothing Then
      _messagesCache.Clear()
      _messagesCache = Nothing
    End If

    ' All three tables are recreated together, so one Gui load replaces captions, tool tips and
    ' messages at once.
    _captionsCache = New GuiCache(NUMBER_OF_CAPTIONS)
    _toolTipsCache = New GuiCache(NUMBER_OF_TOOL_TIPS)
    _messagesCache = New GuiCache(NUMBER_OF_HELPTEXTS)

    Dim guiProcessor As New Jalvedor.Xml.XmlProcessor(3)
    guiProcessor.AddTable( _
        "CP", _
        AddressOf StoreCaption, _
        New String() {"M", "C", "T"})
    guiProcessor.AddTable( _
        "TT", _
        AddressOf StoreToolTip, _
        New String() {"M", "C", "T"})
    guiProcessor.AddTable( _
        "MS", _
        AddressOf StoreMessage, _
        New String() {"M", "N", "T"})

    Dim res As Boolean = guiProcessor.Read(file)

    ' When the file lacks Yes/No button captions, they are taken from the YesNo context through
    ' GetCaptionUI, which can itself fall back to the bare mnemonic or yield a placeholder.
    If _captionsCache.GetString("Yes", "Button") Is Nothing Then
      _captionsCache.Add("Yes", "Button", GetCaptionUI("Yes", "YesNo"))
    End If
    If _captionsCache.GetString("No", "Button") Is Nothing Then
      _captionsCache.Add("No", "Button", GetCaptionUI("No", "YesNo"))
    End If

    Return res
  End Function

#End Region

End Class
End Namespace
