' Reduces a German word to a stem through the Word state shared with the Stemmer base class.
' DoStem first handles very short words and a small exception list, then brackets the suffix steps
' between HashGermanYu and UnhashGermanYu, finding R1 and R2 from the German vowel set before
' Step1, Step2 and Step3 run in that order. Step1 and Step2 cut endings inside R1, while Step3
' mostly works in R2, and every explicit TextErase is followed by UpdateRSections. On every path
' except a listed exception, umlauts are removed before Word is returned.
Imports Culture.EU

Namespace Stemming
    ''' <remarks>
    ''' http://en.wikipedia.org/wiki/German_language
    ''' http://en.wikipedia.org/wiki/German_orthography
    ''' http://en.wikipedia.org/wiki/German_grammar
    ''' 
    ''' http://snowball.tartarus.org/algorithms/german/stemmer.html
    ''' </remarks>
    Public NotInheritable Class StemmerDE : Inherits Stemmer


        ''' <summary>
        ''' Vowel set passed to HashGermanYu, FindR1, FindR2 and the final RemoveGermanUmlauts call.
        ''' </summary>
        Private ReadOnly GERMAN_VOWELS As Char() = "aeiouüyäö".ToCharArray()


        Public Overrides ReadOnly Property Language() As Language
            Get
                Return Language.German
            End Get
        End Property

        ''' <summary>
        ''' A Nothing word returns Nothing without touching Word; any other word goes through
        ''' DoStem.
        ''' </summary>
        Public Overrides Function Stem(ByVal word As String) As String
            If word Is Nothing Then
                Return Nothing
            Else
                Me.Word = word
                DoStem()
                Return Me.Word
            End If
        End Function

        Private Sub DoStem()
            ' Words under two characters skip every suffix step and only have umlauts removed.
            If Length() < 2 Then
                RemoveGermanUmlauts()
                Return
            End If

            If IsException() Then Return

            ' HashGermanYu runs only after the exception check, and each later return is preceded
            ' by UnhashGermanYu, so every marking it adds is undone before the word is returned.
            HashGermanYu(GERMAN_VOWELS)

            FindR1(GERMAN_VOWELS)
            If R1 = Length() Then
                RemoveGermanUmlauts()
                UnhashGermanYu()
                Return
            End If

            FindR2(GERMAN_VOWELS)

            ' Raising R1 to 3 after R2 is found means R1-guarded endings keep at least three
            ' leading letters, while R2 stays where FindR2 put it.
            If R1 < 3 Then R1 = 3

            Step1()
            Step2()
            Step3()


            RemoveGermanUmlauts(GERMAN_VOWELS)
            UnhashGermanYu()
        End Sub


        ''' <summary>
        ''' Compares the whole input by length; handys rewrites Word to handy before returning True,
        ''' so DoStem returns that form, while öl, eisen and handy come back as given.
        ''' </summary>
        Private Function IsException() As Boolean
            Select Case Length()
                Case 2
                    Select Case Input
                        Case "öl" : Return True
                    End Select

                Case 5
                    Select Case Input
                        Case "eisen" : Return True
                        Case "handy" ' Handy handy (Handys handy) seems like German slang and it stemmed to hand 
                            Return True
                    End Select

                Case 6
                    Select Case Input
                        Case "handys"
                            Word = "handy" ' Handy handy (Handys handy) seems like German slang and it stemmed to hand 
                            Return True
                    End Select
            End Select

            Return False
        End Function


        Private Sub Step1()
            ' The first removal in R1 ends the step; ern is tried before er, and es, en and em
            ' before a bare e, so the longer ending wins.
            If DeleteIfIsInR1("e"c, "r"c, "n"c, True) OrElse _
                    DeleteIfIsInR1("e"c, "r"c, True) OrElse _
                    DeleteIfIsInR1("e"c, "s"c, True) OrElse _
                    DeleteIfIsInR1("e"c, "n"c, True) OrElse _
                    DeleteIfIsInR1("e"c, "m"c, True) OrElse _
                    DeleteIfIsInR1("e"c, True) Then Return

            ' A final s in R1 goes only after one of bdfghklmnrt; for example, a word ending in ts
            ' loses the s, while one ending in us keeps it.
            If IsSuffixInR1("s"c) AndAlso StringUtil.IsOneOf(Me(Length() - 2), "bdfghklmnrt".ToCharArray()) Then
                TextErase(1)
                UpdateRSections()
            End If
        End Sub

        Private Sub Step2()
            If DeleteIfIsInR1("e"c, "s"c, "t"c, True) OrElse _
                    DeleteIfIsInR1("e"c, "r"c, True) OrElse _
                    DeleteIfIsInR1("e"c, "n"c, True) Then Return

            ' Length minus 3 is the letter before st; a six-letter word ending in mst loses st
            ' when it lies in R1, but after r or s the ending stays, since neither is in this
            ' list.
            If Length() >= 6 AndAlso IsSuffixInR1("s"c, "t"c) AndAlso StringUtil.IsOneOf(Me(Length() - 3), "bdfghklmnt".ToCharArray()) Then
                TextErase(2)
                UpdateRSections()
            End If
        End Sub

        Private Sub Step3()
            ' After heit or lich in R2, er and then en are tried in R1; after keit, lich and then
            ' ig are tried in R2, so one more ending may follow the first.
            If DeleteIfIsInR2("h"c, "e"c, "i"c, "t"c, True) OrElse _
                   DeleteIfIsInR2("l"c, "i"c, "c"c, "h"c, True) Then
                If Not DeleteIfIsInR1("e"c, "r"c, True) Then DeleteIfIsInR1("e"c, "n"c, True)
            ElseIf DeleteIfIsInR2("k"c, "e"c, "i"c, "t"c, True) Then
                If Not DeleteIfIsInR2("l"c, "i"c, "c"c, "h"c, True) Then DeleteIfIsInR2("i"c, "g"c, True)
            ElseIf IsSuffix("i"c, "s"c, "c"c, "h"c) Then
                ' Length minus 5 is the letter before isch; isch goes only when it starts in R2
                ' and that letter is not e.
                If Length() >= 5 AndAlso R2 <= Length() - 4 AndAlso Me(Length() - 5) <> "e"c Then
                    TextErase(4)
                    UpdateRSections()
                End If
            ElseIf DeleteIfIsInR2("e"c, "n"c, "d"c, True) Then
                ' After end or ung is removed, an ig now at the end and in R2 also goes unless e
                ' precedes it.
                If Length() >= 3 AndAlso IsSuffixInR2("i"c, "g"c) AndAlso Me(Length() - 3) <> "e"c Then
                    TextErase(2)
                    UpdateRSections()
                End If
            ElseIf DeleteIfIsInR2("u"c, "n"c, "g"c, True) Then
                If Length() >= 3 AndAlso IsSuffixInR2("i"c, "g"c) AndAlso Me(Length() - 3) <> "e"c Then
                    TextErase(2)
                    UpdateRSections()
                End If
            ElseIf IsSuffix("i"c, "g"c) Then
                ' A bare ig or ik is removed only when it starts in R2 and the letter before it is
                ' not e.
                If Length() >= 3 AndAlso R2 <= Length() - 2 AndAlso Me(Length() - 3) <> "e"c Then
                    TextErase(2)
                    UpdateRSections()
                End If
            ElseIf IsSuffix("i"c, "k"c) AndAlso Length() >= 3 AndAlso R2 <= Length() - 2 AndAlso Me(Length() - 3) <> "e"c Then
                TextErase(2)
                UpdateRSections()
            End If
        End Sub
    End Class
End Namespace
