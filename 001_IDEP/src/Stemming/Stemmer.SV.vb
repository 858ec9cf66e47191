' Reduces a Swedish word to a stem by stripping endings, with a small helper that tests whether a
' character is in a set. Stem stores the word in the inherited working state, runs DoStem, and
' returns the working word as it stands afterwards. DoStem first skips short words and a fixed
' list of whole-word exceptions, some of which are swapped for a set stem. It then finds the R1
' region and runs three suffix steps in order. Each step removes at most one ending, only endings
' inside R1 count, and the region is refreshed after every erase so each step sees the word the
' previous one left.
Imports Culture.EU
Imports Stemming


Namespace Stemming


    Public NotInheritable Class StringUtil
#Region "Constructor"
        ' Do not allow any instances of this
        Private Sub New()
        End Sub
#End Region

        ''' <summary>
        ''' Scans the array in order and returns True at the first element equal to value; a Nothing
        ''' array gives False, as does an empty one.
        ''' </summary>
        Public Shared Function IsOneOf(ByVal value As Char, ByVal chars() As Char) As Boolean
            If chars Is Nothing Then Return False
            Dim i As Integer
            For i = 0 To chars.Length - 1
                If chars(i) = value Then Return True
            Next
            Return False
        End Function

    End Class

    Public NotInheritable Class StemmerSV
        Inherits Stemmer

        ''' <summary>
        ''' Vowel set handed to FindR1 to place the R1 region; it includes å, ä and ö as well as y.
        ''' </summary>
        Private ReadOnly SWEDISH_VOWELS() As Char = "aeiouyåäö".ToCharArray()
        Private Const LOWER_O_UMLAUTS As Char = "ö"c

#Region "Properties"
        ''' <summary>
        ''' Always reports Swedish, so callers can tell this stemmer's language from the shared base
        ''' type.
        ''' </summary>
        Public Overrides ReadOnly Property Language() As Language
            Get
                Return Culture.EU.Language.Swedish
            End Get
        End Property
#End Region

        ''' <summary>
        ''' The result is the working word after DoStem: the shortened word, a fixed replacement set
        ''' by IsException, or the input unchanged when no rule applies.
        ''' </summary>
        Public Overrides Function Stem(ByVal word As String) As String
            ' Initialize
            Me.Word = word
            DoStem()
            Return Me.Word
        End Function

        Private Sub DoStem()
            ' Check if there are 3 characters or more
            If Me.Length < 3 OrElse IsException() Then
                Return
            End If

            ' Find the first non-vowel following a vowel in word
            ' Store in R1 variable, which then is used for steps
            FindR1(SWEDISH_VOWELS)
            ' R1 equal to the length means the region is empty, so no ending can lie inside it and
            ' all three steps are skipped.
            If R1 = Me.Length Then
                Return
            End If

            ' Raising R1 to at least 3 keeps the first three characters out of the region. For
            ' example, an R1 of 2 becomes 3, so on a five-letter word only an ending that fits in
            ' the last two characters can match.
            If R1 < 3 Then
                R1 = 3
            End If

            ' The order matters because Step2 and Step3 test the word as Step1 left it, so an
            ' ending removed in Step1 can expose a consonant pair or suffix for the later steps.
            Step1()
            Step2()
            Step3()
        End Sub

        ''' <summary>
        ''' Gets a value indicating whether the current 
        ''' string is an exception like 'bar', 'lim', etc.
        ''' </summary>
        ''' <returns>
        ''' 	<c>true</c> if this instance is an exception; otherwise, <c>false</c>.
        ''' </returns>
        Private Function IsException() As Boolean
            ' Dispatches on length first, so each word is compared only with exceptions of the
            ' same length. A True result makes DoStem return at once, leaving the word untouched
            ' unless a case below replaced it.
            Select Case Me.Length
                Case 3
                    Select Case Me.Input
                        Case "bar", "kol", "lim", "lin", "rör" : Return True
                    End Select

                Case 4
                    Select Case Me.Input
                        Case "aska", "bara", "blad", "brom", "chip", "data", "dock", _
                             "ends", "koks", "kola", "leve", "lime"
                            Return True
                        Case "löpe", "majs", "mask", "mynt", "verk", "vide"
                            Return True
                    End Select

                Case 5
                    Select Case Me.Input
                        Case "bilar", "bilat", "blade", "borst", "broms", "böjar", "chips", _
                             "dator", "doser", "dosor", "galla"
                            Return True
                        Case "lager", "leder", "linor", "liter", "liten", "mjölk", "selar", _
                             "selen", "syror", "sågar", "ungar"
                            Return True
                        Case "vågar", "motor", "matte"
                            Return True
                    End Select

                Case 6
                    Select Case Me.Input
                        Case "bindig", "bindor", "blåsor", "cyklan", "dockor", "färske", _
                             "galler", "hackor", "häften", "klövar", "klöver"
                            Return True
                        Case "kvarts", "maskor", "mattor", "mjölke", "myntor", "ringen", _
                             "rostar", "rullar", "sikten", "skivor"
                            Return True
                        Case "skäror", "socker", "sockor", "syntar", _
                             "torkar", "tunnor", "valsar", "verkar", "vikter", "visare"
                            Return True
                        ' Unlike the plain matches, these cases overwrite Me.Word with a fixed
                        ' stem before returning True, so Stem returns that stem and no suffix step
                        ' runs; 'bildar' and 'bildade' both come out as 'bilda'.
                        Case "bildar"
                            Me.Word = "bilda"
                            Return True
                        Case "borrat"
                            Me.Word = "borra"
                            Return True
                        Case "stycke"
                            Return True
                    End Select

                Case 7
                    Select Case Me.Input
                        Case "ankaren", "borstar", "böjliga", "krossar", "kvarter", _
                             "lagligt", "levande"
                            Return True
                        Case "platina", "pressar", "rörliga", "skrubbe", "skrubba", _
                             "svarvar", "tändare"
                            Return True
                        Case "verklig"
                            Return True
                        Case "bildade"
                            Me.Word = "bilda"
                            Return True
                        Case "borrade"
                            Me.Word = "borra"
                            Return True
                        Case "stycken"
                            Me.Word = "stycke"
                            Return True
                        ' 'motorer' is mapped to 'motor', which is itself a five-letter exception,
                        ' so both forms give the same result.
                        Case "motorer"
                            Me.Word = "motor"
                            Return True
                    End Select

                Case 8
                    Select Case Me.Input
                        Case "analoger", "artikler", "cyklaner", "platiner"
                            Return True
                    End Select

                Case 9
                    Select Case Me.Input
                        Case "användare", "enhetligt"
                            Return True
                    End Select

                Case 10
                    Select Case Me.Input
                        Case "svällninga"
                            Return True
                        Case "användaren"
                            Me.Word = "användare"
                            Return True
                    End Select

                Case 11
                    Select Case Me.Input
                        Case "förstärkare"
                            Return True
                    End Select

            End Select
            ' Lengths outside 3 to 11, or unlisted words, fall through to here and let normal
            ' stemming go ahead.
            Return False
        End Function

        ''' <summary>
        ''' Tries the endings in the order written and stops at the first call that returns True. An
        ''' ending that ends with a shorter listed ending is tried before it, so 'arens' comes
        ''' before 'ens' and 'en' and is removed whole rather than only in part.
        ''' </summary>
        Private Sub Step1()
            If DeleteIfIsInR1("h"c, "e"c, "t"c, "e"c, "r"c, "n"c, "a"c, False) Then Return
            If DeleteIfIsInR1("h"c, "e"c, "t"c, "e"c, "n"c, "s"c, False) Then Return
            If DeleteIfIsInR1("a"c, "r"c, "n"c, "a"c, False) Then Return
            If DeleteIfIsInR1("e"c, "r"c, "n"c, "a"c, False) Then Return
            If DeleteIfIsInR1("o"c, "r"c, "n"c, "a"c, False) Then Return
            If DeleteIfIsInR1("a"c, "n"c, "d"c, "e"c, False) Then Return
            If DeleteIfIsInR1("a"c, "r"c, "n"c, "e"c, False) Then Return
            If DeleteIfIsInR1("a"c, "s"c, "t"c, "e"c, False) Then Return
            If DeleteIfIsInR1("a"c, "n"c, "d"c, "e"c, "n"c, False) Then Return
            If DeleteIfIsInR1("h"c, "e"c, "t"c, "e"c, "n"c, False) Then Return
            If DeleteIfIsInR1("h"c, "e"c, "t"c, "e"c, "r"c, False) Then Return
            If DeleteIfIsInR1("a"c, "r"c, "n"c, "a"c, "s"c, False) Then Return
            If DeleteIfIsInR1("e"c, "r"c, "n"c, "a"c, "s"c, False) Then Return
            If DeleteIfIsInR1("o"c, "r"c, "n"c, "a"c, "s"c, False) Then Return
            If DeleteIfIsInR1("a"c, "r"c, "e"c, "n"c, "s"c, False) Then Return
            If DeleteIfIsInR1("a"c, "n"c, "d"c, "e"c, "t"c, False) Then Return
            If DeleteIfIsInR1("a"c, "n"c, "d"c, "e"c, "s"c, False) Then Return
            If DeleteIfIsInR1("a"c, "r"c, "e"c, "n"c, False) Then Return
            If DeleteIfIsInR1("e"c, "r"c, "n"c, "s"c, False) Then Return
            If DeleteIfIsInR1("a"c, "d"c, "e"c, "s"c, False) Then Return
            If DeleteIfIsInR1("a"c, "r"c, "e"c, False) Then Return
            If DeleteIfIsInR1("a"c, "d"c, "e"c, False) Then Return
            If DeleteIfIsInR1("h"c, "e"c, "t"c, False) Then Return
            If DeleteIfIsInR1("a"c, "s"c, "t"c, False) Then Return
            If DeleteIfIsInR1("e"c, "n"c, "s"c, False) Then Return
            If DeleteIfIsInR1("e"c, "r"c, "n"c, False) Then Return
            If DeleteIfIsInR1("a"c, "t"c, False) Then Return
            If DeleteIfIsInR1("e"c, "s"c, False) Then Return
            If DeleteIfIsInR1("o"c, "r"c, False) Then Return
            If DeleteIfIsInR1("a"c, "d"c, False) Then Return
            If DeleteIfIsInR1("a"c, "s"c, False) Then Return
            If DeleteIfIsInR1("a"c, "r"c, False) Then Return
            If DeleteIfIsInR1("e"c, "r"c, False) Then Return
            If DeleteIfIsInR1("e"c, "n"c, False) Then Return
            If DeleteIfIsInR1("a"c, False) Then Return
            If DeleteIfIsInR1("e"c, False) Then Return
            ' A final 's' is reached only when no listed ending was removed. It is erased only
            ' when it lies in R1 and the letter before it is in the set, so a double 's' stays.
            If IsSuffixInR1("s"c) Then
                ' Only delete if preceded with a valid 's-ending'
                If Me.Length >= 2 AndAlso StringUtil.IsOneOf(Me(Me.Length - 2), "bcdfghjklmnoprtvy".ToCharArray()) Then
                    ' UpdateRSections follows every TextErase here and in the later steps so the
                    ' region bounds stay in line with the shorter word.
                    TextErase(1) : UpdateRSections()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Shortens a final consonant pair in R1 by erasing its last letter, so 'dd' becomes 'd'
        ''' and 'kt' becomes 'k'. The ElseIf chain handles only the first matching pair, so at most
        ''' one letter goes.
        ''' </summary>
        Private Sub Step2()
            If IsSuffixInR1("d"c, "d"c) Then
                TextErase(1) : UpdateRSections()
            ElseIf IsSuffixInR1("g"c, "d"c) Then
                TextErase(1) : UpdateRSections()
            ElseIf IsSuffixInR1("n"c, "n"c) Then
                TextErase(1) : UpdateRSections()
            ElseIf IsSuffixInR1("d"c, "t"c) Then
                TextErase(1) : UpdateRSections()
            ElseIf IsSuffixInR1("g"c, "t"c) Then
                TextErase(1) : UpdateRSections()
            ElseIf IsSuffixInR1("k"c, "t"c) Then
                TextErase(1) : UpdateRSections()
            ElseIf IsSuffixInR1("t"c, "t"c) Then
                TextErase(1) : UpdateRSections()
            End If
        End Sub

        ''' <summary>
        ''' Erases the final 't' of 'fullt' or 'löst', giving 'full' or 'lös'; otherwise it tries
        ''' 'lig', 'els' and 'ig'. OrElse stops at the first removal, so 'lig' wins over 'ig'. The
        ''' branch body is empty because the removal happens inside the calls themselves.
        ''' </summary>
        Private Sub Step3()
            If IsSuffixInR1("f"c, "u"c, "l"c, "l"c, "t"c) Then
                TextErase(1) : UpdateRSections()
            ElseIf IsSuffixInR1("l"c, "ö"c, "s"c, "t"c) Then
                TextErase(1) : UpdateRSections()
            ElseIf DeleteIfIsInR1("l"c, "i"c, "g"c, False) OrElse DeleteIfIsInR1("e"c, "l"c, "s"c, False) OrElse DeleteIfIsInR1("i"c, "g"c, False) Then
            End If
        End Sub

    End Class

End Namespace
