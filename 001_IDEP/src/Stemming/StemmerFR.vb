' Contains the StemmerFR class
Option Strict On
Option Explicit On

Namespace Stemming

''' <summary>
''' French suffix-stripping stemmer built on the Stemmer base class. Stem stores the word in Word,
''' runs DoStem and returns whatever Word holds afterwards. DoStem marks letters, computes the R1,
''' R2 and RV regions, then runs the steps in a fixed order. Step1 comes first. Step2A runs only if
''' Step1 did not set m_step_1_successful, and it hands over to Step2B when it deletes nothing.
''' Step3 or Step4 follows, depending on whether the length changed, then Step5 and Step6, with
''' unmarking and MergeStems last. All steps share the current word, the region positions and the
''' step-1 flag.
''' </summary>
Public NotInheritable Class StemmerFR
    Inherits Stemmer

#Region "Private Data"
    ''' <summary>
    ''' Step1 sets this whenever one of its branches counts as a removal, and DoStem reads it to
    ''' decide whether Step2A runs. It lives on the instance, so DoStem clears it first; otherwise
    ''' the previous word's outcome would carry over.
    ''' </summary>
    Private m_step_1_successful As Boolean

    ' French Stemmer
    Private ReadOnly ELIMINANDO As String = " an ans ce ces de des dit dite dites dits du due le les leur leurs même mêmes ne nee passant passé que ques quelle quelles san se ses seulement subi subir suivantes suivants tel telles tels tout toute toutes "
    ''' <summary>
    ''' Vowel set used for region finding, for the preceding-letter tests of Step1 and Step2A, and
    ''' for Step6. It includes y and the accented vowels, so letters such as 'é' or 'û' count as
    ''' vowels everywhere these tests run.
    ''' </summary>
    Private ReadOnly FRENCH_VOWELS As Char() = "aeiouyâàëéêèïîôûù".ToCharArray
    ''' <summary>
    ''' Only these two accented forms of e are turned back into a plain 'e' by Step6; 'ê' and 'ë'
    ''' are left as they are.
    ''' </summary>
    Private ReadOnly FRENCH_ACCENTED_E As Char() = "éè".ToCharArray
    ''' <summary>
    ''' Letters after which Step4 keeps a final 's'. In 'bras' the letter before the 's' is 'a', so
    ''' nothing is removed, while 'chats' has 't' there and loses its 's'.
    ''' </summary>
    Private ReadOnly FRENCH_AIOUES As Char() = "aiouès".ToCharArray
#End Region

    ''' <summary>
    ''' Stem a word
    ''' </summary>
    ''' <param name="word">word to stem</param>
    Public Overrides Function Stem(ByVal word As String) As String
        ' Word is instance state that every step reads and changes, so each call overwrites the
        ' result of the previous one on the same instance.
        Me.Word = word
        Me.DoStem()

        ' Returned unchanged when the word is shorter than two characters, or when it is an
        ' exception that made no substitution.
        Return Me.Word
    End Function

    ''' <summary>
    ''' Stemming implementation
    ''' Only modifies the token if it is at least two characters long
    ''' </summary>
    Private Sub DoStem()
        ' Need to reset
        Me.m_step_1_successful = False

        ' Don't stem if < 2 characters
        If Me.Length >= 2 Then

            ' Exceptions bypass every step. IsException has either left the word as it is,
            ' replaced it with a fixed stem, or eliminated it, and DoStem treats that result as
            ' final.
            If Not Me.IsException() Then
                Dim len As Integer

                ' Temporarily need to to do the 'u' and 'i' hashing from the regions (R1, R2, and RV)
                HashFrenchYui(FRENCH_VOWELS)
                ' Region positions are indices into the word. A step treats a suffix of n letters
                ' as inside a region when that region's index is at most Length - n, which is the
                ' form every region test below takes.
                FindR1(FRENCH_VOWELS)
                FindR2(FRENCH_VOWELS)
                FindFrenchRv(FRENCH_VOWELS)

                ' Steps it out
                len = Me.Length
                ' len is the length before any suffix step. Comparing it after Step1, Step2A and
                ' Step2B tells whether those steps removed anything.
                Step1()
                ' Step2A runs only when Step1 did not record a removal. Branches such as amment ->
                ' ant change the word without setting the flag, so Step2A still examines the new
                ' ending.
                If Not Me.m_step_1_successful Then
                    Step2A()
                End If
                ' A word that lost letters in steps 1 or 2 gets only the final Y/ç fix in Step3;
                ' an untouched one goes through the residual-ending rules of Step4. Replacements
                ' that keep the length, such as eus -> eux, count as unchanged here and lead to
                ' Step4.
                If len <> Me.Length Then
                    Step3()
                Else
                    Step4()
                End If
                ' Undoubling and unaccenting run for every word that is not an exception,
                ' whichever of Step3 or Step4 was taken.
                Step5()
                Step6()

                ' Un-hash the 'u' and 'i' hashing from the regions (R1, R2, and RV)
                UnhashFrenchYui()

                ' Fix up some stems whose letters were lost
                MergeStems()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Check whether a word is an exception
    ''' </summary>
    ''' <remarks>
    ''' If it was an exception it was modified by eliminating or making the appropriate substitution
    ''' </remarks>
    Private Function IsException() As Boolean
        ' Stays False unless a case below sets it, so a length that has a table but no matching
        ' word falls through with this default.
        Dim returnValue As Boolean
        Dim test As String

        ' Padding with spaces makes the search match whole entries in the space-delimited
        ' ELIMINANDO list, which itself starts and ends with a space. 'de' becomes ' de ' and is
        ' found, while 'tou' becomes ' tou ' and is not found, even though 'tout' is listed.
        test = " " + Me.Input + " "
        ' The list lookup uses OrdinalIgnoreCase, so an upper-case 'LES' is eliminated just like
        ' 'les'.
        If ELIMINANDO.IndexOf(test, StringComparison.OrdinalIgnoreCase) >= 0 Then
            ' Listed words are handled by Eliminate, and IsException reports True so that DoStem
            ' runs none of the stemming steps.
            Me.Eliminate()
            returnValue = True
        Else
            ' The table is picked by the current Length, but entries are matched against Input,
            ' and any replacement stem is written into Word.
            Select Case Me.Length
                ' Length = 4
                Case 4
                    Select Case Me.Input
                        ' These words are kept exactly as given, with no suffix stripped.
                        Case "lama", "lame", "foie", "note"
                            returnValue = True
                    End Select

                    ' Length = 5
                Case 5
                    Select Case Me.Input
                        Case "amers", "boues", "lieus", "foyer", "spire", "tenir"
                            returnValue = True
                        ' Plural forms in the tables map to a fixed stem. 'lames' becomes 'lame',
                        ' which is the same result the singular gets from the previous case, so
                        ' both forms end up identical.
                        Case "lames"
                            Me.Word = "lame"
                            returnValue = True
                        Case "foies"
                            Me.Word = "foie"
                            returnValue = True
                        Case "notes"
                            Me.Word = "note"
                            returnValue = True
                        ' 'finir' and 'finis' both become 'fini', and 'finies' in the six-letter
                        ' table does too, so all three forms share one stem.
                        Case "finir", "finis"
                            Me.Word = "fini"
                            returnValue = True
                    End Select

                    ' Length = 6
                Case 6
                    Select Case Me.Input
                        Case "amères", "bouées", "bronze", "cassis", "dégras", "spirit", "tennis"
                            returnValue = True
                        Case "foyers"
                            Me.Word = "foyer"
                            returnValue = True
                        Case "spires"
                            Me.Word = "spire"
                            returnValue = True
                        Case "finies"
                            Me.Word = "fini"
                            returnValue = True
                    End Select

                    ' Length = 7
                Case 7
                    Select Case Me.Input
                        Case "bronzer", "jetable", "lieuses", "spiraux", "matrice"
                            returnValue = True
                    End Select

                    ' Length = 8
                Case 8
                    Select Case Me.Input
                        Case "collants", "écossais"
                            returnValue = True
                        Case "jetables"
                            Me.Word = "jetable"
                            returnValue = True
                        Case "matrices"
                            Me.Word = "matrice"
                            returnValue = True
                    End Select

                    ' Length = 9
                Case 9
                    Select Case Me.Input
                        ' 'élévation' and 'élévateurs' both map to 'éléva', while 'végétatif' and
                        ' 'végétation' are left whole.
                        Case "élévation"
                            Me.Word = "éléva"
                            returnValue = True
                        Case "végétatif"
                            returnValue = True
                    End Select

                    ' Length = 10
                Case 10
                    Select Case Me.Input
                        Case "élévateurs"
                            Me.Word = "éléva"
                            returnValue = True
                        Case "végétation"
                            returnValue = True
                    End Select

                    ' Length = 11
                Case 11
                    Select Case Me.Input
                        ' 'indicateurs' and 'indicatrices' share the stem 'indicat'.
                        Case "indicateurs"
                            Me.Word = "indicat"
                            returnValue = True
                        Case "application"
                            returnValue = True
                    End Select

                    ' Length = 12
                Case 12
                    Select Case Me.Input
                        Case "enseignement"
                            returnValue = True
                        Case "indicatrices"
                            Me.Word = "indicat"
                            returnValue = True
                        ' 'applications' maps to the singular 'application', which is itself kept
                        ' whole; 'communications' in the fourteen-letter table works the same way.
                        Case "applications"
                            Me.Word = "application"
                            returnValue = True
                    End Select

                    ' Length = 13
                Case 13
                    Select Case Me.Input
                        Case "communication"
                            returnValue = True
                    End Select

                    ' Length = 14
                Case 14
                    Select Case Me.Input
                        Case "communications"
                            Me.Word = "communication"
                            returnValue = True
                    End Select

                    ' Length = 15
                Case 15
                    Select Case Me.Input
                        Case "essentiellement"
                            returnValue = True
                    End Select

                    ' Not in the list
                Case Else
                    ' Words with lengths below 4 or above 15 have no table, so they are never
                    ' exceptions unless they appear in ELIMINANDO.
                    returnValue = False

            End Select
        End If

        Return returnValue
    End Function


    ''' <summary>
    ''' This step hacks together stems for letters that were lost
    ''' </summary>
    Private Sub MergeStems()
        ' Runs after unmarking, on the final stem, and patches only a stem of exactly length 4 or
        ' 6 that equals one of the listed forms.
        Select Case Me.Length
            ' Length = 4
            Case 4
                ' Length is already 4 here, so matching 'broi' means the whole stem is 'broi'.
                ' Erasing one letter and appending 'y' turns it into 'broy'.
                If Me.Equal("broi") Then
                    ' broi -> broy
                    Me.TextErase(1)
                    Me.AppendText("y"c)
                End If

                ' Length = 6
            Case 6
                If Me.Equal("Blanch") Then
                    ' Blanche(s) -> Blanch -> Blanc
                    Me.TextErase(1)
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Step 1: 
    ''' Standard Suffix Removal (found in R1 if not unless specified)
    ''' </summary>
    Private Sub Step1()
        Dim len As Integer

        ' len is the length on entry. Several branches below record success only when the length
        ' differs afterwards, because a match alone does not prove that letters were removed.
        len = Me.Length

        ' issements -> *
        If Me.IsSuffix("i"c, "s"c, "s"c, "e"c, "m"c, "e"c, "n"c, "t"c, "s"c) Then
            ' The suffix must lie in R1, meaning it starts at index Length - 9 or later, and a
            ' letter must precede it. For 'ravissements' (12 letters) the suffix starts at index
            ' 3, so R1 must be at most 3. The letter at index 2 is 'v', a non-vowel, so the word
            ' becomes 'rav'.
            If Me.Length >= 10 AndAlso Me.R1 <= (Me.Length - 9) Then
                If Not StringUtil.IsOneOf(Me(Me.Length - 10), FRENCH_VOWELS) Then
                    ' * (deleted only if preceded by a non-vowel)
                    Me.TextErase(9)
                    Me.m_step_1_successful = True
                End If
            End If

            ' issement -> *
        ElseIf Me.IsSuffix("i"c, "s"c, "s"c, "e"c, "m"c, "e"c, "n"c, "t"c) Then
            ' The singular uses the same rule, with the suffix starting at Length - 8 and the
            ' tested letter at Length - 9.
            If Me.Length >= 9 AndAlso Me.R1 <= (Me.Length - 8) Then
                If Not StringUtil.IsOneOf(Me(Me.Length - 9), FRENCH_VOWELS) Then
                    ' * (deleted only if preceded by a non-vowel)
                    Me.TextErase(8)
                    Me.m_step_1_successful = True
                End If
            End If

            ' atrices -> *
        ElseIf Me.DeleteIfIsInR2("a"c, "t"c, "r"c, "i"c, "c"c, "e"c, "s"c, False) Then
            ' DeleteIfIsInR2 returning True does not by itself show a deletion. The length
            ' comparison decides whether the ic/iqU follow-up and the success flag apply, and in
            ' either case the rest of the ElseIf chain is skipped.
            If len <> Me.Length Then
                ' ic(s) -> iqU(s) (where ic is preceded by =al, em, ob, ol, or would be if ic following it were in R2)
                Me.IctoIqu()
                Me.m_step_1_successful = True
            End If

            ' amment -> ant
        ElseIf Me.IsSuffix("a"c, "m"c, "m"c, "e"c, "n"c, "t"c) Then
            ' This branch is checked against RV, not R1 or R2. Erasing five letters keeps the
            ' leading 'a', and appending 'nt' gives 'ant'. The flag stays unset.
            If Me.Rv <= (Me.Length - 6) Then
                Me.TextErase(5)
                Me.AppendText("n"c, "t"c)
                ' Regions are recalculated after edits like this one, because later steps compare
                ' suffix positions against them.
                Me.UpdateRSections()
            End If

            ' emment -> ent
        ElseIf Me.IsSuffix("e"c, "m"c, "m"c, "e"c, "n"c, "t"c) Then
            ' The same rewrite keeps the leading 'e', so 'emment' becomes 'ent'.
            If Me.Rv <= (Me.Length - 6) Then
                Me.TextErase(5)
                Me.AppendText("n"c, "t"c)
                Me.UpdateRSections()
            End If

            ' logies -> log
        ElseIf Me.IsSuffix("l"c, "o"c, "g"c, "i"c, "e"c, "s"c) Then
            ' Only the last three letters go, turning 'logies' into 'log', and only when the whole
            ' suffix lies in R2.
            If Me.R2 <= (Me.Length - 6) Then
                Me.TextErase(3)
                Me.UpdateRSections()
                Me.m_step_1_successful = True
            End If

            ' atrices -> atrice
            ' ateurs -> ateur
            ' ations -> ation
        ElseIf Me.IsSuffix("a"c, "t"c, "r"c, "i"c, "c"c, "e"c, "s"c) OrElse _
        Me.IsSuffix("a"c, "t"c, "e"c, "u"c, "r"c, "s"c) OrElse _
        Me.IsSuffix("a"c, "t"c, "i"c, "o"c, "n"c, "s"c) Then
            ' Only the plural 's' is dropped, with no region test. The branch still counts as
            ' successful, so Step2A is skipped.
            Me.TextErase(1)
            Me.m_step_1_successful = True

            ' usions -> usion
            ' utions -> ution
        ElseIf Me.IsSuffix("u"c, "s"c, "i"c, "o"c, "n"c, "s"c) OrElse _
        Me.IsSuffix("u"c, "t"c, "i"c, "o"c, "n"c, "s"c) Then
            ' Likewise, only the final 's' of 'usions' or 'utions' is removed here.
            Me.TextErase(1)
            Me.UpdateRSections()
            Me.m_step_1_successful = True

            ' ements -> * (deleted only if in RV)
            ' if preceded by iv -> delete the iv (if also in R2)
            ' elif preceded by eus -> replace with eux (if in R2, or R1)
            ' elif preceded by abl or iqU -> delete if in R2
            ' elif preceded by in (ièreU) (if in RV)
        ElseIf Me.DeleteIfIsInRV("e"c, "m"c, "e"c, "n"c, "t"c, "s"c, False) Then
            ' After 'ements' is gone, at most one of the follow-ups below applies. They are tried
            ' in this order, and each checks its own region.
            If Me.DeleteIfIsInR2("i"c, "v"c, True) Then
                ' iv is preceded by an a (if also in R2) -> delete the at also in R2
                Me.DeleteIfIsInR2("a"c, "t"c, True)

            ElseIf Me.IsSuffix("e"c, "u"c, "s"c) Then
                ' If 'eus' lies in R2 it is deleted. Otherwise, if it lies in R1, its last letter
                ' is overwritten so 'eus' reads 'eux' without changing the length.
                If Me.R2 <= (Me.Length - 3) Then
                    Me.TextErase(3)
                    Me.UpdateRSections()

                ElseIf Me.R1 <= (Me.Length - 3) Then
                    Me(Me.Length - 1) = "x"c
                End If

            ElseIf Me.DeleteIfIsInR2("a"c, "b"c, "l"c, True) Then
                ' abl

            ElseIf Me.Length >= 3 AndAlso Me(Me.Length - 3) = "i"c AndAlso Me(Me.Length - 2) = "q"c AndAlso Me(Me.Length - 1) = "U"c Then
                ' iqU
                If Me.R2 <= (Me.Length - 3) Then
                    ' The uppercase U is a letter marked by the hashing step in DoStem, so 'iqU'
                    ' here matches only a marked 'iqu' ending.
                    Me.TextErase(3)
                    Me.UpdateRSections()
                End If

            ElseIf Me.IsSuffixInRv("i"c, "è"c, "r"c) Then
                ' ièr
                Me.TextErase(2)
                ' TextErase(2) on 'ièr' leaves its 'i' in place.
                Me.UpdateRSections()

            ElseIf Me.Length >= 3 AndAlso Me.Rv <= (Me.Length - 3) AndAlso Me(Me.Length - 2) = "è"c AndAlso Me(Me.Length - 1) = "r"c AndAlso Me(Me.Length - 3) = "I"c Then
                ' iReU
                Me.TextErase(3)
                ' Three letters ('èr' plus the marked 'I' before them) are erased and a plain 'i'
                ' is appended, so the marked letter does not survive.
                Me.AppendText("i"c)
                Me.UpdateRSections()
            End If

            ' Removing 'ements' always changes the length, so this branch is marked successful
            ' whenever DeleteIfIsInRV actually deleted it.
            If len <> Me.Length Then
                Me.m_step_1_successful = True
            End If

            ' ences -> ent (in R2)
        ElseIf Me.IsSuffix("e"c, "n"c, "c"c, "e"c, "s"c) Then
            ' Erasing three letters leaves 'en', and the appended 't' gives 'ent', so 'ences'
            ' becomes 'ent' when the suffix lies in R2.
            If Me.R2 <= (Me.Length - 5) Then
                Me.TextErase(3)
                Me.AppendText("t"c)
                Me.UpdateRSections()
                Me.m_step_1_successful = True
            End If

            ' ables, istes, ismes, ances (in R2)
        ElseIf Me.DeleteIfIsInR2("a"c, "b"c, "l"c, "e"c, "s"c, False) OrElse _
        Me.DeleteIfIsInR2("i"c, "s"c, "t"c, "e"c, "s"c, False) OrElse _
        Me.DeleteIfIsInR2("i"c, "s"c, "m"c, "e"c, "s"c, False) OrElse _
        Me.DeleteIfIsInR2("a"c, "n"c, "c"c, "e"c, "s"c, False) Then
            ' The OrElse chain stops at the first suffix that DeleteIfIsInR2 accepts. Success
            ' still depends on an actual change in length.
            If len <> Me.Length Then
                Me.m_step_1_successful = True
            End If

            ' iqUes -> * (in R2)
        ElseIf Me.Length >= 5 AndAlso Me(Me.Length - 5) = "i"c AndAlso Me(Me.Length - 4) = "q"c AndAlso Me(Me.Length - 2) = "e"c AndAlso Me(Me.Length - 1) = "s"c AndAlso Me(Me.Length - 3) = "U"c Then
            ' The whole five-letter ending, including the marked U, is removed only when it lies
            ' inside R2.
            If Me.R2 <= (Me.Length - 5) Then
                Me.TextErase(5)
                Me.UpdateRSections()
            End If

            If len <> Me.Length Then
                Me.m_step_1_successful = True
            End If

            ' logie -> log (in R2)
        ElseIf Me.IsSuffix("l"c, "o"c, "g"c, "i"c, "e"c) Then
            ' Two letters go, turning 'logie' into 'log'.
            If Me.R2 <= (Me.Length - 5) Then
                Me.TextErase(2)
                Me.UpdateRSections()
                Me.m_step_1_successful = True
            End If

            ' ement -> * (deleted only if in RV)
            ' if preceded by iv -> delete the iv (if also in R2)
            ' elif preceded by eus -> replace with eux (if in R2, or R1)
            ' elif preceded by abl or iqU -> delete if in R2
            ' elif preceded by in (ièreU) (if in RV)
        ElseIf Me.DeleteIfIsInRV("e"c, "m"c, "e"c, "n"c, "t"c, False) Then
            ' This mirrors the plural 'ements' follow-ups above, this time applied after the
            ' singular 'ement' is deleted in RV.
            If Me.DeleteIfIsInR2("i"c, "v"c, False) Then
                ' iv is preceded by an a (if also in R2) -> delete the at also in R2
                Me.DeleteIfIsInR2("a"c, "t"c, True)

            ElseIf Me.IsSuffix("e"c, "u"c, "s"c) Then
                If Me.Length >= 3 AndAlso Me.R2 <= (Me.Length - 3) Then
                    Me.TextErase(3)
                    Me.UpdateRSections()
                ElseIf Me.Length >= 3 AndAlso Me.R1 <= (Me.Length - 3) Then
                    Me(Me.Length - 1) = "x"c
                End If

            ElseIf Me.DeleteIfIsInR2("a"c, "b"c, "l"c, True) Then
                ' abl

            ElseIf Me.Length >= 3 AndAlso Me(Me.Length - 3) = "i"c AndAlso Me(Me.Length - 2) = "q"c AndAlso Me(Me.Length - 1) = "U"c Then
                ' iqU
                If Me.R2 <= (Me.Length - 3) Then
                    Me.TextErase(3)
                    Me.UpdateRSections()
                End If

            ElseIf Me.IsSuffixInRv("i"c, "è"c, "r"c) Then
                ' ièr
                Me.TextErase(2)
                Me.UpdateRSections()

            ElseIf Me.Length >= 3 AndAlso Me.Rv <= (Me.Length - 3) AndAlso Me(Me.Length - 2) = "è"c AndAlso Me(Me.Length - 1) = "r"c AndAlso Me(Me.Length - 3) = "I"c Then
                ' iReU
                Me.TextErase(2)
                ' Only 'èr' is erased in this case, so the marked 'I' stays at the end, unlike the
                ' plural branch, which replaces it with a plain 'i'.
                Me.UpdateRSections()
            End If

            If len <> Me.Length Then
                Me.m_step_1_successful = True
            End If

            ' is, ît, euses, euse, eux, mens, ment, ements -> *
            ' m should be preceded by a vowel
        ElseIf Me.IsSuffix("m"c, "e"c, "n"c, "t"c, "s"c) Then
            ' For 'ments', the letter at Length - 6 must exist, lie in RV and be a vowel. The five
            ' letters are then removed without setting the flag.
            If Me.Length >= 6 AndAlso Me.Rv <= (Me.Length - 6) AndAlso StringUtil.IsOneOf(Me(Me.Length - 6), FRENCH_VOWELS) Then
                Me.TextErase(5)
                Me.UpdateRSections()
            End If

            ' 'eus(e(s) -> eux
        ElseIf Me.IsSuffix("e"c, "u"c, "s"c, "e"c, "s"c) Then
            ' In R2 the whole 'euses' goes. Otherwise, in R1, three letters are erased and 'x' is
            ' appended, turning 'euses' into 'eux'. The flag is set even when neither region test
            ' passes.
            If Me.R2 <= (Me.Length - 5) Then
                Me.TextErase(5)
                Me.UpdateRSections()

                ' ...eux
            ElseIf Me.R1 <= (Me.Length - 5) Then
                Me.TextErase(3)
                Me.AppendText("x"c)
                Me.UpdateRSections()
            End If

            Me.m_step_1_successful = True

            ' 'eus(e(s) -> eux
        ElseIf Me.IsSuffix("e"c, "u"c, "s"c, "e"c) Then
            ' The same applies to 'euse': two letters are erased and 'x' is appended, giving
            ' 'eux'.
            If Me.R2 <= (Me.Length - 4) Then
                Me.TextErase(4)
                Me.UpdateRSections()

                ' ...eux
            ElseIf Me.Length >= 4 AndAlso Me.R1 <= (Me.Length - 4) Then
                Me.TextErase(2)
                Me.AppendText("x"c)
                Me.UpdateRSections()
            End If
            Me.m_step_1_successful = True

            ' m should be preceded by a vowel
        ElseIf Me.IsSuffix("m"c, "e"c, "n"c, "t"c) Then
            ' The singular 'ment' uses the letter at Length - 5 for the vowel and RV test.
            If Me.Length >= 5 AndAlso Me.Rv <= (Me.Length - 5) AndAlso StringUtil.IsOneOf(Me(Me.Length - 5), FRENCH_VOWELS) Then
                Me.TextErase(4)
                Me.UpdateRSections()
            End If

            ' ence -> ent (in R2)
        ElseIf Me.IsSuffix("e"c, "n"c, "c"c, "e"c) Then
            ' 'ence' loses 'ce' and gains 't', becoming 'ent'.
            If Me.R2 <= (Me.Length - 4) Then
                Me.TextErase(2)
                Me.AppendText("t"c)
                Me.UpdateRSections()
                Me.m_step_1_successful = True
            End If

            ' ance, isme, able, iste -> *
        ElseIf Me.DeleteIfIsInR2("a"c, "n"c, "c"c, "e"c, False) OrElse _
        Me.DeleteIfIsInR2("i"c, "s"c, "m"c, "e"c, False) OrElse _
        Me.DeleteIfIsInR2("a"c, "b"c, "l"c, "e"c, False) OrElse _
        Me.DeleteIfIsInR2("i"c, "s"c, "t"c, "e"c, False) Then
            ' This follows the same first-match rule as the plural group above, with success again
            ' decided by the length.
            If len <> Me.Length Then
                Me.m_step_1_successful = True
            End If

            ' iqUe -> * (in R2)
        ElseIf Me.Length >= 4 AndAlso Me(Me.Length - 4) = "i"c AndAlso Me(Me.Length - 3) = "q"c AndAlso Me(Me.Length - 1) = "e"c AndAlso Me(Me.Length - 2) = "U"c Then
            ' The marked 'iqUe' ending is removed only when it lies in R2.
            If Me.R2 <= (Me.Length - 4) Then
                Me.TextErase(4)
                Me.UpdateRSections()
            End If

            If len <> Me.Length Then
                Me.m_step_1_successful = True
            End If

            ' eaux -> eau
        ElseIf Me.IsSuffix("e"c, "a"c, "u"c, "x"c) Then
            ' Only the 'x' is dropped, giving 'eau', with no region test.
            Me.TextErase(1)
            Me.UpdateRSections()
            Me.m_step_1_successful = True

            ' ités -> *
            ' if preveded by abil, should be in r2, eles replace the abil by abl
            ' if preveded by ic, should be in r2, else replace the ic by iqU
        ElseIf Me.DeleteIfIsInR2("i"c, "t"c, "é"c, "s"c, False) Then
            ' After 'ités' is deleted, a preceding 'abil' is removed if it lies in R2. Otherwise
            ' two letters are erased, leaving 'ab', and the appended 'l' gives 'abl'.
            If Me.IsSuffix("a"c, "b"c, "i"c, "l"c) Then
                If Me.R2 <= (Me.Length - 4) Then
                    Me.TextErase(4)
                    Me.UpdateRSections()
                Else
                    Me.TextErase(2)
                    Me.AppendText("l"c)
                End If

                ' ic(s) -> iqU(s) (where ic is preceded by =al, em, ob, ol, or would be if ic following it were in R2)
            ElseIf Me.IsSuffix("i"c, "c"c) Then
                ' A preceding 'ic' is deleted if it lies in R2; otherwise it is rewritten as the
                ' marked 'iqU'. After that rewrite only R2 and RV are recomputed, through FindR2
                ' and FindFrenchRv.
                If Me.R2 <= (Me.Length - 2) Then
                    Me.TextErase(2)
                    Me.UpdateRSections()
                Else
                    Me.TextErase(2)
                    Me.AppendText("i"c)
                    Me.AppendText("q"c)
                    Me.AppendText("U"c)
                    Me.FindR2(FRENCH_VOWELS)
                    Me.FindFrenchRv(FRENCH_VOWELS)
                End If
            Else
                ' With neither 'abil' nor 'ic' before it, a preceding 'iv' is deleted if it lies
                ' in R2.
                Me.DeleteIfIsInR2("i"c, "v"c, True)
            End If

            If len <> Me.Length Then
                Me.m_step_1_successful = True
            End If

        ElseIf Me.DeleteIfIsInR2("i"c, "v"c, "e"c, "s"c, False) Then
            ' If 'ives' is preceded by an 'at' in R2, that is removed too, and any 'ic' before it
            ' then goes through IctoIqu.
            If Me.DeleteIfIsInR2("a"c, "t"c, True) Then
                Me.IctoIqu()
            End If

            If len <> Me.Length Then
                Me.m_step_1_successful = True
            End If

            ' ité
        ElseIf Me.DeleteIfIsInR2("i"c, "t"c, "é"c, False) Then
            ' The singular 'ité' uses the same follow-ups as 'ités' above.
            If Me.IsSuffix("a"c, "b"c, "i"c, "l"c) Then
                If Me.R2 <= (Me.Length - 4) Then
                    Me.TextErase(4)
                    Me.UpdateRSections()
                Else
                    Me.TextErase(2)
                    Me.AppendText("l"c)
                End If

                ' ic(s) -> iqU(s) (where ic is preceded by =al, em, ob, ol, or would be if ic following it were in R2)
            ElseIf Me.IsSuffix("i"c, "c"c) Then
                If Me.R2 <= (Me.Length - 2) Then
                    Me.TextErase(2)
                    Me.UpdateRSections()
                Else
                    Me.TextErase(2)
                    Me.AppendText("i"c)
                    Me.AppendText("q"c)
                    Me.AppendText("U"c)
                    Me.FindR2(FRENCH_VOWELS)
                    Me.FindFrenchRv(FRENCH_VOWELS)
                End If
            Else
                Me.DeleteIfIsInR2("i"c, "v"c, True)
            End If

            If len <> Me.Length Then
                Me.m_step_1_successful = True
            End If

            ' eux -> *
        ElseIf Me.DeleteIfIsInR2("e"c, "u"c, "x"c, False) Then
            ' 'eux' is removed only when it lies in R2; a match outside R2 ends Step1 without
            ' success.
            If len <> Me.Length Then
                Me.m_step_1_successful = True
            End If

            ' aux -> al (in R1)
        ElseIf Me.IsSuffix("a"c, "u"c, "x"c) Then
            ' In R1, 'aux' becomes 'al': erasing two letters leaves 'a', and 'l' is then appended.
            If Me.R1 <= (Me.Length - 3) Then
                Me.TextErase(2)
                Me.AppendText("l"c)
                Me.UpdateRSections()
                Me.m_step_1_successful = True
            End If

            ' ive, ifs -> * (in R2)
            '     if preceded by at -> delete at if in R2
            '     elsif -> ic (deleted only if in R2) (must occur before the step which replaces ich by iqU)
        ElseIf Me.DeleteIfIsInR2("i"c, "v"c, "e"c, False) OrElse _
        Me.DeleteIfIsInR2("i"c, "f"c, "s"c, False) Then
            ' The 'at' deletion comes before IctoIqu. For an ending 'icative', the 'ive', then the
            ' 'at', then the 'ic' are handled in turn, each subject to R2.
            If Me.DeleteIfIsInR2("a"c, "t"c, False) Then
                Me.IctoIqu()
            End If

            If len <> Me.Length Then
                Me.m_step_1_successful = True
            End If

            ' if -> * (in R2)
            '     if preceded by at -> delete at if in R2
            '     elsif -> ic (deleted only if in R2) (must occur before the step which replaces ich by iqU)
        ElseIf Me.DeleteIfIsInR2("i"c, "f"c, False) Then
            ' The bare 'if' ending goes through the same sequence.
            If Me.DeleteIfIsInR2("a"c, "t"c, False) Then
                Me.IctoIqu()
            End If

            If len <> Me.Length Then
                Me.m_step_1_successful = True
            End If

        End If
    End Sub

    ''' <summary>
    ''' Step 2A: 
    ''' Verb Suffix Removal
    ''' (found in RV if not unless specified)
    ''' (Suffixes to be deleted if preceded by a non-vowel)
    ''' </summary>
    Private Sub Step2A()
        ' iSSaIEnt
        If Me.Length >= 9 AndAlso Me.Rv <= (Me.Length - 8) AndAlso Me(Me.Length - 8) = "i"c AndAlso Me(Me.Length - 7) = "s"c AndAlso Me(Me.Length - 6) = "s"c AndAlso Me(Me.Length - 5) = "a"c AndAlso Me(Me.Length - 3) = "e"c AndAlso Me(Me.Length - 2) = "n"c AndAlso Me(Me.Length - 1) = "t"c AndAlso Me(Me.Length - 4) = "I"c Then
            ' The outer test already confirmed the eight-letter ending with its marked 'I' inside
            ' RV. Here the letter before it must also lie in RV and must not be a vowel.
            If Me.Rv <= (Me.Length - 9) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 9), FRENCH_VOWELS) Then
                Me.TextErase(8)
                ' Exit Sub skips Step2B and is reached only after a deletion. An ending that
                ' matches but fails the test leaves the ElseIf chain, so no shorter ending is
                ' tried and Step2B runs instead.
                Exit Sub
            End If

            ' issantes
        ElseIf Me.IsSuffixInRv("i"c, "s"c, "s"c, "a"c, "n"c, "t"c, "e"c, "s"c) Then
            If Me.Length >= 9 AndAlso Me.Rv <= (Me.Length - 9) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 9), FRENCH_VOWELS) Then
                Me.TextErase(8)
                Exit Sub
            End If

            ' irAIEnt
        ElseIf Me.Length >= 8 AndAlso Me.Rv <= (Me.Length - 7) AndAlso Me(Me.Length - 7) = "i"c AndAlso Me(Me.Length - 6) = "r"c AndAlso Me(Me.Length - 5) = "a"c AndAlso Me(Me.Length - 3) = "e"c AndAlso Me(Me.Length - 2) = "n"c AndAlso Me(Me.Length - 1) = "t"c AndAlso Me(Me.Length - 4) = "I"c Then
            ' The marked 'irAIEnt' ending is matched letter by letter because of the uppercase
            ' 'I'. The deletion needs the letter at Length - 8 to lie in RV and to be a non-vowel.
            If Me.Rv <= (Me.Length - 8) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 8), FRENCH_VOWELS) Then
                Me.TextErase(7)
                Exit Sub
            End If

            ' issante
        ElseIf Me.IsSuffixInRv("i"c, "s"c, "s"c, "a"c, "n"c, "t"c, "e"c) Then
            If Me.Length >= 8 AndAlso Me.Rv <= (Me.Length - 8) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 8), FRENCH_VOWELS) Then
                Me.TextErase(7)
                Exit Sub
            End If

            ' issants
        ElseIf Me.IsSuffixInRv("i"c, "s"c, "s"c, "a"c, "n"c, "t"c, "s"c) Then
            If Me.Length >= 8 AndAlso Me.Rv <= (Me.Length - 8) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 8), FRENCH_VOWELS) Then
                Me.TextErase(7)
                Exit Sub
            End If

            ' issions
        ElseIf Me.IsSuffixInRv("i"c, "s"c, "s"c, "i"c, "o"c, "n"c, "s"c) Then
            If Me.Length >= 8 AndAlso Me.Rv <= (Me.Length - 8) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 8), FRENCH_VOWELS) Then
                Me.TextErase(7)
                Exit Sub
            End If

            ' irions
        ElseIf Me.IsSuffixInRv("i"c, "r"c, "i"c, "o"c, "n"c, "s"c) Then
            If Me.Length >= 7 AndAlso Me.Rv <= (Me.Length - 7) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 7), FRENCH_VOWELS) Then
                Me.TextErase(6)
                Exit Sub
            End If

            ' issais
        ElseIf Me.IsSuffixInRv("i"c, "s"c, "s"c, "a"c, "i"c, "s"c) Then
            If Me.Length >= 7 AndAlso Me.Rv <= (Me.Length - 7) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 7), FRENCH_VOWELS) Then
                Me.TextErase(6)
                Exit Sub
            End If

            ' issait
        ElseIf Me.IsSuffixInRv("i"c, "s"c, "s"c, "a"c, "i"c, "t"c) Then
            If Me.Length >= 7 AndAlso Me.Rv <= (Me.Length - 7) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 7), FRENCH_VOWELS) Then
                Me.TextErase(6)
                Exit Sub
            End If

            ' issant
        ElseIf Me.IsSuffixInRv("i"c, "s"c, "s"c, "a"c, "n"c, "t"c) Then
            If Me.Length >= 7 AndAlso Me.Rv <= (Me.Length - 7) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 7), FRENCH_VOWELS) Then
                Me.TextErase(6)
                Exit Sub
            End If

            ' issent
        ElseIf Me.IsSuffixInRv("i"c, "s"c, "s"c, "e"c, "n"c, "t"c) Then
            If Me.Length >= 7 AndAlso Me.Rv <= (Me.Length - 7) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 7), FRENCH_VOWELS) Then
                Me.TextErase(6)
                Exit Sub
            End If

            ' issiez
        ElseIf Me.IsSuffixInRv("i"c, "s"c, "s"c, "i"c, "e"c, "z"c) Then
            If Me.Length >= 7 AndAlso Me.Rv <= (Me.Length - 7) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 7), FRENCH_VOWELS) Then
                Me.TextErase(6)
                Exit Sub
            End If

            ' issons
        ElseIf Me.IsSuffixInRv("i"c, "s"c, "s"c, "o"c, "n"c, "s"c) Then
            ' For 'finissons' (9 letters), the ending starts at index 3 and the tested letter is
            ' 'n' at index 2. With Rv at most 2, six letters are erased and the word becomes
            ' 'fin'.
            If Me.Length >= 7 AndAlso Me.Rv <= (Me.Length - 7) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 7), FRENCH_VOWELS) Then
                Me.TextErase(6)
                Exit Sub
            End If

            ' irais
        ElseIf Me.IsSuffixInRv("i"c, "r"c, "a"c, "i"c, "s"c) Then
            ' Endings are tried from longest to shortest, so 'irais' is seen before a shorter
            ' ending such as 'is' could match only part of it.
            If Me.Length >= 6 AndAlso Me.Rv <= (Me.Length - 6) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 6), FRENCH_VOWELS) Then
                Me.TextErase(5)
                Exit Sub
            End If

            ' irait
        ElseIf Me.IsSuffixInRv("i"c, "r"c, "a"c, "i"c, "t"c) Then
            If Me.Length >= 6 AndAlso Me.Rv <= (Me.Length - 6) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 6), FRENCH_VOWELS) Then
                Me.TextErase(5)
                Exit Sub
            End If

            ' irent
        ElseIf Me.IsSuffixInRv("i"c, "r"c, "e"c, "n"c, "t"c) Then
            If Me.Length >= 6 AndAlso Me.Rv <= (Me.Length - 6) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 6), FRENCH_VOWELS) Then
                Me.TextErase(5)
                Exit Sub
            End If

            ' iriez
        ElseIf Me.IsSuffixInRv("i"c, "r"c, "i"c, "e"c, "z"c) Then
            If Me.Length >= 6 AndAlso Me.Rv <= (Me.Length - 6) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 6), FRENCH_VOWELS) Then
                Me.TextErase(5)
                Exit Sub
            End If

            ' irons
        ElseIf Me.IsSuffixInRv("i"c, "r"c, "o"c, "n"c, "s"c) Then
            If Me.Length >= 6 AndAlso Me.Rv <= (Me.Length - 6) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 6), FRENCH_VOWELS) Then
                Me.TextErase(5)
                Exit Sub
            End If

            ' iront
        ElseIf Me.IsSuffixInRv("i"c, "r"c, "o"c, "n"c, "t"c) Then
            If Me.Length >= 6 AndAlso Me.Rv <= (Me.Length - 6) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 6), FRENCH_VOWELS) Then
                Me.TextErase(5)
                Exit Sub
            End If

            ' isses
        ElseIf Me.IsSuffixInRv("i"c, "s"c, "s"c, "e"c, "s"c) Then
            If Me.Length >= 6 AndAlso Me.Rv <= (Me.Length - 6) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 6), FRENCH_VOWELS) Then
                Me.TextErase(5)
                Exit Sub
            End If

            ' issez
        ElseIf Me.IsSuffixInRv("i"c, "s"c, "s"c, "e"c, "z"c) Then
            If Me.Length >= 6 AndAlso Me.Rv <= (Me.Length - 6) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 6), FRENCH_VOWELS) Then
                Me.TextErase(5)
                Exit Sub
            End If

            ' îmes
        ElseIf Me.IsSuffixInRv("î"c, "m"c, "e"c, "s"c) Then
            ' The circumflex endings 'îmes' and 'îtes' follow the same non-vowel rule as the plain
            ' endings.
            If Me.Length >= 5 AndAlso Me.Rv <= (Me.Length - 5) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 5), FRENCH_VOWELS) Then
                Me.TextErase(4)
                Exit Sub
            End If

            ' îtes
        ElseIf Me.IsSuffixInRv("î"c, "t"c, "e"c, "s"c) Then
            If Me.Length >= 5 AndAlso Me.Rv <= (Me.Length - 5) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 5), FRENCH_VOWELS) Then
                Me.TextErase(4)
                Exit Sub
            End If

            ' irai
        ElseIf Me.IsSuffixInRv("i"c, "r"c, "a"c, "i"c) Then
            If Me.Length >= 5 AndAlso Me.Rv <= (Me.Length - 5) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 5), FRENCH_VOWELS) Then
                Me.TextErase(4)
                Exit Sub
            End If

            ' iras
        ElseIf Me.IsSuffixInRv("i"c, "r"c, "a"c, "s"c) Then
            If Me.Length >= 5 AndAlso Me.Rv <= (Me.Length - 5) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 5), FRENCH_VOWELS) Then
                Me.TextErase(4)
                Exit Sub
            End If

            ' irez
        ElseIf Me.IsSuffixInRv("i"c, "r"c, "e"c, "z"c) Then
            If Me.Length >= 5 AndAlso Me.Rv <= (Me.Length - 5) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 5), FRENCH_VOWELS) Then
                Me.TextErase(4)
                Exit Sub
            End If

            ' isse
        ElseIf Me.IsSuffixInRv("i"c, "s"c, "s"c, "e"c) Then
            If Me.Length >= 5 AndAlso Me.Rv <= (Me.Length - 5) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 5), FRENCH_VOWELS) Then
                Me.TextErase(4)
                Exit Sub
            End If

            ' ies
        ElseIf Me.IsSuffixInRv("i"c, "e"c, "s"c) Then
            If Me.Length >= 4 AndAlso Me.Rv <= (Me.Length - 4) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 4), FRENCH_VOWELS) Then
                Me.TextErase(3)
                Exit Sub
            End If

            ' ira
        ElseIf Me.IsSuffixInRv("i"c, "r"c, "a"c) Then
            If Me.Length >= 4 AndAlso Me.Rv <= (Me.Length - 4) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 4), FRENCH_VOWELS) Then
                Me.TextErase(3)
                Exit Sub
            End If

            ' ît
        ElseIf Me.IsSuffixInRv("î"c, "t"c) Then
            If Me.Length >= 3 AndAlso Me.Rv <= (Me.Length - 3) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 3), FRENCH_VOWELS) Then
                Me.TextErase(2)
                Exit Sub
            End If

            ' ie
        ElseIf Me.IsSuffixInRv("i"c, "e"c) Then
            If Me.Length >= 3 AndAlso Me.Rv <= (Me.Length - 3) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 3), FRENCH_VOWELS) Then
                Me.TextErase(2)
                Exit Sub
            End If

            ' ir
        ElseIf Me.IsSuffixInRv("i"c, "r"c) Then
            If Me.Length >= 3 AndAlso Me.Rv <= (Me.Length - 3) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 3), FRENCH_VOWELS) Then
                Me.TextErase(2)
                Exit Sub
            End If

            ' is
        ElseIf Me.IsSuffixInRv("i"c, "s"c) Then
            If Me.Length >= 3 AndAlso Me.Rv <= (Me.Length - 3) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 3), FRENCH_VOWELS) Then
                Me.TextErase(2)
                Exit Sub
            End If

            ' it
        ElseIf Me.IsSuffixInRv("i"c, "t"c) Then
            If Me.Length >= 3 AndAlso Me.Rv <= (Me.Length - 3) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 3), FRENCH_VOWELS) Then
                Me.TextErase(2)
                Exit Sub
            End If

            ' i
        ElseIf Me.IsSuffixInRv("i"c) AndAlso Me.Length >= 2 AndAlso Me.Rv <= (Me.Length - 2) AndAlso Not StringUtil.IsOneOf(Me(Me.Length - 2), FRENCH_VOWELS) Then
            ' A single final 'i' needs at least two letters, and the letter before it must lie in
            ' RV and not be a vowel.
            Me.TextErase(1)
            Exit Sub
        End If

        ' Didn't need to delete a suffix in RV, try another step
        Me.Step2B()
    End Sub

    ''' <summary>
    ''' Step 2B: 
    ''' Other Verb Suffix Removal
    ''' (found in RV if not unless specified)
    ''' </summary>
    Private Sub Step2B()
        ' Each DeleteIfIsInRV call both tests and deletes, so branches with an empty body have
        ' already done their work in the condition. The follow-up call removes an 'e' left just
        ' before the deleted ending, subject to RV.
        If Me.DeleteIfIsInRV("a"c, "s"c, "s"c, "i"c, "o"c, "n"c, "s"c, False) Then
            Me.DeleteIfIsInRV("e"c, True)

        ElseIf Me.DeleteIfIsInRV("a"c, "s"c, "s"c, "e"c, "n"c, "t"c, False) Then
            Me.DeleteIfIsInRV("e"c, True)

        ElseIf Me.DeleteIfIsInRV("a"c, "s"c, "s"c, "i"c, "e"c, "z"c, False) Then
            Me.DeleteIfIsInRV("e"c, True)

        ElseIf Me.Length >= 7 AndAlso Me.Rv <= (Me.Length - 7) AndAlso Me(Me.Length - 7) = "e"c AndAlso Me(Me.Length - 6) = "r"c AndAlso Me(Me.Length - 5) = "a"c AndAlso Me(Me.Length - 3) = "e"c AndAlso Me(Me.Length - 2) = "n"c AndAlso Me(Me.Length - 1) = "t"c AndAlso Me(Me.Length - 4) = "I"c Then
            ' The marked 'eraIent' ending is matched by index because it contains the uppercase
            ' 'I'. It is erased whole, with no 'e' follow-up.
            Me.TextErase(7)

        ElseIf Me.DeleteIfIsInRV("e"c, "r"c, "i"c, "o"c, "n"c, "s"c, False) Then

        ElseIf Me.Length >= 5 AndAlso Me.Rv <= (Me.Length - 5) AndAlso Me(Me.Length - 5) = "a"c AndAlso Me(Me.Length - 3) = "e"c AndAlso Me(Me.Length - 2) = "n"c AndAlso Me(Me.Length - 1) = "t"c AndAlso Me(Me.Length - 4) = "I"c Then
            ' The marked 'aIent' ending is erased, and then a preceding 'e' in RV as well.
            Me.TextErase(5)
            Me.DeleteIfIsInRV("e"c, True)

        ElseIf Me.DeleteIfIsInRV("a"c, "n"c, "t"c, "e"c, "s"c, False) Then
            Me.DeleteIfIsInRV("e"c, True)

        ElseIf Me.DeleteIfIsInRV("a"c, "s"c, "s"c, "e"c, "s"c, False) Then
            Me.DeleteIfIsInRV("e"c, True)

        ElseIf Me.DeleteIfIsInRV("è"c, "r"c, "e"c, "n"c, "t"c, False) Then

        ElseIf Me.DeleteIfIsInRV("e"c, "r"c, "a"c, "i"c, "s"c, False) Then

        ElseIf Me.DeleteIfIsInRV("e"c, "r"c, "a"c, "i"c, "t"c, False) Then

        ElseIf Me.DeleteIfIsInRV("e"c, "r"c, "i"c, "e"c, "z"c, False) Then

        ElseIf Me.DeleteIfIsInRV("e"c, "r"c, "o"c, "n"c, "s"c, False) Then

        ElseIf Me.DeleteIfIsInRV("e"c, "r"c, "o"c, "n"c, "t"c, False) Then

        ElseIf Me.IsSuffixInR1("i"c, "o"c, "n"c, "s"c) AndAlso Me.DeleteIfIsInR2("i"c, "o"c, "n"c, "s"c, True) Then

        ElseIf Me.DeleteIfIsInRV("â"c, "m"c, "e"c, "s"c, False) Then
            Me.DeleteIfIsInRV("e"c, True)

        ElseIf Me.DeleteIfIsInRV("â"c, "t"c, "e"c, "s"c, False) Then
            Me.DeleteIfIsInRV("e"c, True)

        ElseIf Me.DeleteIfIsInRV("a"c, "n"c, "t"c, "e"c, False) Then
            Me.DeleteIfIsInRV("e"c, True)

        ElseIf Me.DeleteIfIsInRV("a"c, "n"c, "t"c, "s"c, False) Then
            Me.DeleteIfIsInRV("e"c, True)

        ElseIf Me.DeleteIfIsInRV("a"c, "s"c, "s"c, "e"c, False) Then
            Me.DeleteIfIsInRV("e"c, True)

        ElseIf Me.DeleteIfIsInRV("e"c, "r"c, "a"c, "i"c, False) Then

        ElseIf Me.DeleteIfIsInRV("e"c, "r"c, "a"c, "s"c, False) Then

        ElseIf Me.DeleteIfIsInRV("e"c, "r"c, "e"c, "z"c, False) Then

        ElseIf Me.DeleteIfIsInRV("a"c, "i"c, "s"c, False) Then
            Me.DeleteIfIsInRV("e"c, True)

        ElseIf Me.DeleteIfIsInRV("a"c, "i"c, "t"c, False) Then
            Me.DeleteIfIsInRV("e"c, True)

        ElseIf Me.DeleteIfIsInRV("a"c, "n"c, "t"c, False) Then
            Me.DeleteIfIsInRV("e"c, True)

        ElseIf Me.DeleteIfIsInRV("é"c, "e"c, "s"c, False) Then

        ElseIf Me.DeleteIfIsInRV("e"c, "r"c, "a"c, False) Then

        ElseIf Me.DeleteIfIsInRV("i"c, "e"c, "z"c, False) Then

        ElseIf Me.DeleteIfIsInRV("â"c, "t"c, False) Then
            Me.DeleteIfIsInRV("e"c, True)

        ElseIf Me.DeleteIfIsInRV("a"c, "i"c, False) Then
            Me.DeleteIfIsInRV("e"c, True)

        ElseIf Me.DeleteIfIsInRV("a"c, "s"c, False) Then
            Me.DeleteIfIsInRV("e"c, True)

        ElseIf Me.DeleteIfIsInRV("é"c, "e"c, False) Then

        ElseIf Me.DeleteIfIsInRV("é"c, "s"c, False) Then

        ElseIf Me.DeleteIfIsInRV("e"c, "r"c, False) Then

        ElseIf Me.DeleteIfIsInRV("e"c, "z"c, False) Then

        ElseIf Me.DeleteIfIsInRV("a"c, False) Then
            Me.DeleteIfIsInRV("e"c, True)

        Else
            ' When nothing earlier matched, a final 'é' in RV is the last candidate for deletion.
            Me.DeleteIfIsInRV("é"c, False)
        End If
    End Sub

    ''' <summary>
    ''' Step 3:
    ''' Making a Y into an i (or replacing ç with c)
    ''' </summary>
    Private Sub Step3()
        Dim lastchar As Char

        ' Indexing at Length - 1 would be -1 on an empty word, so the check comes first.
        If Me.Length <> 0 Then

            ' Get last character and test it 
            lastchar = Me(Me.Length - 1)
            ' Only the final letter is looked at, so a marked 'Y' or a 'ç' earlier in the word
            ' stays as it is.
            If lastchar = "Y"c Then
                ' Y -> i
                Me(Me.Length - 1) = "i"c
            ElseIf lastchar = "ç"c Then
                ' ç -> c
                Me(Me.Length - 1) = "c"c
            End If
        End If
    End Sub

    ''' <summary>
    ''' Step 4: 
    ''' If the word ends s, not preceded by a, i, o, u, è or s, delete it. In the rest of step 4, all 
    ''' conditions are to be met in RV. 
    ''' </summary>
    Private Sub Step4()
        Dim lastchar As Char

        ' Two letters are needed so that the letter before the 's' can be checked against
        ' FRENCH_AIOUES.
        If Me.Length >= 2 Then
            ' Get last two characters and test them
            lastchar = Me(Me.Length - 1)
            If lastchar = "s"c Then
                If Not StringUtil.IsOneOf(Me(Me.Length - 2), FRENCH_AIOUES) Then
                    ' s
                    Me.TextErase(1)
                    Me.UpdateRSections()
                End If
            End If
        End If

        ' IèreU
        If Me.IsSuffixInRv("i"c, "è"c, "r"c, "e"c) Then
            ' The 'ière' family collapses to 'i': four letters are erased and then 'i' is
            ' appended.
            Me.TextErase(4)
            Me.AppendText("i"c)
            Me.UpdateRSections()

            ' iReU
        ElseIf Me.Length >= 4 AndAlso Me.Rv <= (Me.Length - 4) AndAlso Me(Me.Length - 3) = "è"c AndAlso Me(Me.Length - 2) = "r"c AndAlso Me(Me.Length - 1) = "e"c AndAlso Me(Me.Length - 4) = "I"c Then
            Me.TextErase(4)
            Me.AppendText("i"c)
            Me.UpdateRSections()

            ' ier
        ElseIf Me.IsSuffixInRv("i"c, "e"c, "r"c) Then
            ' 'ier' becomes 'i' the same way.
            Me.TextErase(3)
            Me.AppendText("i"c)
            Me.UpdateRSections()

            ' ReU
        ElseIf Me.Length >= 3 AndAlso Me.Rv <= (Me.Length - 3) AndAlso Me(Me.Length - 2) = "e"c AndAlso Me(Me.Length - 1) = "r"c AndAlso Me(Me.Length - 3) = "I"c Then
            Me.TextErase(3)
            Me.AppendText("i"c)
            Me.UpdateRSections()

            ' sion, tion -> s, t (in R2)
        ElseIf Me.IsSuffixInRv("s"c, "i"c, "o"c, "n"c) OrElse Me.IsSuffixInRv("t"c, "i"c, "o"c, "n"c) Then
            ' The match is tested against RV, but only the 'ion' goes, keeping the 's' or 't', and
            ' only when that part lies in R2.
            If Me.Length >= 3 AndAlso Me.R2 <= (Me.Length - 3) Then
                Me.TextErase(3)
                Me.UpdateRSections()
            End If

            ' Ë
        ElseIf Me.IsSuffixInRv("ë"c) Then
            ' In 'guë' the 'ë' is dropped, leaving 'gu'; any other final 'ë' is kept.
            If Me.Length >= 3 AndAlso Me(Me.Length - 3) = "g"c AndAlso Me(Me.Length - 2) = "u"c Then
                ' Guë -> Gu
                Me.TextErase(1)
            End If

            ' e
        ElseIf Not Me.DeleteIfIsInRV("e"c, True) Then

        End If
    End Sub

    ''' <summary>
    ''' Step 5:
    ''' Undouble
    ''' </summary>
    Private Sub Step5()
        ' These endings are undoubled by dropping their last letter, with no region tests: 'bonn'
        ' becomes 'bon' and 'eill' becomes 'eil'.
        If Me.IsSuffix("e"c, "n"c, "n"c) OrElse Me.IsSuffix("o"c, "n"c, "n"c) OrElse Me.IsSuffix("e"c, "t"c, "t"c) OrElse Me.IsSuffix("e"c, "l"c, "l"c) OrElse Me.IsSuffix("e"c, "i"c, "l"c, "l"c) Then
            Me.TextErase(1)
            Me.UpdateRSections()
        End If
    End Sub

    ''' <summary>
    ''' Step 6:
    ''' Un-Accent
    ''' </summary>
    Private Sub Step6()
        Dim leftAccentedE As Integer
        Dim leftVowel As Integer
        Dim rightNonVowel As Integer

        ' The three indices are taken as the last accented e, the last vowel and the last
        ' non-vowel, with -1 meaning none. For 'célèbr' they are 3, 3 and 5, so the 'è' at index 3
        ' becomes 'e'. For 'café' the last non-vowel 'f' is at index 2, before the 'é' at index 3,
        ' so nothing changes.
        leftAccentedE = Me.FindLastOf(FRENCH_ACCENTED_E)
        leftVowel = Me.FindLastOf(FRENCH_VOWELS)
        rightNonVowel = Me.FindLastNotOf(FRENCH_VOWELS)

        ' Finding an accented e must be the last vowel, and the following character must be a non-vowel
        If (leftAccentedE <> -1) AndAlso (rightNonVowel <> -1) AndAlso (leftAccentedE >= leftVowel) AndAlso (leftAccentedE < rightNonVowel) Then
            Me(leftAccentedE) = "e"c
        End If

    End Sub


    ''' <summary>
    '''  ic(s) -> iqU(s) (where ic is preceded by =al, em, ob, ol, or would be if ic following it were in R2)
    '''  iqUe
    ''' </summary>
    Private Function IctoIqu() As Boolean
        ' Returns True whenever the word ends in 'ic', whether the ending was deleted or
        ' rewritten, and False otherwise. The callers in Step1 ignore the value.
        Dim returnValue As Boolean

        If Me.IsSuffix("i"c, "c"c) Then
            ' In R2 'ic' is removed. Elsewhere it becomes the marked 'iqU', and only R2 and RV are
            ' recomputed after that rewrite.
            If Me.R2 <= (Me.Length - 2) Then
                Me.TextErase(2)
                Me.UpdateRSections()
                returnValue = True
            Else
                Me.TextErase(2)
                Me.AppendText("i"c)
                Me.AppendText("q"c)
                Me.AppendText("U"c)
                Me.FindR2(FRENCH_VOWELS)
                Me.FindFrenchRv(FRENCH_VOWELS)
                returnValue = True
            End If

        Else
            returnValue = False
        End If

        Return returnValue
    End Function


    ''' <summary>
    ''' Overrides the base property so that this stemmer reports the French language value.
    ''' </summary>
    Public Overrides ReadOnly Property Language() As Culture.EU.Language
        Get
            Return Culture.EU.Language.French
        End Get
    End Property
End Class

End Namespace
