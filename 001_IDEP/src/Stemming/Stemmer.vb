Namespace Stemming

    ''' <summary>
    ''' Base of the language stemmers: a lower-case word buffer with the Snowball regions R1, R2
    ''' and RV, and the suffix helpers the language steps are written with. Suffix tests are
    ''' case-sensitive, so upper-case letters serve as the hashed (marked) vowels.
    ''' </summary>
    Public MustInherit Class Stemmer

        Private _input As String
        Private _text As System.Text.StringBuilder

        Public MustOverride Function Stem(ByVal word As String) As String

        Public MustOverride ReadOnly Property Language() As Culture.EU.Language

        ''' <summary>
        ''' Setting the word lower-cases it, makes it the Input and resets the regions to the end.
        ''' Nothing after Eliminate.
        ''' </summary>
        Public Property Word() As String
            Get
                If _text Is Nothing Then Return Nothing
                Return _text.ToString()
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then
                    _input = Nothing
                    _text = Nothing
                Else
                    _input = value.ToLowerInvariant()
                    _text = New System.Text.StringBuilder(_input)
                End If
                R1 = Length()
                R2 = R1
                Rv = R1
            End Set
        End Property

        ''' <summary>
        ''' The word as it was last set, lower-cased.
        ''' </summary>
        Public ReadOnly Property Input() As String
            Get
                Return _input
            End Get
        End Property

        Default Public Property Item(ByVal index As Integer) As Char
            Get
                Return _text(index)
            End Get
            Protected Set(ByVal value As Char)
                _text(index) = value
            End Set
        End Property

        Protected Property R1() As Integer
        Protected Property R2() As Integer
        Protected Property Rv() As Integer

        Protected Function Length() As Integer
            If _text Is Nothing Then Return 0
            Return _text.Length
        End Function

        Protected Function Equal(ByVal s As String) As Boolean
            Return String.Equals(Word, s, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Drops the word: stop words stem to Nothing.
        ''' </summary>
        Protected Sub Eliminate()
            _text = Nothing
            UpdateRSections()
        End Sub

        Protected Sub TextErase(ByVal count As Integer)
            _text.Length = Math.Max(0, _text.Length - count)
        End Sub

        Protected Sub AppendText(ByVal ParamArray c() As Char)
            _text.Append(c)
        End Sub

        ''' <summary>
        ''' Pulls the regions back inside a word that has become shorter.
        ''' </summary>
        Protected Sub UpdateRSections()
            Dim len As Integer = Length()
            If R1 > len Then R1 = len
            If R2 > len Then R2 = len
            If Rv > len Then Rv = len
        End Sub

#Region " Regions "

        Private Function IsVowelAt(ByVal i As Integer, ByVal vowels() As Char) As Boolean
            Return i >= 0 AndAlso i < Length() AndAlso Array.IndexOf(vowels, _text(i)) >= 0
        End Function

        ''' <summary>
        ''' The position after the first non-vowel that follows a vowel, searching from start.
        ''' </summary>
        Private Function RegionAfter(ByVal start As Integer, ByVal vowels() As Char) As Integer
            Dim len As Integer = Length()
            Dim i As Integer = start
            While i < len AndAlso Not IsVowelAt(i, vowels)
                i += 1
            End While
            While i < len AndAlso IsVowelAt(i, vowels)
                i += 1
            End While
            Return Math.Min(i + 1, len)
        End Function

        Protected Sub FindR1(ByVal vowels() As Char)
            R1 = RegionAfter(0, vowels)
        End Sub

        Protected Sub FindR2(ByVal vowels() As Char)
            R2 = RegionAfter(R1, vowels)
        End Sub

        ''' <summary>
        ''' Two leading vowels: after the third letter; par, col and tap: after them; otherwise
        ''' after the first vowel that is not the first letter.
        ''' </summary>
        Protected Sub FindFrenchRv(ByVal vowels() As Char)
            Dim len As Integer = Length()
            If len < 3 Then
                Rv = len
            ElseIf IsVowelAt(0, vowels) AndAlso IsVowelAt(1, vowels) Then
                Rv = 3
            ElseIf Word.StartsWith("par", StringComparison.Ordinal) OrElse Word.StartsWith("col", StringComparison.Ordinal) OrElse _
                    Word.StartsWith("tap", StringComparison.Ordinal) Then
                Rv = 3
            Else
                Dim i As Integer = 1
                While i < len AndAlso Not IsVowelAt(i, vowels)
                    i += 1
                End While
                Rv = Math.Min(i + 1, len)
            End If
        End Sub

        ''' <summary>
        ''' Second letter a non-vowel: after the next vowel; two leading vowels: after the next
        ''' non-vowel; otherwise after the third letter.
        ''' </summary>
        Protected Sub FindPortugueseRv(ByVal vowels() As Char)
            Dim len As Integer = Length()
            Dim i As Integer = 2
            If len < 3 Then
                Rv = len
            ElseIf Not IsVowelAt(1, vowels) Then
                While i < len AndAlso Not IsVowelAt(i, vowels)
                    i += 1
                End While
                Rv = Math.Min(i + 1, len)
            ElseIf IsVowelAt(0, vowels) Then
                While i < len AndAlso IsVowelAt(i, vowels)
                    i += 1
                End While
                Rv = Math.Min(i + 1, len)
            Else
                Rv = 3
            End If
        End Sub

#End Region

#Region " Searching "

        Protected Function FindLastOf(ByVal chars() As Char) As Integer
            For i As Integer = Length() - 1 To 0 Step -1
                If Array.IndexOf(chars, _text(i)) >= 0 Then Return i
            Next
            Return -1
        End Function

        Protected Function FindLastNotOf(ByVal chars() As Char) As Integer
            For i As Integer = Length() - 1 To 0 Step -1
                If Array.IndexOf(chars, _text(i)) < 0 Then Return i
            Next
            Return -1
        End Function

        Protected Function IsSuffix(ByVal ParamArray c() As Char) As Boolean
            Dim len As Integer = Length()
            If c.Length > len Then Return False
            For i As Integer = 0 To c.Length - 1
                If _text(len - c.Length + i) <> c(i) Then Return False
            Next
            Return True
        End Function

        Protected Function IsSuffixInR1(ByVal ParamArray c() As Char) As Boolean
            Return IsSuffix(c) AndAlso R1 <= Length() - c.Length
        End Function

        Protected Function IsSuffixInR2(ByVal ParamArray c() As Char) As Boolean
            Return IsSuffix(c) AndAlso R2 <= Length() - c.Length
        End Function

        Protected Function IsSuffixInRv(ByVal ParamArray c() As Char) As Boolean
            Return IsSuffix(c) AndAlso Rv <= Length() - c.Length
        End Function

        ''' <summary>
        ''' The arguments are the suffix letters followed by a Boolean: the result when the suffix
        ''' is found outside the region (True stops a chain of shorter suffixes).
        ''' </summary>
        Protected Function DeleteIfIsInR1(ByVal ParamArray args() As Object) As Boolean
            Return DeleteIfIsIn(R1, args)
        End Function

        Protected Function DeleteIfIsInR2(ByVal ParamArray args() As Object) As Boolean
            Return DeleteIfIsIn(R2, args)
        End Function

        Protected Function DeleteIfIsInRV(ByVal ParamArray args() As Object) As Boolean
            Return DeleteIfIsIn(Rv, args)
        End Function

        Private Function DeleteIfIsIn(ByVal region As Integer, ByVal args() As Object) As Boolean
            Dim suffix(args.Length - 2) As Char
            For i As Integer = 0 To suffix.Length - 1
                suffix(i) = CChar(args(i))
            Next
            If Not IsSuffix(suffix) Then Return False
            If region <= Length() - suffix.Length Then
                TextErase(suffix.Length)
                UpdateRSections()
                Return True
            End If
            Return CBool(args(args.Length - 1))
        End Function

#End Region

#Region " Hashing "

        ''' <summary>
        ''' Marks u and i between vowels, y next to a vowel and u after q as U, I and Y.
        ''' </summary>
        Protected Sub HashFrenchYui(ByVal vowels() As Char)
            For i As Integer = 0 To Length() - 1
                Dim c As Char = _text(i)
                Dim before As Boolean = IsVowelAt(i - 1, vowels)
                Dim after As Boolean = IsVowelAt(i + 1, vowels)
                If (c = "u"c OrElse c = "i"c) AndAlso before AndAlso after Then
                    _text(i) = Char.ToUpperInvariant(c)
                ElseIf c = "y"c AndAlso (before OrElse after) Then
                    _text(i) = "Y"c
                ElseIf c = "u"c AndAlso i > 0 AndAlso _text(i - 1) = "q"c Then
                    _text(i) = "U"c
                End If
            Next
        End Sub

        Protected Sub UnhashFrenchYui()
            If _text Is Nothing Then Return
            _text.Replace("U"c, "u"c).Replace("I"c, "i"c).Replace("Y"c, "y"c)
        End Sub

        ''' <summary>
        ''' Marks u and y between vowels as U and Y.
        ''' </summary>
        Protected Sub HashGermanYu(ByVal vowels() As Char)
            For i As Integer = 1 To Length() - 2
                Dim c As Char = _text(i)
                If (c = "u"c OrElse c = "y"c) AndAlso IsVowelAt(i - 1, vowels) AndAlso IsVowelAt(i + 1, vowels) Then
                    _text(i) = Char.ToUpperInvariant(c)
                End If
            Next
        End Sub

        Protected Sub UnhashGermanYu()
            If _text Is Nothing Then Return
            _text.Replace("U"c, "u"c).Replace("Y"c, "y"c)
        End Sub

        Protected Sub RemoveGermanUmlauts()
            If _text Is Nothing Then Return
            _text.Replace("ä"c, "a"c).Replace("ö"c, "o"c).Replace("ü"c, "u"c)
        End Sub

        Protected Sub RemoveGermanUmlauts(ByVal vowels() As Char)
            RemoveGermanUmlauts()
        End Sub

#End Region

    End Class

End Namespace
