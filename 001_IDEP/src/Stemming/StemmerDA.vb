' Reduces a Danish word to a stem by deleting inflectional endings, working on the Word state held
' by the Stemmer base class. Stem stores the input, DoStem checks a fixed exception list and then
' runs Step1 to Step4 in that order, and Stem returns whatever Word holds afterwards. Most
' deletions are limited to the R1 region found from the vowel set, and every explicit TextErase is
' followed by UpdateRSections so later steps test endings against the shortened word. Words under
' three letters, listed exceptions and words with no R1 region come back unchanged.
Imports Culture.EU

Namespace Stemming
    ''' <remarks>
    ''' <para>
    ''' http://en.wikipedia.org/wiki/Danish_language
    ''' </para>
    ''' 
    ''' <para>
    ''' http://snowball.tartarus.org/algorithms/danish/stemmer.html
    ''' </para>
    ''' </remarks>
    Public NotInheritable Class StemmerDA : Inherits Stemmer


        Private Const LOWER_O_STROKE As Char = "ø"
        ''' <summary>
        ''' Vowel set passed to FindR1, and used by Step4 so that a doubled vowel is never
        ''' undoubled.
        ''' </summary>
        Private ReadOnly _vowels As Char() = "aeiouyæåø".ToCharArray()
        ''' <summary>
        ''' Letters that may stand before a final s for Step1 to drop it; s and e are not in the
        ''' list.
        ''' </summary>
        Private ReadOnly DANISH_ALPHABET As Char() = "abcdfghjklmnoprtvyzå".ToCharArray()


        Public Overrides ReadOnly Property Language() As Language
            Get
                Return Language.Danish
            End Get
        End Property

        ''' <summary>
        ''' Returns the stem by loading word into the shared Word state, running DoStem and reading
        ''' Word back, so one instance holds one word at a time.
        ''' </summary>
        Public Overrides Function Stem(ByVal word As String) As String
            Me.Word = word
            DoStem()
            Return Me.Word
        End Function

        Private Sub DoStem()
            If Length() >= 3 AndAlso Not IsException() Then
                ' If R1 equals Length the word has no R1 region, so no ending can be deleted and
                ' the word is returned as given.
                FindR1(_vowels)
                If R1 = Length() Then Return

                ' Moving R1 to at least 3 means R1-guarded deletions keep the first three letters;
                ' for example, an R1 of 2 on a seven-letter word becomes 3.
                If R1 < 3 Then R1 = 3

                Step1()
                Step2()
                Step3()
                Step4()
            End If
        End Sub

        ''' <remarks>
        ''' lacking in the definition that the users have provided it. could have performance implications
        ''' </remarks>
        Private Function IsException() As Boolean
            ' Matches the whole input against a fixed list, switching on length first so only the
            ' candidates of that length are compared; a match makes DoStem skip every step.
            Select Case Length()
                Case 3
                    Select Case Input
                        Case "bøg", "ask", "fod" : Return True
                    End Select

                Case 4
                    Select Case Input
                        Case "aske", "vild", "file", "fjer", "flis", "huds", "laks", "skal", "slag" : Return True
                    End Select

                Case 5
                    Select Case Input
                        Case "bøger", "vildt", "filet", "foder", "puder", "seler", "selen" : Return True
                    End Select

                Case 6
                    Select Case Input
                        Case "filter", "fliser", "lodder", "pudder" : Return True
                    End Select

                Case 7
                    Select Case Input
                        Case "cigaret", "skaller", "slagger" : Return True
                    End Select

                Case 9
                    Select Case Input
                        Case "afbrydere" : Return True
                    End Select
            End Select

            Return False
        End Function

        Private Sub Step1()
            ' Endings are ordered by length, longest first, so a longer ending such as erende wins
            ' over ende or e; OrElse stops at the first call that returns True, which also skips
            ' the final s rule below.
            If DeleteIfIsInR1("e"c, "r"c, "e"c, "n"c, "d"c, "e"c, "s"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "r"c, "e"c, "n"c, "d"c, "e"c, False) OrElse _
                    DeleteIfIsInR1("h"c, "e"c, "d"c, "e"c, "n"c, "s"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "t"c, "h"c, "e"c, "d"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "r"c, "e"c, "d"c, "e"c, False) OrElse _
                    DeleteIfIsInR1("h"c, "e"c, "d"c, "e"c, "n"c, False) OrElse _
                    DeleteIfIsInR1("h"c, "e"c, "d"c, "e"c, "r"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "n"c, "d"c, "e"c, "s"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "r"c, "n"c, "e"c, "s"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "r"c, "e"c, "n"c, "s"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "r"c, "e"c, "t"c, "s"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "r"c, "e"c, "s"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "n"c, "e"c, "s"c, False) OrElse _
                    DeleteIfIsInR1("h"c, "e"c, "d"c, "s"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "r"c, "e"c, "r"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "r"c, "e"c, "n"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "r"c, "n"c, "e"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "n"c, "d"c, "e"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "r"c, "e"c, "d"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "r"c, "e"c, "t"c, False) OrElse _
                    DeleteIfIsInR1("h"c, "e"c, "d"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "t"c, "s"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "r"c, "e"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "n"c, "e"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "n"c, "s"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "r"c, "s"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "t"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "s"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "r"c, False) OrElse _
                    DeleteIfIsInR1("e"c, "n"c, False) OrElse _
                    DeleteIfIsInR1("e"c, False) Then Return

            ' A final s in R1 is dropped only when the letter before it is in DANISH_ALPHABET; for
            ' example, a word ending in ks loses the s, while one ending in ss or es keeps it.
            If IsSuffixInR1("s"c) AndAlso Length() >= 2 AndAlso StringUtil.IsOneOf(Me(Length() - 2), DANISH_ALPHABET) Then
                TextErase(1)
                UpdateRSections()
            End If
        End Sub

        Private Sub Step2()
            ' Each of the endings gd, dt, gt and kt loses only its last letter, so a word ending
            ' in gd ends in g afterwards; the branches are exclusive because a word ends in at
            ' most one of them.
            If IsSuffixInR1("g"c, "d"c) Then
                TextErase(1)
                UpdateRSections()

            ElseIf IsSuffixInR1("d"c, "t"c) Then
                TextErase(1)
                UpdateRSections()

            ElseIf IsSuffixInR1("g"c, "t"c) Then
                TextErase(1)
                UpdateRSections()

            ElseIf IsSuffixInR1("k"c, "t"c) Then
                TextErase(1)
                UpdateRSections()
            End If
        End Sub

        Private Sub Step3()
            ' igst is tested over the whole word, not only R1, and cut to ig, which one of the lig
            ' or ig tests below can then delete if it lies in R1.
            If IsSuffix("i"c, "g"c, "s"c, "t"c) Then
                TextErase(2)
                UpdateRSections()
            End If

            ' After removing elig, lig, els or ig, Step2 runs again so that a newly exposed ending
            ' such as gd or kt is also trimmed; for løst only the final t is dropped and Step2 is
            ' not repeated.
            If DeleteIfIsInR1("e"c, "l"c, "i"c, "g"c, False) Then
                Step2()
            ElseIf IsSuffixInR1("l"c, "ø"c, "s"c, "t"c) Then
                TextErase(1)
                UpdateRSections()
            ElseIf DeleteIfIsInR1("l"c, "i"c, "g"c, False) Then
                Step2()
            ElseIf DeleteIfIsInR1("e"c, "l"c, "s"c, False) Then
                Step2()
            ElseIf DeleteIfIsInR1("i"c, "g"c, False) Then
                Step2()
            End If
        End Sub

        Private Sub Step4()
            ' Undoubles a final consonant pair whose last letter lies in R1: a word ending in tt
            ' loses one t, while a doubled vowel stays because the _vowels test rejects it.
            If Length() >= 2 AndAlso R1 <= Length() - 1 AndAlso Me(Length() - 2) = Me(Length() - 1) AndAlso Not StringUtil.IsOneOf(Me(Length() - 2), _vowels) Then
                TextErase(1)
                UpdateRSections()
            End If
        End Sub
    End Class
End Namespace
