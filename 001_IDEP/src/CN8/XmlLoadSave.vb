' Loads CN8 nomenclature data from abbreviated XML into a Cn8Data dataset, filters it down to the
' selected chapters, and writes the result back as three separate files. LoadCn8Xml registers one
' Store callback per XML table according to the Cn8Type flags. An XmlProcessor then hands each
' record to its callback as a StringDictionary keyed by the short tags below. FilterCn8 produces
' the Text, Official and Self-explanatory outputs, building the keyword table from
' self-explanatory descriptions with LookupKeywords, a language-specific stemmer and the drop
' lists. Language, stemmer, exclusion phrases and the selected chapter list are Shared, so every
' instance sees the latest ConfigureLanguageFeatures call and the latest chapter selection.
#Region " Imports "

Imports CN8.Schemas
Imports Culture.EU
Imports Gui.Controls.ProgressBarProvider
Imports IDEP.Context

Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.IO

#End Region

Namespace CN8

Public Class XmlLoadSave

#Region " Private Constants "

    ''' <summary>
    ''' Two-letter tags name XML tables and one-letter tags name fields. CreateAbbreviations maps
    ''' the full schema names to these tags for writing, and LoadCn8Xml and StoreChapters use them
    ''' to pick tables and fields when reading. Changing a value therefore stops existing files from
    ''' matching.
    ''' </summary>
    Private Const shtOfficialText As String = "OT"
    Private Const shtSelfExpText As String = "ST"
    Private Const shtKeyWords As String = "KW"
    Private Const shtKeywordLiterals As String = "KL"
    Private Const shtFootNoteLiterals As String = "FL"
    Private Const shtFootNoteCodes As String = "FC"
    Private Const shtTexts As String = "TX"

    Private Const shtCN8Code As String = "C"
    Private Const shtDescription As String = "D"
    Private Const shtFootNoteRef As String = "F"
    Private Const shtHierarchyLevel As String = "H"
    Private Const shtIsNewOrChanged As String = "N"
    Private Const shtIsOther As String = "I"
    Private Const shtKey As String = "K"
    Private Const shtKeyWord As String = "W"
    Private Const shtOffKey As String = "O"
    Private Const shtRefLiteral As String = "R"
    Private Const shtSUqualifier As String = "Q"
    Private Const shtSelected As String = "S"
    Private Const shtText As String = "T"

#End Region

#Region " Private Members "

    ''' <summary>
    ''' Dataset that the Store callbacks fill and the Filter methods read. FilterSexChapters also
    ''' replaces its Keywords table with the filtered keywords.
    ''' </summary>
    Private _cn8Data As CN8.Schemas.Cn8Data
    ''' <summary>
    ''' Characters that split a description into words in LookupKeywords. The non-breaking space
    ''' (code 160) and quote variants are included so typographic text splits like plain text.
    ''' </summary>
    Private Const CONSTANTS_SeparationChars As String = " " & ChrW(160) & "_<>"",.()[]{}/\:;?'~`!«»’"
    ''' <summary>
    ''' Characters stripped from both ends of each word, not from the middle. For example, "15kg"
    ''' becomes "kg", while "Co2x" is left unchanged.
    ''' </summary>
    Private Const CONSTANTS_MukChars As String = "%0123456789-=‘„–+°"
    Public Const Sex As String = "Sex"
    ''' <summary>
    ''' Adds tab, CR, LF and one extra character given by code point, since these cannot be written
    ''' inside the string constant.
    ''' </summary>
    Private Shared ReadOnly _separationChars As Char() = (CONSTANTS_SeparationChars & vbTab & vbCr & vbLf & Convert.ToChar(8242)).ToCharArray
    ''' <summary>
    ''' Adds four quotation-mark characters given by code point to the trim set.
    ''' </summary>
    Private Shared ReadOnly _mukChars As Char() = (CONSTANTS_MukChars & Convert.ToChar(8221) & Convert.ToChar(8222) & Convert.ToChar(8223) & Convert.ToChar(8220)).ToCharArray
    Private _bar As Gui.Controls.ProgressBarProvider
    ''' <summary>
    ''' Counts processor progress events since the last bar increment. See XmlProgress.
    ''' </summary>
    Private _barTicks As Int32
    Private Const MAX_BAR_TICKS As Int32 = 100

    ''' <summary>
    ''' Language, stemmer, exclusion phrases and the chapter selection are Shared. A later
    ''' ConfigureLanguageFeatures or chapter load on any instance therefore changes behaviour for
    ''' all of them.
    ''' </summary>
    Private Shared _language As Language
    Private Shared _stemmer As Stemming.Stemmer
    Private _loadType As Cn8Type
    ''' <summary>
    ''' Two-digit chapter strings such as "84". Nothing means no selection exists, and the Store
    ''' callbacks and the chapter list then treat every chapter as selected.
    ''' </summary>
    Private Shared _selectedChapters As ArrayList
    Private Shared _exclPhrases() As String
    ''' <summary>
    ''' Keywords (case-insensitive) to leave out of the keyword table. Filled from "*DROP*" rows and
    ''' by FilterKeywords for words that lose to a better form with the same stem.
    ''' </summary>
    Private _droplist As Hashtable
    ''' <summary>
    ''' Keywords whose Description is "*QUASI-DROP*". They are only collected here and are not
    ''' removed from the keyword lookup.
    ''' </summary>
    Private _quasiDroplist As List(Of String)
    ''' <summary>
    ''' Section number of the last level-0 row seen by StoreChapters. Later level-1 rows build their
    ''' Key from it, so rows must arrive in document order.
    ''' </summary>
    Private _currentSection As Int32
    ''' <summary>
    ''' Target table for StoreChapters. It is set only while LoadLangAndYearDependentChapterList
    ''' reads the full file, and Nothing otherwise.
    ''' </summary>
    Private _chapterData As DataTable

#End Region

#Region " Properties "

    ''' <summary>
    ''' Returns the shared array itself, not a copy. Changing an element alters word splitting for
    ''' every caller.
    ''' </summary>
    Public Shared ReadOnly Property SeparationChars() As Char()
        Get
            Return _separationChars
        End Get
    End Property

    ''' <summary>
    ''' Also the shared array itself, so changing an element alters trimming everywhere.
    ''' </summary>
    Public Shared ReadOnly Property MukChars() As Char()
        Get
            Return _mukChars
        End Get
    End Property
    Public Shared ReadOnly Property Stemmer() As Stemming.Stemmer
        Get
            Return _stemmer
        End Get
    End Property

    ''' <summary>
    ''' Nothing until a selection is loaded, saved as SelectedChapters, or guessed from ReturnLines.
    ''' </summary>
    Public Shared ReadOnly Property SelectedChapters() As ArrayList
        Get
            Return _selectedChapters
        End Get
    End Property

    Public Property Cn8Data() As Schemas.Cn8Data
        Get
            Return _cn8Data
        End Get
        Set(ByVal Value As Schemas.Cn8Data)
            _cn8Data = Value
        End Set
    End Property

    Public ReadOnly Property Droplist() As Hashtable
        Get
            Return _droplist
        End Get
    End Property

    Public ReadOnly Property QuasiDroplist() As List(Of String)
        Get
            Return _quasiDroplist
        End Get
    End Property
#End Region

#Region " Constructor "

    ''' <summary>
    ''' The bar may be Nothing. Every progress call in the class checks for that first.
    ''' </summary>
    Public Sub New(ByVal bar As Gui.Controls.ProgressBarProvider)
        _bar = bar
    End Sub

#End Region

#Region " ConfigureLanguageFeatures "

    ''' <summary>
    ''' Rebuilds the stemmer and exclusion phrases only when none exists yet or the language differs
    ''' from the stemmer's. Repeated calls with the same language are cheap and keep the existing
    ''' stemmer.
    ''' </summary>
    Public Shared Sub ConfigureLanguageFeatures(ByVal language As Language)
        If _stemmer Is Nothing OrElse _stemmer.Language <> language Then
            _language = language
            Select Case language
                Case Language.Danish
                    _stemmer = New Stemming.StemmerDA
                    _exclPhrases = New String() {"(undtagen", "( undtagen"}
                Case Language.Dutch
                    _stemmer = New Stemming.StemmerNL
                    _exclPhrases = New String() {"(m.u.v.", "( m.u.v. ", "(muv", "(ander"}
                Case Language.English
                    _stemmer = New Stemming.StemmerEN
                    _exclPhrases = New String() {"(excl", "(other than", "(not "}
                Case Language.French
                    _stemmer = New Stemming.StemmerFR
                    _exclPhrases = New String() {"(à l'excl", "(à l’excl", "(sauf ", "(autre"}
                ' German and Luxembourgish share the German stemmer and the same exclusion
                ' phrases.
                Case Language.German, Language.Luxembourgish
                    _stemmer = New Stemming.StemmerDE
                    _exclPhrases = New String() {"(ausg.", "(andere als"}
                Case Language.Portuguese
                    _stemmer = New Stemming.StemmerPT
                    _exclPhrases = New String() {"(expt.", "(excepto"}
                Case Language.Swedish
                    _stemmer = New Stemming.StemmerSV
                    _exclPhrases = New String() {"(exkl", "( exkl"}
                Case Language.Estonian
                    _stemmer = New Stemming.StemmerEU(Language.Estonian)
                    _exclPhrases = New String() {"(v.a", "( v.a"}
                ' With an empty phrase list, FindExcludedParts never matches, so no text is cut
                ' out for these languages.
                Case Else
                    ' Finnish, Greek, Hungarian, Italian, Latvian, Lithuanian
                    _stemmer = New Stemming.StemmerEU
                    _exclPhrases = New String() {}
            End Select
        End If
    End Sub

#End Region

#Region " XmlProgress "

    ''' <summary>
    ''' Forwards only every 100th progress event to the bar, resetting the counter each time. This
    ''' keeps bar updates cheap on large files.
    ''' </summary>
    Private Sub XmlProgress(ByVal sender As Object, ByVal e As Jalvedor.Xml.EventArgs)
        If _bar IsNot Nothing Then
            _barTicks += 1
            If _barTicks = MAX_BAR_TICKS Then
                _bar.Increment(e.Table)
                _barTicks = 0
            End If
        End If
    End Sub

#End Region

#Region " CreateAbbreviations "

    ''' <summary>
    ''' The full names are the schema's table and column names, and the values are the tags written
    ''' to and read from file. Cn8Data maps to itself, so the root element keeps its full name.
    ''' </summary>
    Public Shared Function CreateAbbreviations() As StringDictionary
        Return New StringDictionary() From {
             {"CN8Code", shtCN8Code} _
            , {"Description", shtDescription} _
            , {"FootNoteCodes", shtFootNoteCodes} _
            , {"FootNoteLiterals", shtFootNoteLiterals} _
            , {"FootNoteRef", shtFootNoteRef} _
            , {"HierarchyLevel", shtHierarchyLevel} _
            , {"IsNewOrChanged", shtIsNewOrChanged} _
            , {"IsOther", shtIsOther} _
            , {"Key", shtKey} _
            , {"KeyWord", shtKeyWord} _
            , {"KeyWords", shtKeyWords} _
            , {"KeywordLiterals", shtKeywordLiterals} _
            , {"OffKey", shtOffKey} _
            , {"OfficialText", shtOfficialText} _
            , {"RefLiteral", shtRefLiteral} _
            , {"SUqualifier", shtSUqualifier} _
            , {"Selected", shtSelected} _
            , {"SelfExpText", shtSelfExpText} _
            , {"Text", shtText} _
            , {"Texts", shtTexts} _
            , {"Cn8Data", "Cn8Data"}
        }
    End Function

#End Region

#Region " LookupKeywords "

    ''' <summary>
    ''' Browser-mode shorthand. The cn8Code argument is unused in that mode, so 0 is passed.
    ''' </summary>
    Private Shared Sub LookupKeywords(ByVal line As String, ByVal keywords As Hashtable, ByVal synonyms As Hashtable)
        LookupKeywords(line, keywords, synonyms, LookupAction.Browser, 0)
    End Sub

    ''' <summary>
    ''' Capitalises the first letter and lower-cases the rest, but only when the word does not
    ''' already start with an upper-case letter. "wOOD" becomes "Wood", "a" becomes "A", and "PVC"
    ''' stays "PVC". Null or empty input is returned as is.
    ''' </summary>
    Private Shared Function EnsureCorrectlyCased(ByVal word As String) As String
        If String.IsNullOrEmpty(word) Then
            Return word
        ElseIf Char.IsUpper(word.Chars(0)) Then
            Return word
        ElseIf word.Length = 1 Then
            Return Char.ToUpperInvariant(word.Chars(0))
        Else
            Return Char.ToUpperInvariant(word.Chars(0)) & word.Substring(1).ToLowerInvariant
        End If
    End Function

    ''' <summary>
    ''' Split line into words and add them to the keyword hash.
    ''' </summary>
    ''' <param name="line">The text to split into words.</param>
    ''' <param name="keywords">The collection of keywords.</param>
    ''' <param name="action">Perform this action for Browser, KeywordEditor and TngStorage</param>
    ''' <param name="cn8Code">The code referring to the corresponding row</param>
    Public Shared Sub LookupKeywords(ByVal line As String, ByVal keywords As Hashtable, _
        ByVal synonyms As Hashtable, ByVal action As LookupAction, ByVal cn8Code As Integer)
        Dim words() As String
        ' Cuts out at most one parenthesised exclusion before splitting, so words in it (as in
        ' "(excl. horses)") do not become keywords.
        line = RemoveExcludedParts(line)
        words = line.Split(_separationChars)
        For Each word As String In words
            ' Trimming happens before the length test. A word such as "A4" shrinks to "A" and is
            ' skipped as too short.
            word = word.Trim(_mukChars)
            Dim trimmed As String = Nothing
            ' Single-character words are ignored, so trimmed stays Nothing for them.
            If word.Length > 1 Then
                trimmed = EnsureCorrectlyCased(word)
            End If
            If trimmed IsNot Nothing Then
                Select Case action
                    Case LookupAction.Browser
                        ' A word seen before is skipped, and its synonyms are not expanded a
                        ' second time.
                        If keywords.ContainsKey(trimmed) Then Continue For
                        ' A Nothing value marks a word found directly in the text.
                        keywords.Add(trimmed, Nothing)
                        If synonyms.ContainsKey(trimmed) Then
                            For Each synonym As String In CStr(synonyms.Item(trimmed)).Split("|"c)
                                synonym = EnsureCorrectlyCased(synonym.Trim)
                                ' A synonym gets the source word as its value, unless it is
                                ' already present as a word of its own. FilterSexChapters later
                                ' uses this value as the row Description.
                                If Not keywords.ContainsKey(synonym) Then keywords.Add(synonym, trimmed)
                            Next
                        End If
                    Case LookupAction.KeywordEditor ' Any user word
                        Dim count As Object = keywords.Item(trimmed)
                        ' Counts occurrences: the first sighting stores 1, and each later one adds
                        ' 1.
                        If count Is Nothing Then keywords.Add(trimmed, 1) Else keywords.Item(trimmed) = CInt(count) + 1
                    Case LookupAction.TngStorage
                        ' Keywords longer than 37 characters are cut to their first 37 before
                        ' storing.
                        If trimmed.Length > 37 Then trimmed = trimmed.Substring(0, 37)
                        ' Each keyword and each of its synonyms collects the row's code in a list.
                        ' The same code is added again if the word repeats in the line.
                        AddKeywordCode(keywords, trimmed, cn8Code)
                        If synonyms.ContainsKey(trimmed) Then
                            For Each synonym As String In DirectCast(synonyms.Item(trimmed), String).Split("|"c)
                                AddKeywordCode(keywords, EnsureCorrectlyCased(synonym), cn8Code)
                            Next
                        End If
                End Select
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes the first exclusion phrase found, through its closing parenthesis. With the English
    ''' phrases, "Horses (excl. pure-bred) live" becomes "Horses  live". Without a closing
    ''' parenthesis, everything from the phrase to the end is removed.
    ''' </summary>
    Public Shared Function RemoveExcludedParts(ByVal line As String) As String
        Dim startPos As Int32 = -1
        Dim endPos As Int32 = -1
        If FindExcludedParts(line, startPos, endPos) Then
            If endPos < 0 Then endPos = line.Length - 1
            line = line.Substring(0, startPos) & line.Substring(endPos + 1)
        End If
        Return line
    End Function

    ''' <summary>
    ''' Tries the phrases in list order and stops at the first match. The match test is startPos
    ''' &gt; 0, so a phrase at the very start of the line does not count. endPos stays -1 when no
    ''' ")" follows the phrase.
    ''' </summary>
    Public Shared Function FindExcludedParts(ByVal line As String, ByRef startPos As Int32, ByRef endPos As Int32) As Boolean
        startPos = -1
        endPos = -1
        For Each exclPhrase As String In _exclPhrases
            ' IndexOf(String) uses a culture-sensitive, case-sensitive comparison.
            startPos = line.IndexOf(exclPhrase)
            If startPos > 0 Then
                endPos = line.IndexOf(")"c, startPos)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Keeps one ArrayList of codes per keyword, creating it on first use. The Hashtable's existing
    ''' values must be ArrayLists for the cast to succeed.
    ''' </summary>
    Public Shared Sub AddKeywordCode(ByVal keywords As Hashtable, ByVal keyword As String, ByVal code As Integer)
        Dim value As Object = keywords.Item(keyword)
        If value Is Nothing Then
            Dim newList As New ArrayList
            newList.Add(code)
            keywords.Add(keyword, newList)
        Else
            DirectCast(value, ArrayList).Add(code)
        End If
    End Sub

#End Region

#Region " FilterCn8 "

    ''' <summary>
    ''' Writes three filtered files in order: Text, Official and Self-explanatory. Each is written
    ''' through an encrypting CryptoIO writer with the abbreviation map, so output uses the short
    ''' tags. Needs _cn8Data loaded and _selectedChapters set, because every filter step tests
    ''' chapter membership.
    ''' </summary>
    Public Sub FilterCn8()
        Dim cryptoIO As Encryption.CryptoIO = Nothing
        Dim filteredData As Schemas.Cn8Data = Nothing
        Dim xmlWriter As Jalvedor.Xml.XmlShortWriter = Nothing
        Dim abbreviations As StringDictionary
        Try
            cryptoIO = New Encryption.CryptoIO
            abbreviations = CreateAbbreviations()

            ' Bar positions 0, 3 and 50 mark the start of each of the three phases.
            If _bar IsNot Nothing Then _bar.Show(0, "Filter Texts")
            filteredData = FilterTextChapters()
            Dim fileName As String = Browser.Instance.Deploy(Cn8Type.Text)
            ' Clears ReadOnly on the deployed file so it can be overwritten.
            FileSystem.Utility.ClearAttribute(fileName, FileAttributes.ReadOnly)
            If cryptoIO Is Nothing Then
                xmlWriter = New Jalvedor.Xml.XmlShortWriter(fileName, abbreviations)
            Else
                xmlWriter = New Jalvedor.Xml.XmlShortWriter(cryptoIO.Writer(fileName), abbreviations)
            End If
            ' The writer is closed and set to Nothing right after each file, so the Catch and
            ' Finally blocks only close one that failed mid-write.
            filteredData.WriteXml(xmlWriter)
            xmlWriter.Close()
            xmlWriter = Nothing

            If _bar IsNot Nothing Then _bar.Show(3, "Filter Official")
            filteredData = FilterOffChapters()
            fileName = Browser.Instance.Deploy(Cn8Type.Official)
            FileSystem.Utility.ClearAttribute(fileName, FileAttributes.ReadOnly)
            If cryptoIO Is Nothing Then
                xmlWriter = New Jalvedor.Xml.XmlShortWriter(fileName, abbreviations)
            Else
                xmlWriter = New Jalvedor.Xml.XmlShortWriter(cryptoIO.Writer(fileName), abbreviations)
            End If
            filteredData.WriteXml(xmlWriter)
            xmlWriter.Close()
            xmlWriter = Nothing

            If _bar IsNot Nothing Then _bar.Show(50, "Filter Self-Explanatory")
            ' FilterSexChapters also rebuilds the drop lists and replaces _cn8Data.Keywords, so it
            ' changes state beyond its return value.
            filteredData = FilterSexChapters()
            fileName = Browser.Instance.Deploy(Cn8Type.SelfExplanatory)
            FileSystem.Utility.ClearAttribute(fileName, FileAttributes.ReadOnly)
            If cryptoIO Is Nothing Then
                xmlWriter = New Jalvedor.Xml.XmlShortWriter(fileName, abbreviations)
            Else
                xmlWriter = New Jalvedor.Xml.XmlShortWriter(cryptoIO.Writer(fileName), abbreviations)
            End If
            filteredData.WriteXml(xmlWriter)
            xmlWriter.Close()
            xmlWriter = Nothing

        Catch ex As Exception
            If xmlWriter IsNot Nothing Then
                xmlWriter.Close()
                xmlWriter = Nothing
            End If
            FileSystem.Utility.DeleteFile(Browser.Instance.Deploy(Cn8Type.Text))
            FileSystem.Utility.DeleteFile(Browser.Instance.Deploy(Cn8Type.Official))
            FileSystem.Utility.DeleteFile(Browser.Instance.Deploy(Cn8Type.SelfExplanatory))
            Throw New EH.AppException(ex)
        Finally
            ' Only the last filtered dataset is disposed here. Earlier ones are replaced by
            ' reassignment.
            If filteredData IsNot Nothing Then
                filteredData.Dispose()
                filteredData = Nothing
            End If
            If xmlWriter IsNot Nothing Then
                xmlWriter.Close()
                xmlWriter = Nothing
            End If
            If cryptoIO IsNot Nothing Then
                cryptoIO.Dispose()
                cryptoIO = Nothing
            End If
            abbreviations = Nothing
            If _bar IsNot Nothing Then _bar.Reset()
        End Try
    End Sub

#End Region

#Region " FilterOffChapters "

    ''' <summary>
    ''' Official rows and footnote codes are kept only when their chapter is selected. Footnote
    ''' literals are all copied, since they have no key to filter on.
    ''' </summary>
    Private Function FilterOffChapters() As Schemas.Cn8Data
        Dim filteredData As New Schemas.Cn8Data
        For Each row As Schemas.Cn8Data.OfficialTextRow In _cn8Data.OfficialText
            ' The chapter is the first two digits of the key padded to 13. For example,
            ' 841500000080 becomes "0841500000080", giving chapter "08".
            If _selectedChapters.Contains(row.OffKey.ToString(CultureInfo.InvariantCulture).PadLeft(13, "0"c).Substring(0, 2)) Then
                filteredData.OfficialText.ImportRow(row)
            End If
        Next
        For Each row As Schemas.Cn8Data.FootNoteLiteralsRow In _cn8Data.FootNoteLiterals
            filteredData.FootNoteLiterals.ImportRow(row)
        Next
        For Each row As Schemas.Cn8Data.FootNoteCodesRow In _cn8Data.FootNoteCodes
            If _selectedChapters.Contains(row.OffKey.ToString(CultureInfo.InvariantCulture).PadLeft(13, "0"c).Substring(0, 2)) Then
                filteredData.FootNoteCodes.ImportRow(row)
            End If
        Next
        Return filteredData
    End Function

#End Region

#Region " FilterSexChapters "

    ''' <summary>
    ''' Builds the self-explanatory output and the keyword table in three passes. First it sorts
    ''' existing keyword rows into drop lists, code-linked synonyms and raw synonyms. Next it
    ''' collects words from the selected self-explanatory descriptions. Finally it merges those
    ''' words with stem-based deduplication. The order matters, because rawSynonyms must be filled
    ''' before LookupKeywords expands synonyms.
    ''' </summary>
    Private Function FilterSexChapters() As Schemas.Cn8Data
        Dim filteredData As New Schemas.Cn8Data
        ConfigureLanguageFeatures(Browser.Instance.Language)
        ' Both drop lists are recreated on every call, so earlier contents are discarded.
        _droplist = New Hashtable(StringComparer.InvariantCultureIgnoreCase)
        _quasiDroplist = New List(Of String)
        Dim rawKeywords As New Hashtable(StringComparer.InvariantCultureIgnoreCase)
        Dim rawSynonyms As New Hashtable(StringComparer.InvariantCultureIgnoreCase)
        ' remove "Numbers"
        For Each row As Schemas.Cn8Data.KeywordsRow In _cn8Data.Keywords
            ' A case-sensitive exact match on "*DROP*" puts the keyword in the drop list.
            If "*DROP*".Equals(row.Description) Then
                _droplist.Add(row.KeyWord, Nothing)
            ElseIf Jalvedor.Alternative.IsNumeric(row.KeyWord) Then
                ' A numeric keyword is treated as a code, and its chapter is its first two
                ' characters. Appending "00" means "5" gives "50" instead of failing on Substring.
                If _selectedChapters.Contains((row.KeyWord & "00").Substring(0, 2)) Then
                    ' process synonyms:
                    ' - add existing Description
                    ' - if Description doesn't exist yet, set Description to KeyWord
                    For Each synonym As String In row.Description.Split("|"c)
                        Dim existingRow As Schemas.Cn8Data.KeywordsRow = filteredData.Keywords.FindByKeyWord(synonym)
                        If existingRow Is Nothing Then
                            Dim newRow As Schemas.Cn8Data.KeywordsRow = filteredData.Keywords.NewKeywordsRow
                            newRow.Description = row.KeyWord
                            newRow.KeyWord = synonym
                            Try
                                filteredData.Keywords.AddKeywordsRow(newRow)
                            Catch ex As ConstraintException
                                newRow.IsDescriptionNull()
                            End Try
                        Else
                            existingRow.Description &= "|" & row.KeyWord
                        End If
                    Next
                End If
            ElseIf Not row.IsDescriptionNull AndAlso row.Description = "*QUASI-DROP*" Then
                _quasiDroplist.Add(row.KeyWord)
            Else
                ' Any other keyword maps to its description as a synonym list, with the first
                ' letter capitalised.
                rawSynonyms.Add(row.KeyWord, EnsureCorrectlyCased(row.Description))
            End If
        Next
        ' lookup keywords in Self Explanatory text
        For Each row As Schemas.Cn8Data.SelfExpTextRow In _cn8Data.SelfExpText
            If _selectedChapters.Contains(row.CN8Code.Substring(0, 2)) Then
                filteredData.SelfExpText.ImportRow(row)
                ' Two-character codes are chapter headings, and they are lower-cased before
                ' lookup. Their words are therefore stored as "Pvc" rather than "PVC", while words
                ' in other descriptions keep an initial capital if they have one.
                If row.CN8Code.Length = 2 Then
                    LookupKeywords(row.Description.ToLowerInvariant, rawKeywords, rawSynonyms)
                Else
                    LookupKeywords(row.Description, rawKeywords, rawSynonyms)
                End If
            End If
        Next

        ' FilterKeywords returns the info map (stem to "|"-joined synonym sources), not the best
        ' words. It also adds every keyword that loses to a shorter form with the same stem to
        ' _droplist.
        Dim firstWords As Dictionary(Of String, String) = FilterKeywords(rawKeywords, _droplist, True)
        ' add Values to filteredData.Keywords
        For Each rawKeyword As DictionaryEntry In rawKeywords
            Dim keyword As String = CStr(rawKeyword.Key)
            If Not _droplist.ContainsKey(keyword) Then
                Dim row As Schemas.Cn8Data.KeywordsRow = filteredData.Keywords.NewKeywordsRow
                Dim stemmedKey As String = _stemmer.Stem(keyword)
                row.KeyWord = keyword
                ' A non-Nothing value means the keyword came in only as a synonym. That source
                ' word becomes the Description, unless both stem alike.
                If rawKeyword.Value IsNot Nothing Then
                    Dim value As String = CStr(rawKeyword.Value)
                    Dim stemmedValue As String = _stemmer.Stem(value)
                    ' replace row.Description by value only if not equal to key
                    If stemmedKey <> stemmedValue Then row.Description = value
                End If
                ' save desc
                If row.IsDescriptionNull AndAlso firstWords.ContainsKey(stemmedKey) Then row.Description = firstWords.Item(stemmedKey)
                Try
                    Dim existingRow As Schemas.Cn8Data.KeywordsRow = filteredData.Keywords.FindByKeyWord(row.KeyWord)
                    ' A keyword that already exists as a code-linked synonym row is merged, with
                    ' "#" marking the text-derived part. For example, existing Airco "8415" plus a
                    ' text hit without a description gives "8415|#Airco".
                    If existingRow IsNot Nothing Then
                        If row.IsDescriptionNull Then
                            If existingRow.IsDescriptionNull Then
                                existingRow.Description = "#" & existingRow.KeyWord
                            Else
                                existingRow.Description &= "|#" & existingRow.KeyWord
                            End If
                        Else
                            If existingRow.IsDescriptionNull Then
                                existingRow.Description = "#" & row.Description
                            Else
                                existingRow.Description &= "|#" & row.Description
                            End If
                        End If
                    Else
                        filteredData.Keywords.AddKeywordsRow(row)
                    End If
                Catch ex As ConstraintException
                    row.IsDescriptionNull()
                Catch ex As Exception
                    ' Non-critical errors are ignored and that keyword is skipped. Critical ones
                    ' are rethrown.
                    EH.Handler.Ignore(ex)
                    If EH.Handler.IsCritical(ex) Then Throw
                End Try
            End If
        Next

        Dim portugueseVerbs() As String
        Dim portugueseNouns() As String
        ' For Portuguese, each listed word at index i is renamed to the word at the same index in
        ' the second array. This happens only when the second word is not already a keyword, to
        ' avoid a duplicate key.
        If _language = Language.Portuguese Then
            portugueseVerbs = New String() {"Destilem", "Fabrico", "Mede", "Operem", "Pese", "Pode", "Preparaçao", "Realiza", "Suína", "Utilizem"}
            portugueseNouns = New String() {"Destilado", "Fabricar", "Medida", "Operação", "Peso", "Poder", "Preparar", "Realizar", "Suínos", "Utilização"}
            For index As Integer = 0 To portugueseVerbs.Length - 1
                Dim row As Schemas.Cn8Data.KeywordsRow = filteredData.Keywords.FindByKeyWord(portugueseVerbs(index))
                If row IsNot Nothing AndAlso filteredData.Keywords.FindByKeyWord(portugueseNouns(index)) Is Nothing Then
                    row.KeyWord = portugueseNouns(index)
                End If
            Next
        End If

        ' Replaces the loaded keyword table with the filtered one, so later lookups on _cn8Data
        ' see only selected-chapter keywords.
        _cn8Data.Keywords.Clear()
        For Each row As Schemas.Cn8Data.KeywordsRow In filteredData.Keywords
            _cn8Data.Keywords.ImportRow(row)
        Next

        Return filteredData
    End Function

#End Region

#Region " FilterKeywords "

    ''' <summary>
    ''' Public entry that only updates the caller's droplist. The synonym info is not collected, so
    ''' the returned Nothing is discarded.
    ''' </summary>
    Public Shared Sub FilterKeywords(ByVal keywords As Hashtable, ByVal droplist As Hashtable)
        FilterKeywords(keywords, droplist, False)
    End Sub

    ''' <summary>
    ''' Groups keywords by stem and keeps one best word per stem. Every other word goes into
    ''' droplist, which is modified in place. A keyword with a Nothing stem is dropped outright.
    ''' </summary>
    Private Shared Function FilterKeywords(ByVal keywords As Hashtable, ByVal droplist As Hashtable, ByVal needValues As Boolean) As Dictionary(Of String, String)
        Dim firstWords As New Dictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase)
        Dim info As Dictionary(Of String, String) = Nothing
        If needValues Then info = New Dictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase)
        For Each rawKeyword As DictionaryEntry In keywords
            Dim keyword As String = CStr(rawKeyword.Key)
            If Not droplist.ContainsKey(keyword) Then
                ' Uses the shared stemmer, so ConfigureLanguageFeatures must have run first.
                Dim stemmedKey As String = _stemmer.Stem(keyword)
                If stemmedKey Is Nothing Then
                    droplist.Add(keyword, Nothing)
                Else
                    If firstWords.ContainsKey(stemmedKey) Then
                        ' A synonym source is recorded only when its stem differs from the
                        ' keyword's. It is also recorded only for the second and later keyword
                        ' with that stem, because the first one goes straight into firstWords.
                        If needValues AndAlso rawKeyword.Value IsNot Nothing Then
                            Dim value As String = CStr(rawKeyword.Value)
                            If _stemmer.Stem(value) <> stemmedKey Then
                                If info.ContainsKey(stemmedKey) Then
                                    info(stemmedKey) &= "|" & value
                                Else
                                    info.Add(stemmedKey, value)
                                End If
                            End If
                        End If
                        Dim currentBestKeyword As String = firstWords.Item(stemmedKey)
                        ' For example, with two keywords of lengths 6 and 5 sharing a stem, the
                        ' length-5 one is kept and the other is dropped. Hashtable enumeration
                        ' order is unspecified, so between equal-length words (outside Portuguese)
                        ' the one met first stays.
                        If KeywordIsBetter(keyword, currentBestKeyword) Then
                            If Not droplist.ContainsKey(currentBestKeyword) Then droplist.Add(currentBestKeyword, Nothing)
                            firstWords.Item(stemmedKey) = keyword
                        Else
                            If Not droplist.ContainsKey(keyword) Then droplist.Add(keyword, Nothing)
                        End If
                    Else
                        firstWords.Add(stemmedKey, keyword)
                    End If
                End If
            End If
        Next
        Return info
    End Function

#End Region

#Region " FilterTextChapters "

    ''' <summary>
    ''' Keeps text rows whose key divided by 1000 names a selected chapter, plus the row with key 0.
    ''' For example, OffKey 84123 gives 84 and chapter "84", and 5000 gives 5 and chapter "05".
    ''' </summary>
    Private Function FilterTextChapters() As Schemas.Cn8Data
        Dim filteredData As New Schemas.Cn8Data
        For Each row As Schemas.Cn8Data.TextsRow In _cn8Data.Texts
            ' This uses a non-short-circuit Or, so the chapter test is evaluated even for key 0.
            If _selectedChapters.Contains(((CLng(row.OffKey) \ 1000)).ToString("00", CultureInfo.InvariantCulture)) Or
             row.OffKey = 0 Then filteredData.Texts.ImportRow(row)
        Next
        Return filteredData
    End Function

#End Region

#Region " LoadLangAndYearDependentChapterList "

    ''' <summary>
    ''' Returns the chapter list with a Selected flag per row, or Nothing when the full file is
    ''' missing or the cached chapter file cannot be read. The cache is reused only when
    ''' FileSystem.Utility.FileIsDerivedFrom accepts it against the full file. Otherwise the list is
    ''' rebuilt from the full file's official text and saved as the new cache.
    ''' </summary>
    Public Function LoadLangAndYearDependentChapterList() As DataTable
        Dim chapterFile As String = Browser.Instance.Deploy(Cn8Type.Chapters)
        Dim fullFile As String = Browser.Instance.Deploy(Cn8Type.Full)
        If Not File.Exists(fullFile) Then
            Return Nothing
        End If
        Dim chapters As DataTable
        If FileSystem.Utility.FileIsDerivedFrom(fullFile, chapterFile) Then
            Dim ds As DataSet = Nothing
            Try
                ds = New DataSet
                ds.Locale = CultureInfo.InvariantCulture
                ds.ReadXml(chapterFile)
                chapters = ds.Tables("Chapters")
                ' Removing the table from the DataSet lets it outlive ds.Dispose and be returned.
                ds.Tables.Remove("Chapters")
            Catch ex As ArgumentException
                EH.Handler.Log(ex)
                ' An unreadable cache is deleted, so the next call rebuilds it from the full file.
                FileSystem.Utility.DeleteFile(chapterFile)
                Return Nothing
            Catch ex As System.Xml.XmlException
                EH.Handler.Log(ex)
                FileSystem.Utility.DeleteFile(chapterFile)
                Return Nothing
            Finally
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try
        Else
            chapters = New DataTable("Chapters")
            chapters.Locale = CultureInfo.InvariantCulture
            With chapters.Columns
                ' Key is a decimal so chapters sort inside their section, as in 16.84. See
                ' StoreChapters.
                .Add(New DataColumn("Key", GetType(Decimal)))
                .Add(New DataColumn("Selected", GetType(Boolean)))
                .Add(New DataColumn("Chapter", GetType(String)))
                .Add(New DataColumn("Description", GetType(String)))
            End With
            Dim xmlProc As New Jalvedor.Xml.XmlProcessor(6)
            ' StoreChapters writes into this field during Read. It is cleared afterwards, so the
            ' callback is only valid during this block.
            _chapterData = chapters
            Try
                ' Only the OffKey, Description and HierarchyLevel fields of official text are
                ' read.
                xmlProc.AddTable(shtOfficialText, New Jalvedor.Xml.StoreProcedure(AddressOf StoreChapters), New String() {"O", "D", "H"})
                xmlProc.Read(fullFile)
            Finally
                _chapterData = Nothing
                xmlProc.Dispose()
            End Try
            SaveChapters(chapters, Cn8Type.Chapters)
        End If
        LoadSelectedChapters()
        ' The guess runs when no selection exists at all. A list left over from an earlier call
        ' suppresses it, because the shared field is checked rather than the return value.
        If _selectedChapters Is Nothing Then GuessCN8Chapters()

        For Each row As DataRow In chapters.Rows
            ' Section rows have an empty Chapter and are never selected. With no selection at all,
            ' every chapter row is selected.
            If row("Chapter").ToString.Length <> 0 Then
                row("Selected") = _selectedChapters Is Nothing OrElse _selectedChapters.Contains(row("Chapter"))
            Else
                row("Selected") = False
            End If
        Next
        Return chapters
    End Function

#End Region

#Region " GuessCN8Chapters "

    ''' <summary>
    ''' Guesses selected chapters from the chapters of CN8 codes in ReturnLines, read from the
    ''' highest LineNumber backwards. It runs only when preselection is enabled and a PsiContext
    ''' exists. An empty table leaves _selectedChapters Nothing, so every chapter counts as
    ''' selected.
    ''' </summary>
    Private Sub GuessCN8Chapters()
        Dim lineCount As Int32
        If OverallContext.PreselectCN8 AndAlso PsiContext.Current IsNot Nothing Then
            Dim context As PsiContext = PsiContext.Current
            If _bar IsNot Nothing Then
                _bar.Show(Localisation.ResourceManager.GetCaption("Find") & " " & Localisation.ResourceManager.GetCaption(Common.FieldMaps.LineFields.CN8Code.ToString))
            End If
            Dim timeLimit As DateTime = DateTime.Now.AddSeconds(5)
            Dim dateLimit As DateTime = DateTime.Now.AddYears(-2)
            Dim recordset As ADODB.Recordset = Nothing
            Dim cn8Code As String = Nothing
            Try
                recordset = New ADODB.Recordset
                recordset.Open("ReturnLines", context.Connection.AdoConnection, ADODB.CursorTypeEnum.adOpenUnspecified, ADODB.LockTypeEnum.adLockUnspecified, ADODB.CommandTypeEnum.adCmdTableDirect)
                recordset.Index = "LineNumber"
                If Not (recordset.EOF And recordset.BOF) Then
                    recordset.MoveLast()
                    _selectedChapters = New ArrayList
                    Do While Not recordset.BOF
                        ' AndAlso binds tighter than OrElse. The scan stops after 5 seconds, or at
                        ' a line older than two years once more than 1000 lines have been read.
                        If DateTime.Now > timeLimit OrElse CDate(recordset.Fields(Common.FieldMaps.LineFields.ChangeDate).Value) < dateLimit AndAlso lineCount > 1000 Then
                            Exit Do
                        End If
                        cn8Code = recordset.Fields(Common.FieldMaps.LineFields.CN8Code).Value.ToString
                        ' Codes of two characters or fewer give no chapter and are skipped. The
                        ' first two characters of longer codes are added once each.
                        If cn8Code IsNot Nothing And cn8Code.Length > 2 Then
                            Dim chapter As String = cn8Code.Substring(0, 2)
                            If Not _selectedChapters.Contains(chapter) Then
                                _selectedChapters.Add(chapter)
                            End If
                        End If
                        lineCount += 1
                        ' The bar advances once every 500 lines.
                        If lineCount Mod 500 = 0 AndAlso _bar IsNot Nothing Then
                            _bar.Increment(True)
                        End If
                        recordset.MovePrevious()
                    Loop
                End If
            Catch ex As Exception
                ' Non-critical errors are reported and swallowed, keeping whatever chapters were
                ' gathered so far.
                EH.Handler.Report(ex, lineCount, cn8Code)
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex)
                End If
            Finally
                If recordset IsNot Nothing Then
                    If recordset.State = ADODB.ObjectStateEnum.adStateOpen Then
                        recordset.Close()
                    End If
                    recordset = Nothing
                End If
            End Try
            If _bar IsNot Nothing Then
                _bar.Reset()
            End If
        End If
    End Sub

#End Region

#Region " LoadSelectedChapters "

    ''' <summary>
    ''' Returns False and leaves the shared selection untouched when no SelectedChapters file
    ''' exists. Otherwise the selection is replaced with the file's first table.
    ''' </summary>
    Public Shared Function LoadSelectedChapters() As Boolean
        Dim fileName As String = Browser.Instance.Deploy(Cn8Type.SelectedChapters)
        If File.Exists(fileName) Then
            Dim ds As New DataSet With {.Locale = CultureInfo.InvariantCulture}
            ds.ReadXml(fileName)
            GetSelectedChapters(ds.Tables(0))
            ds.Dispose()
            Return True
        End If
        Return False
    End Function

    Private Shared Sub GetSelectedChapters(ByVal chapterData As DataTable)
        ' Always starts a new list, so chapters missing from the table end up deselected.
        _selectedChapters = New ArrayList
        For Each row As DataRow In chapterData.Rows
            If CBool(row("Selected")) Then _selectedChapters.Add(row("Chapter"))
        Next
    End Sub

#End Region

#Region " StoreChapters "

    ''' <summary>
    ''' XmlProcessor callback for official text. Only hierarchy levels 0 (sections) and 1 (chapters)
    ''' become rows, and deeper levels are ignored. Level 0 sets _currentSection, and level 1 rows
    ''' take their Key from it.
    ''' </summary>
    Private Sub StoreChapters(ByVal tableName As String, ByVal stringDictionary As StringDictionary)
        Dim hierarchyLevel As Int32 = Convert.ToInt32(Jalvedor.Alternative.ToCultureDecimal(stringDictionary(shtHierarchyLevel)))
        If hierarchyLevel < 2 Then
            Dim row As DataRow = _chapterData.NewRow
            With row
                Dim offKey As String = stringDictionary(shtOffKey).PadLeft(13, "0"c)
                If hierarchyLevel = 0 Then
                    _currentSection = Convert.ToInt32(offKey.Substring(0, 2), CultureInfo.InvariantCulture)
                    .Item("Key") = _currentSection
                    .Item("Chapter") = String.Empty
                Else
                    ' The chapter's two digits over 100 are added to the section number. For
                    ' example, section 16 with chapter "84" gives Key 16.84, so chapters sort
                    ' under their section.
                    .Item("Key") = _currentSection + (Convert.ToInt32(offKey.Substring(0, 2), CultureInfo.InvariantCulture) / 100)
                    .Item("Chapter") = offKey.Substring(0, 2)
                End If
                .Item("Selected") = True
                .Item("Description") = stringDictionary(shtDescription)
            End With
            _chapterData.Rows.Add(row)
        End If
    End Sub

#End Region

#Region " SaveChapters "

    ''' <summary>
    ''' Saves the table as XML at the deployed path for destination, creating its folder if needed.
    ''' A SelectedChapters save also refreshes the shared selection immediately.
    ''' </summary>
    Public Shared Sub SaveChapters(ByVal chapterData As DataTable, ByVal destination As Cn8Type)
        Dim ds As New DataSet With {.Locale = CultureInfo.InvariantCulture}
        ' A DataTable can belong to only one DataSet, so it is added just for writing and removed
        ' again, leaving it usable by the caller.
        ds.Tables.Add(chapterData)
        Dim fileName As String = Browser.Instance.Deploy(destination)
        FileSystem.Utility.CreateDirectoryForFile(fileName)
        FileSystem.Utility.ClearAttribute(fileName, FileAttributes.ReadOnly)
        ds.WriteXml(fileName)
        ds.Tables.Remove(chapterData)
        ds.Dispose()
        If destination = Cn8Type.SelectedChapters Then
            GetSelectedChapters(chapterData)
        End If
    End Sub

#End Region

#Region " KeywordBetterThanBest "

    ''' <summary>
    ''' Shorter wins. At equal length, a Portuguese keyword with one of the listed endings wins. Any
    ''' other tie keeps the current best.
    ''' </summary>
    Private Shared Function KeywordIsBetter(ByVal keyword As String, ByVal currentBestKeyword As String) As Boolean
        If keyword.Length < currentBestKeyword.Length Then
            Return True
        ElseIf keyword.Length = currentBestKeyword.Length AndAlso _language = Language.Portuguese Then
            If keyword.EndsWith("o") OrElse keyword.EndsWith("os") OrElse keyword.EndsWith("er") OrElse _
             keyword.EndsWith("es") OrElse keyword.EndsWith("ar") Then Return True
        End If
        Return False
    End Function

#End Region

#Region " LoadCn8Xml "

    ''' <summary>
    ''' Fills _cn8Data from cn8File, registering callbacks only for the table groups whose Cn8Type
    ''' flags are set in loadType. When loadType is exactly Full, the official, footnote-code and
    ''' self-explanatory callbacks keep only rows from selected chapters. Any failure is wrapped in
    ''' AppException with the file and load type.
    ''' </summary>
    Public Sub LoadCn8Xml(ByVal cn8File As String, ByVal loadType As Cn8Type)
        _loadType = loadType
        ConfigureLanguageFeatures(Browser.Instance.Language)
        Dim processor As Jalvedor.Xml.XmlProcessor = Nothing
        Try
            processor = New Jalvedor.Xml.XmlProcessor(6)
            ' Progress events from the processor drive the bar through XmlProgress.
            AddHandler processor.Progress, AddressOf XmlProgress

            If (_loadType And Cn8Type.Text) = Cn8Type.Text Then
                processor.AddTable(shtTexts, New Jalvedor.Xml.StoreProcedure(AddressOf StoreTexts), New String() {shtOffKey, shtText})
            End If

            ' Official text, footnote literals and footnote codes are loaded together under the
            ' Official flag.
            If (_loadType And Cn8Type.Official) = Cn8Type.Official Then
                processor.AddTable(shtOfficialText, New Jalvedor.Xml.StoreProcedure(AddressOf StoreOfficialText), New String() {shtOffKey, shtCN8Code, shtDescription, shtFootNoteRef, shtHierarchyLevel, shtIsNewOrChanged, shtSelected, shtSUqualifier})
                processor.AddTable(shtFootNoteLiterals, New Jalvedor.Xml.StoreProcedure(AddressOf StoreFootNoteLiterals), New String() {shtKey, shtText})
                processor.AddTable(shtFootNoteCodes, New Jalvedor.Xml.StoreProcedure(AddressOf StoreFootNoteCodes), New String() {shtOffKey, shtRefLiteral})
            End If

            ' Self-explanatory text and keywords are loaded together, since FilterSexChapters
            ' needs both.
            If (_loadType And Cn8Type.SelfExplanatory) = Cn8Type.SelfExplanatory Then
                processor.AddTable(shtSelfExpText, New Jalvedor.Xml.StoreProcedure(AddressOf StoreSelfExpText), New String() {shtCN8Code, shtDescription, shtFootNoteRef, shtHierarchyLevel, shtSelected, shtSUqualifier})
                processor.AddTable(shtKeyWords, New Jalvedor.Xml.StoreProcedure(AddressOf StoreKeywords), New String() {shtKeyWord, shtDescription})
            End If

            processor.Read(cn8File)
            If _bar IsNot Nothing Then _bar.Reset()
        Catch ex As Exception
            Throw New EH.AppException(ex, cn8File, loadType)
        Finally
            If processor IsNot Nothing Then
                processor.Close()
                processor.Dispose()
                RemoveHandler processor.Progress, AddressOf XmlProgress
            End If
            If _bar IsNot Nothing Then
                _bar.Reset()
            End If
            processor = Nothing
        End Try
    End Sub

#End Region

#Region " StoreFootNoteLiterals "

    ''' <summary>
    ''' Footnote literals are stored for every chapter, because their key is not a chapter key.
    ''' </summary>
    Private Sub StoreFootNoteLiterals(ByVal tableName As String, ByVal stringDictionary As StringDictionary)
        Dim newRow As Schemas.Cn8Data.FootNoteLiteralsRow = _cn8Data.FootNoteLiterals.NewFootNoteLiteralsRow
        newRow.Key = stringDictionary(shtKey)
        newRow.Text = stringDictionary(shtText)
        _cn8Data.FootNoteLiterals.Rows.Add(newRow)
    End Sub

#End Region

#Region " StoreFootNoteCodes "

    Private Sub StoreFootNoteCodes(ByVal tableName As String, ByVal stringDictionary As StringDictionary)
        ' The chapter filter applies only when loadType is exactly Full and a selection exists.
        ' The chapter is the first two of the key padded to 13 digits, as in FilterOffChapters.
        If _loadType <> Cn8Type.Full OrElse _selectedChapters Is Nothing OrElse _selectedChapters.Contains(stringDictionary(shtOffKey).PadLeft(13, "0"c).Substring(0, 2)) Then
            Dim newRow As Schemas.Cn8Data.FootNoteCodesRow = _cn8Data.FootNoteCodes.NewFootNoteCodesRow
            newRow.OffKey = Convert.ToDecimal(stringDictionary(shtOffKey), CultureInfo.InvariantCulture)
            newRow.RefLiteral = stringDictionary(shtRefLiteral)
            _cn8Data.FootNoteCodes.Rows.Add(newRow)
        End If
    End Sub

#End Region

#Region " StoreKeywords "

    ''' <summary>
    ''' A keyword that appears more than once collects all its descriptions, joined by "|". This
    ''' matches the synonym list that FilterSexChapters splits.
    ''' </summary>
    Private Sub StoreKeywords(ByVal tableName As String, ByVal stringDictionary As StringDictionary)
        Dim keyWord As String = stringDictionary(shtKeyWord)
        Dim newRow As Schemas.Cn8Data.KeywordsRow = _cn8Data.Keywords.FindByKeyWord(keyWord)
        If newRow IsNot Nothing Then
            With newRow
                .Description &= "|" & stringDictionary(shtDescription)
            End With
        Else
            newRow = _cn8Data.Keywords.NewKeywordsRow
            newRow.KeyWord = keyWord
            newRow.Description = stringDictionary(shtDescription)
            _cn8Data.Keywords.Rows.Add(newRow)
        End If
    End Sub

#End Region

#Region " StoreOfficialText "

    Private Sub StoreOfficialText(ByVal tableName As String, ByVal stringDictionary As StringDictionary)
        ' A missing OffKey is padded to thirteen zeros, giving chapter "00", and is stored as key
        ' 0.
        Dim offKey As String = If(stringDictionary(shtOffKey), String.Empty).PadLeft(13, "0"c)
        If _loadType <> Cn8Type.Full OrElse _selectedChapters Is Nothing OrElse _selectedChapters.Contains(offKey.Substring(0, 2)) Then
            Dim newRow As Schemas.Cn8Data.OfficialTextRow = _cn8Data.OfficialText.NewOfficialTextRow
            With newRow
                If stringDictionary(shtOffKey) Is Nothing Then
                    .OffKey = 0
                Else
                    .OffKey = Convert.ToInt64(stringDictionary(shtOffKey), CultureInfo.InvariantCulture)
                End If
                .CN8Code = stringDictionary(shtCN8Code)
                .Description = stringDictionary(shtDescription)
                .SUqualifier = stringDictionary(shtSUqualifier)
                .IsNewOrChanged = stringDictionary(shtIsNewOrChanged)
                .HierarchyLevel = Convert.ToInt32(stringDictionary(shtHierarchyLevel), CultureInfo.InvariantCulture)
                ' Leading and trailing dashes and spaces are removed before the language-specific
                ' prefix test. For example, English "- - Other" becomes "other", so IsOther is
                ' True.
                Dim trimmedDescription As String = .Description.Trim(New [Char]() {"-"c, " "c}).ToLower(CultureInfo.InvariantCulture)
                Select Case _language
                    Case Language.Danish
                        .IsOther = trimmedDescription.StartsWith("i andre", StringComparison.OrdinalIgnoreCase) OrElse _
                            trimmedDescription.StartsWith("andre", StringComparison.OrdinalIgnoreCase) OrElse _
                            trimmedDescription.StartsWith("af andre", StringComparison.OrdinalIgnoreCase)
                    Case Language.Dutch
                        .IsOther = trimmedDescription.StartsWith("ander", StringComparison.OrdinalIgnoreCase) OrElse _
                            trimmedDescription.StartsWith("van ander", StringComparison.OrdinalIgnoreCase)
                    Case Language.English
                        .IsOther = trimmedDescription.StartsWith("other", StringComparison.OrdinalIgnoreCase) OrElse _
                            trimmedDescription.StartsWith("of other", StringComparison.OrdinalIgnoreCase)
                    Case Language.Estonian
                        .IsOther = trimmedDescription.StartsWith("muu", StringComparison.OrdinalIgnoreCase)
                    Case Language.French
                        .IsOther = trimmedDescription.StartsWith("autre", StringComparison.OrdinalIgnoreCase) OrElse _
                            trimmedDescription.StartsWith("d'autre", StringComparison.OrdinalIgnoreCase) OrElse _
                            trimmedDescription.StartsWith("en autre", StringComparison.OrdinalIgnoreCase)
                    Case Language.German, Language.Luxembourgish
                        .IsOther = trimmedDescription.StartsWith("ander", StringComparison.OrdinalIgnoreCase) OrElse _
                            trimmedDescription.StartsWith("von ander", StringComparison.OrdinalIgnoreCase) OrElse _
                            trimmedDescription.StartsWith("in ander", StringComparison.OrdinalIgnoreCase) OrElse _
                            trimmedDescription.StartsWith("zu ander", StringComparison.OrdinalIgnoreCase) OrElse _
                            trimmedDescription.StartsWith("zur ander", StringComparison.OrdinalIgnoreCase)
                    Case Language.Portuguese
                        .IsOther = trimmedDescription.StartsWith("outr", StringComparison.OrdinalIgnoreCase) OrElse _
                            trimmedDescription.StartsWith("de outr", StringComparison.OrdinalIgnoreCase)
                    Case Language.Swedish
                        .IsOther = trimmedDescription.StartsWith("av anna", StringComparison.OrdinalIgnoreCase) OrElse _
                            trimmedDescription.StartsWith("anna", StringComparison.OrdinalIgnoreCase) OrElse _
                            trimmedDescription.StartsWith("andra", StringComparison.OrdinalIgnoreCase) OrElse _
                            trimmedDescription.StartsWith("av andr", StringComparison.OrdinalIgnoreCase)
                    ' These languages have no prefix test, so IsOther is left unset for their
                    ' rows.
                    Case Language.Finnish
                    Case Language.Greek
                    Case Language.Hungarian
                    Case Language.Italian
                    Case Language.Latvian
                    Case Language.Lithuanian
                End Select
                ' Only the exact text "True" (Boolean.TrueString) gives True, so "true" or "1"
                ' give False.
                .Selected = stringDictionary(shtSelected) = Boolean.TrueString
                .FootNoteRef = stringDictionary(shtFootNoteRef)
            End With
            _cn8Data.OfficialText.Rows.Add(newRow)
        End If
    End Sub

#End Region

#Region " StoreSelfExpText "

    Private Sub StoreSelfExpText(ByVal tableName As String, ByVal stringDictionary As StringDictionary)
        ' The chapter is the first two characters of the CN8 code. Under a Full load with a
        ' selection, a code shorter than two characters makes Substring throw.
        If _loadType <> Cn8Type.Full OrElse _selectedChapters Is Nothing OrElse _selectedChapters.Contains(stringDictionary(shtCN8Code).Substring(0, 2)) Then
            Dim newRow As Schemas.Cn8Data.SelfExpTextRow = _cn8Data.SelfExpText.NewSelfExpTextRow
            With newRow
                .CN8Code = stringDictionary(shtCN8Code)
                .Description = stringDictionary(shtDescription)
                ' HierarchyLevel is assigned from the string without conversion here, unlike
                ' StoreOfficialText.
                .HierarchyLevel = stringDictionary(shtHierarchyLevel)
                .SUqualifier = stringDictionary(shtSUqualifier)
                .FootNoteRef = stringDictionary(shtFootNoteRef)
                .Selected = stringDictionary(shtSelected) = Boolean.TrueString
            End With
            _cn8Data.SelfExpText.Rows.Add(newRow)
        End If
    End Sub

#End Region

#Region " StoreTexts "

    ''' <summary>
    ''' Texts are stored for every chapter. FilterTextChapters selects among them later.
    ''' </summary>
    Private Sub StoreTexts(ByVal tableName As String, ByVal stringDictionary As StringDictionary)
        Dim newRow As Schemas.Cn8Data.TextsRow = _cn8Data.Texts.NewTextsRow
        newRow.OffKey = Convert.ToDecimal(stringDictionary(shtOffKey), CultureInfo.InvariantCulture)
        newRow.Text = stringDictionary(shtText)
        _cn8Data.Texts.Rows.Add(newRow)
    End Sub

#End Region

#Region " Enums "

    ''' <summary>
    ''' Chooses what LookupKeywords records for each word. Browser records presence and synonym
    ''' sources, KeywordEditor records occurrence counts, and TngStorage records lists of CN8 codes.
    ''' </summary>
    Public Enum LookupAction
        Browser
        KeywordEditor
        TngStorage
    End Enum

#End Region

End Class

End Namespace
