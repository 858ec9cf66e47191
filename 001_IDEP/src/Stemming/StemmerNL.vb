Namespace Stemming

    ''' <summary>
    ''' Dutch stemmer: the Snowball Dutch algorithm. The regions R1 and R2 are found once and keep
    ''' their positions while the word gets shorter.
    ''' </summary>
    Public NotInheritable Class StemmerNL
        Inherits Stemmer

        Private ReadOnly DUTCH_VOWELS As Char() = "aeiouyè".ToCharArray()
        ''' <summary>
        ''' Each accented letter maps to the plain letter at the same index of PLAIN, so both
        ''' strings must keep equal length and matching order: ë at index 1 becomes e.
        ''' </summary>
        Private Const ACCENTED As String = "äëïöüáéíóú"
        Private Const PLAIN As String = "aeiouaeiou"
        ''' <summary>
        ''' Set by EEnding and read only by the "bar" branch of Step3b, so EEnding must run before
        ''' Step3b.
        ''' </summary>
        Private _eFound As Boolean

        Public Overrides ReadOnly Property Language() As Culture.EU.Language
            Get
                Return Culture.EU.Language.Dutch
            End Get
        End Property

        Public Overrides Function Stem(ByVal word As String) As String
            If word Is Nothing Then Return Nothing
            Me.Word = word
            ' Words of one or two letters come back unchanged, without accent removal.
            If Length() > 2 Then DoStem()
            Return Me.Word
        End Function

        Private Sub DoStem()
            ' Accents off; initial y, y after a vowel and i between vowels are marked Y and I.
            For i As Integer = 0 To Length() - 1
                Dim k As Integer = ACCENTED.IndexOf(Me(i))
                If k >= 0 Then Me(i) = PLAIN(k)
            Next
            For i As Integer = 0 To Length() - 1
                ' Marking runs left to right over letters already changed: in "ayy" the first y
                ' follows a and becomes Y, and the second follows that Y, which is no vowel, so it
                ' stays y.
                If Me(i) = "y"c AndAlso (i = 0 OrElse IsVowel(i - 1)) Then
                    Me(i) = "Y"c
                ElseIf Me(i) = "i"c AndAlso i > 0 AndAlso i < Length() - 1 AndAlso IsVowel(i - 1) AndAlso IsVowel(i + 1) Then
                    Me(i) = "I"c
                End If
            Next
            ' The regions are found after the marking, so FindR1 and FindR2 see marked letters as
            ' non-vowels; raising R1 to 3 afterwards leaves R2 as found.
            FindR1(DUTCH_VOWELS)
            FindR2(DUTCH_VOWELS)
            If R1 < 3 Then R1 = 3

            Step1()
            EEnding()
            Step3a()
            Step3b()
            Step4()
            ' The marks turn back into lowercase only after every step, since the steps rely on
            ' them being non-vowels.
            Word = Word.Replace("I"c, "i"c).Replace("Y"c, "y"c)
        End Sub

        Private Function IsVowel(ByVal i As Integer) As Boolean
            ' Indexes outside the word give False, so callers may test start - 1 or n - 4 without
            ' bounds checks of their own.
            Return i >= 0 AndAlso i < Length() AndAlso StringUtil.IsOneOf(Me(i), DUTCH_VOWELS)
        End Function

        Private Function Ends(ByVal suffix As String) As Boolean
            Return IsSuffix(suffix.ToCharArray())
        End Function

        Private Function InRegion(ByVal region As Integer, ByVal suffix As String) As Boolean
            ' True when the whole suffix starts at or after the region start: with Length 8 and
            ' "heden" the suffix starts at 3, so region 3 passes and region 4 fails.
            Return region <= Length() - suffix.Length
        End Function

        ''' <summary>
        ''' kk, dd and tt lose their last letter.
        ''' </summary>
        Private Sub Undouble()
            If Ends("kk") OrElse Ends("dd") OrElse Ends("tt") Then TextErase(1)
        End Sub

        ''' <summary>
        ''' A final "en" or "ene" in R1 after a non-vowel (but not after "gem") is deleted.
        ''' </summary>
        Private Sub EnEnding(ByVal suffix As String)
            Dim start As Integer = Length() - suffix.Length
            ' start > 0 requires a letter before the ending, and the "gem" test looks at the
            ' letters before it, so "gemen" keeps its ending.
            If InRegion(R1, suffix) AndAlso start > 0 AndAlso Not IsVowel(start - 1) _
                    AndAlso Not Word.Substring(0, start).EndsWith("gem", StringComparison.Ordinal) Then
                TextErase(suffix.Length)
                ' Undouble runs only after a deletion: "bakken" with R1 = 3 becomes "bakk" and
                ' then "bak".
                Undouble()
            End If
        End Sub

        Private Sub Step1()
            If Ends("heden") Then
                If InRegion(R1, "heden") Then
                    TextErase(5)
                    AppendText("h"c, "e"c, "i"c, "d"c)
                End If
            ElseIf Ends("ene") Then
                EnEnding("ene")
            ElseIf Ends("en") Then
                EnEnding("en")
            ElseIf Ends("se") OrElse Ends("s") Then
                ' When the word ends in "se", both letters go. The letter before must be a
                ' non-vowel other than j, so a word ending "js" keeps its s.
                Dim n As Integer = If(Ends("se"), 2, 1)
                Dim start As Integer = Length() - n
                If R1 <= start AndAlso start > 0 AndAlso Not IsVowel(start - 1) AndAlso Me(start - 1) <> "j"c Then TextErase(n)
            End If
        End Sub

        ''' <summary>
        ''' A final e in R1 after a non-vowel is deleted; the flag records it for "bar".
        ''' </summary>
        Private Sub EEnding()
            ' Reset on every call, including the second call from the "lijk" branch of Step3b.
            _eFound = False
            Dim start As Integer = Length() - 1
            If Ends("e") AndAlso R1 <= start AndAlso start > 0 AndAlso Not IsVowel(start - 1) Then
                TextErase(1)
                _eFound = True
                Undouble()
            End If
        End Sub

        Private Sub Step3a()
            Dim start As Integer = Length() - 4
            If Ends("heid") AndAlso R2 <= start AndAlso (start = 0 OrElse Me(start - 1) <> "c"c) Then
                TextErase(4)
                ' The en left in front of heid must still pass the R1 and non-vowel tests of
                ' EnEnding.
                If Ends("en") Then EnEnding("en")
            End If
        End Sub

        Private Sub Step3b()
            If Ends("end") OrElse Ends("ing") Then
                ' end and ing have the same length, so testing the region with "ing" serves both.
                If InRegion(R2, "ing") Then
                    TextErase(3)
                    Dim start As Integer = Length() - 2
                    ' After end or ing, a further ig in R2 that does not follow e is removed too;
                    ' otherwise the stem is undoubled.
                    If Ends("ig") AndAlso R2 <= start AndAlso (start = 0 OrElse Me(start - 1) <> "e"c) Then
                        TextErase(2)
                    Else
                        Undouble()
                    End If
                End If
            ElseIf Ends("ig") Then
                Dim start As Integer = Length() - 2
                If R2 <= start AndAlso (start = 0 OrElse Me(start - 1) <> "e"c) Then TextErase(2)
            ElseIf Ends("lijk") Then
                If InRegion(R2, "lijk") Then
                    TextErase(4)
                    EEnding()
                End If
            ElseIf Ends("baar") Then
                If InRegion(R2, "baar") Then TextErase(4)
            ElseIf Ends("bar") Then
                If InRegion(R2, "bar") AndAlso _eFound Then TextErase(3)
            End If
        End Sub

        ''' <summary>
        ''' A doubled a, e, o or u between non-vowels at the end loses one letter: maan, man.
        ''' </summary>
        Private Sub Step4()
            Dim n As Integer = Length()
            If n >= 4 AndAlso Not IsVowel(n - 1) AndAlso Me(n - 1) <> "I"c AndAlso Me(n - 2) = Me(n - 3) _
                    AndAlso "aeou".IndexOf(Me(n - 2)) >= 0 AndAlso Not IsVowel(n - 4) Then
                Dim last As Char = Me(n - 1)
                TextErase(1)
                Me(n - 2) = last
            End If
        End Sub

    End Class

End Namespace
