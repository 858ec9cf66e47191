Namespace Stemming

    ''' <summary>
    ''' English stemmer: the Snowball English ("Porter2") algorithm. The regions R1 and R2 are
    ''' found once and keep their positions while the word gets shorter.
    ''' </summary>
    Public NotInheritable Class StemmerEN
        Inherits Stemmer

        ''' <summary>
        ''' Only lower-case y counts as a vowel, so a y that DoStem has marked as Y is treated as a
        ''' non-vowel by IsVowel and IsShortSyllable.
        ''' </summary>
        Private ReadOnly ENGLISH_VOWELS As Char() = "aeiouy".ToCharArray()

        ' Longest suffix first; "suffix=replacement".
        Private Shared ReadOnly STEP2 As String() = {"ization=ize", "ational=ate", "fulness=ful", "ousness=ous", "iveness=ive", _
            "tional=tion", "biliti=ble", "lessli=less", "entli=ent", "ation=ate", "alism=al", "aliti=al", "ousli=ous", _
            "iviti=ive", "fulli=ful", "enci=ence", "anci=ance", "abli=able", "izer=ize", "ator=ate", "alli=al", _
            "bli=ble", "ogi=og", "li="}
        ''' <summary>
        ''' Longest suffix first, because Replace acts on the first entry the word ends with. An
        ''' empty replacement deletes the suffix.
        ''' </summary>
        Private Shared ReadOnly STEP3 As String() = {"ational=ate", "tional=tion", "alize=al", "icate=ic", "iciti=ic", _
            "ative=", "ical=ic", "ness=", "ful="}
        ''' <summary>
        ''' Every entry here deletes its suffix. The longer forms come first, so "ement" is tried
        ''' before "ment" and "ent".
        ''' </summary>
        Private Shared ReadOnly STEP4 As String() = {"ement=", "ance=", "ence=", "able=", "ible=", "ment=", "ant=", "ent=", _
            "ism=", "ate=", "iti=", "ous=", "ive=", "ize=", "ion=", "al=", "er=", "ic="}

        Public Overrides ReadOnly Property Language() As Culture.EU.Language
            Get
                Return Culture.EU.Language.English
            End Get
        End Property

        ''' <summary>
        ''' Nothing gives Nothing. Words of up to two letters come back lower-cased and otherwise
        ''' unchanged, because the Word setter lower-cases them.
        ''' </summary>
        Public Overrides Function Stem(ByVal word As String) As String
            If word Is Nothing Then Return Nothing
            Me.Word = word
            If Length() > 2 AndAlso Not IsException() Then DoStem()
            Return Me.Word
        End Function

        ''' <summary>
        ''' Matches the lower-cased Input. A hit sets the final stem, or for the invariant words
        ''' keeps it, and returns True so that DoStem is skipped.
        ''' </summary>
        Private Function IsException() As Boolean
            Select Case Input
                Case "skis" : Word = "ski"
                Case "skies" : Word = "sky"
                Case "dying" : Word = "die"
                Case "lying" : Word = "lie"
                Case "tying" : Word = "tie"
                Case "idly" : Word = "idl"
                Case "gently" : Word = "gentl"
                Case "ugly" : Word = "ugli"
                Case "early" : Word = "earli"
                Case "only" : Word = "onli"
                Case "singly" : Word = "singl"
                Case "sky", "news", "howe", "atlas", "cosmos", "bias", "andes"
                Case Else : Return False
            End Select
            Return True
        End Function

        Private Sub DoStem()
            ' Length is above 2 here, so index 0 exists. Resetting Word also resets the regions,
            ' which are found again below.
            If Me(0) = "'"c Then Word = Word.Substring(1)
            For i As Integer = 0 To Length() - 1
                ' An initial y, or a y after a vowel, becomes Y. The check reads the buffer as it
                ' is being changed, so a y after an already marked Y stays lower-case.
                If Me(i) = "y"c AndAlso (i = 0 OrElse IsVowel(i - 1)) Then Me(i) = "Y"c
            Next
            If Word.StartsWith("gener", StringComparison.Ordinal) OrElse Word.StartsWith("arsen", StringComparison.Ordinal) Then
                R1 = 5
            ElseIf Word.StartsWith("commun", StringComparison.Ordinal) Then
                R1 = 6
            Else
                FindR1(ENGLISH_VOWELS)
            End If
            FindR2(ENGLISH_VOWELS)

            Step0()
            Step1a()
            ' These words are tested after Step1a and keep their form from there on.
            Select Case Word
                Case "inning", "outing", "canning", "herring", "earring", "proceed", "exceed", "succeed"
                Case Else
                    Step1b()
                    Step1c()
                    Replace(STEP2, R1)
                    Replace(STEP3, R1)
                    Replace(STEP4, R2)
                    Step5()
            End Select
            ' Undoes the y marking before the stem is returned.
            Word = Word.Replace("Y"c, "y"c)
        End Sub

        Private Function IsVowel(ByVal i As Integer) As Boolean
            Return StringUtil.IsOneOf(Me(i), ENGLISH_VOWELS)
        End Function

        Private Function Ends(ByVal suffix As String) As Boolean
            Return IsSuffix(suffix.ToCharArray())
        End Function

        Private Function HasVowelBefore(ByVal count As Integer) As Boolean
            For i As Integer = 0 To count - 1
                If IsVowel(i) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' The first count letters end in a short syllable.
        ''' </summary>
        Private Function IsShortSyllable(ByVal count As Integer) As Boolean
            ' Two letters are short when they are a vowel then a non-vowel, as in "at". Longer
            ' counts need non-vowel, vowel, non-vowel, with the last letter not w, x or Y, as in
            ' "hop".
            If count = 2 Then Return IsVowel(0) AndAlso Not IsVowel(1)
            Return count >= 3 AndAlso Not IsVowel(count - 3) AndAlso IsVowel(count - 2) AndAlso Not IsVowel(count - 1) _
                AndAlso "wxY".IndexOf(Me(count - 1)) < 0
        End Function

        Private Sub SetEnding(ByVal eraseCount As Integer, ByVal ending As String)
            TextErase(eraseCount)
            AppendText(ending.ToCharArray())
        End Sub

        Private Sub Step0()
            If Ends("'s'") Then
                TextErase(3)
            ElseIf Ends("'s") Then
                TextErase(2)
            ElseIf Ends("'") Then
                TextErase(1)
            End If
        End Sub

        Private Sub Step1a()
            If Ends("sses") Then
                TextErase(2)
            ElseIf Ends("ied") OrElse Ends("ies") Then
                ' "cries" has more than 4 letters, so two are erased to give "cri". "ties" loses
                ' one letter and becomes "tie".
                TextErase(If(Length() > 4, 2, 1))
            ElseIf Ends("us") OrElse Ends("ss") Then
            ElseIf Ends("s") AndAlso HasVowelBefore(Length() - 2) Then
                TextErase(1)
            End If
        End Sub

        Private Sub Step1b()
            If Ends("eedly") Then
                ' Removes "dly" to leave "ee", only in R1. When the suffix is outside R1 nothing
                ' changes and the ed/ing suffixes are not tried.
                If R1 <= Length() - 5 Then TextErase(3)
            ElseIf Ends("eed") Then
                If R1 <= Length() - 3 Then TextErase(1)
            Else
                ' The first suffix found ends the loop, even when its stem has no vowel.
                For Each suffix As String In New String() {"ingly", "edly", "ing", "ed"}
                    If Ends(suffix) Then
                        If HasVowelBefore(Length() - suffix.Length) Then
                            TextErase(suffix.Length)
                            If Ends("at") OrElse Ends("bl") OrElse Ends("iz") Then
                                AppendText("e"c)
                            ElseIf Length() >= 2 AndAlso Me(Length() - 1) = Me(Length() - 2) AndAlso "bdfgmnprt".IndexOf(Me(Length() - 1)) >= 0 Then
                                TextErase(1)
                            ElseIf R1 >= Length() AndAlso IsShortSyllable(Length()) Then
                                AppendText("e"c)
                            End If
                        End If
                        Exit For
                    End If
                Next
            End If
        End Sub

        Private Sub Step1c()
            ' "cry" becomes "cri", while "by" and "say" are kept.
            If Length() > 2 AndAlso (Ends("y") OrElse Ends("Y")) AndAlso Not IsVowel(Length() - 2) Then
                Me(Length() - 1) = "i"c
            End If
        End Sub

        ''' <summary>
        ''' The longest suffix of the table decides; it is replaced only when it lies in the region
        ''' (and, for ogi, li and ion, after the right letter).
        ''' </summary>
        Private Sub Replace(ByVal table() As String, ByVal region As Integer)
            For Each entry As String In table
                Dim parts() As String = entry.Split("="c)
                Dim suffix As String = parts(0)
                If Ends(suffix) Then
                    Dim start As Integer = Length() - suffix.Length
                    ' A longest suffix outside the region stops the step; shorter suffixes are not
                    ' tried. Regions never fall below 1, so start - 1 is a valid index below. For
                    ' "relational", R1 = 3 and start = 3, so it becomes "relate".
                    If region > start Then Return
                    If suffix = "ative" AndAlso R2 > start Then Return
                    If suffix = "ogi" AndAlso Me(start - 1) <> "l"c Then Return
                    If suffix = "li" AndAlso "cdeghkmnrt".IndexOf(Me(start - 1)) < 0 Then Return
                    If suffix = "ion" AndAlso Me(start - 1) <> "s"c AndAlso Me(start - 1) <> "t"c Then Return
                    SetEnding(suffix.Length, parts(1))
                    Return
                End If
            Next
        End Sub

        Private Sub Step5()
            Dim start As Integer = Length() - 1
            If Ends("e") Then
                ' For "hope", R1 = 3 and R2 = 4. R2 is past the e, and "hop" is a short syllable,
                ' so the e stays.
                If R2 <= start OrElse (R1 <= start AndAlso Not IsShortSyllable(start)) Then TextErase(1)
            ElseIf Ends("l") AndAlso R2 <= start AndAlso Me(start - 1) = "l"c Then
                TextErase(1)
            End If
        End Sub

    End Class

End Namespace
