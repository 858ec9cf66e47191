' Reduces Portuguese words to stems by rewriting the word held in the inherited Stemmer state
' through a fixed chain of suffix rules. Stem lowercases the input and spells ã and õ as 'a~' and
' 'o~', so every suffix table can name nasal vowels letter by letter. DoStem then either settles
' the word through IsException or finds R1, R2 and RV and runs Step1 through Step5. Step1 hands
' over to Step2 when it removed nothing, and either one calls Step3 once it has shortened the
' word. The flag they set decides whether DoStem runs Step4, while Step5 always closes the chain,
' and Stem finally turns the tilde pairs back into ã and õ.
Namespace Stemming
    ''' <summary>
    ''' The members used here without qualification, such as Word, Input, Length, Rv, the region
    ''' finders and the erase, append and delete helpers, come from the inherited Stemmer. This
    ''' class only supplies the word lists and the order in which the suffix rules are tried.
    ''' </summary>
    Public NotInheritable Class StemmerPT
        Inherits Stemmer
#Region " Control Variables "
        'Allowed characters '~'
        Private m_step1_step2_altered As Boolean
#End Region
#Region " Language Constants "
        Private Const LOWER_A_ACUTE As Char = "á"c
        ''' <summary>
        ''' Stem rewrites these two letters as 'a~' and 'o~' before stemming and restores them
        ''' afterwards; every other accented letter stays a single character.
        ''' </summary>
        Private Const LOWER_A_TILDE As Char = "ã"c
        Private Const LOWER_E_CIRCUMFLEX As Char = "ê"c
        Private Const LOWER_I_ACUTE As Char = "í"c
        Private Const LOWER_O_ACUTE As Char = "ó"c
        Private Const LOWER_O_TILDE As Char = "õ"c
        Private Const TILDE As Char = "~"c
#End Region
#Region " Language Personalization "
        ''' <summary>
        ''' 'ã' and 'õ' are absent from this set because Stem has already rewritten them, so the 'a'
        ''' or 'o' left behind counts as a vowel while the '~' does not.
        ''' </summary>
        Private ReadOnly PORTUGUESE_VOWELS As Char() = "aeiouáéíóúâêô".ToCharArray()
        'Exeption not for stemming
        Private ReadOnly MULTI_SPLITTERS As String = " acetado acetais acumulaça~o acumuladores animais apontadores apontamentos aspiradores " _
                                                   & "aspirantes barrar barras barris barro bilhas boca bocais bolas boleada but buta caça cacos " _
                                                   & "cada cadernais cadernos calandrados calandras calçado calças calda caldos calibrados calibres " _
                                                   & "cantaria cantos carbonadas carretéis carretos chama chamada chamados cigarrilhas cigarrilhos " _
                                                   & "coalhados coalho cobre cobrindo coca com comando como compras comprimir condutas condutividade " _
                                                   & "confeitaria confeitos congeladores conjunta conserva conservaça~o conservadas conservado " _
                                                   & "conservados conservantes conservas contas controladores controlo copa copos corindo correia " _
                                                   & "correias correr corrida cortada cortadas cortado cortados cortar corte cortes costura " _
                                                   & "costurados costurar cozinha cozinhadas cozinhar cozinhas cubos curtas cutelaria cutelos " _
                                                   & "decapados decapantes descodificadores descodificar desinfectadas desinfectantes " _
                                                   & "desodorizantes desodorizar detonadores detonantes dispersar dispersos dispostivo dispostos " _
                                                   & "dopadas dopé dos doseados doses dourada douradas dourado dourados douro duplicaça~o " _
                                                   & "duplicadores electricamente electricidade embalados embalar engenharia engenhos entalhadas " _
                                                   & "entalhar entalhes entrem entremeadas envelopar envelopes escavaça~o escavadoras esgotado " _
                                                   & "esgotos espaciais especiais especiarias essenciais essencias estabelecido estabelecimentos " _
                                                   & "estradas estrados exemplares exemplo fatias fatos fenda fender fendida fendidas filas filó " _
                                                   & "galerias galos gel geleias gelo gomados gomas gorras gorros índia índio lacas laços lamelada " _
                                                   & "lamelar lamelas lançar lanças lancis linguados lingues malas maleáveis mantas manto mar " _
                                                   & "marear marcar marcas marinha marinhos mas masou modem modo naturais natureza numeradores " _
                                                   & "numericamente oxidaça~o oxidados oxidi palma palmiste paralelamente paralelas paralelos parqué " _
                                                   & "parques perada peras persianas persianer pessoais pessoas pinças pincéis plantas plantes porcas " _
                                                   & "porco postais postes potas potes pratense pratensis pregar pregos propan propano publicaço~es " _
                                                   & "publicidade quinol quinoleicas rami ramos sacada sacos sebastes sebes sebo sinais sinos sobras " _
                                                   & "sobre taças tacos tal talas telefones telefonia tendas tendo ter tero tranformaça~o " _
                                                   & "tranformadores triazolam triazoles val vale var varas viscose viscosidade torre torres"

        ''' <summary>
        ''' Each word list in this region is bounded by spaces, and IsException wraps the input in
        ''' spaces, so only whole entries match. Entries use the tilde spelling that Stem produces,
        ''' as in 'conservaça~o'. A word found in SPLITTERS keeps its form, while a word in
        ''' ELIMINANDO goes to Eliminate. ELIMINANDO is tested first, so a word listed in both, such
        ''' as 'com', 'dos' or 'ter', is eliminated.
        ''' </summary>
        Private ReadOnly EXECPTION_SPLITTERS As String = " activa activos actividades aglomeraça~o aglomerante aglomerar agulhados alterna alternada " _
                                                       & "alternadores alveolada aminados aparas aparos aramidas arear areadas aromatizantes assentamento " _
                                                       & "azoto bala bancas bancarias banha barbear cargo carris cascos castanho cavalas cereais cilindrada " _
                                                       & "cintar classificadores colares colha contínuo cordéis dentes desbastadoras desportivas " _
                                                       & "destilarias dobrar dobráveis docas dragas elásticos elementares elevadores eliminadores " _
                                                       & "emulsionantes endireitar entrançar envernizar espessos espumantes facas fiado fiados gradis " _
                                                       & "gráficos hidróxi higiéne lam lava lavada lavagem levados linho livros malt meso modelar " _
                                                       & "mole molde mont motorista oriente panados parido par passa passe pastéis pasto patas pateras " _
                                                       & "pentes permuta pernos pesca picea pintar podar polo poli quadros raiado red rodos rosas selos " _
                                                       & "talheres talho técnicos tiro troços vegetativo "
        'Stemming Splitters
        Private ReadOnly STEM_SPLITTERS As String = " aquecer aquecimento articulaça~o articulares fechar fumar grana pontes solo solea "
        'All the splitters
        Private ReadOnly SPLITTERS As String = (MULTI_SPLITTERS + EXECPTION_SPLITTERS + STEM_SPLITTERS)
        'Eliminating Term
        Private ReadOnly ELIMINANDO As String = " com como contendo conter cuja cujas cujo cujos dela deles devem devendo " _
                                               & "dos feita feitas feitos finalidade finalidades fora foram geral " _
                                               & "geralmente mas mesmas mesmo mesmos nenhum nenhuma noutras noutro noutros num " _
                                               & "numa obtida obtidas obtido obtidos outra outras outro outros " _
                                               & "representaço~es representando representem  seja sejam ser serem tenha " _
                                               & "tenham ter tipo tipos toda todas todo todos única único únicos " _
                                               & "vez vezes "
#End Region
        ''' <summary>
        ''' Tells users of the base Stemmer which language this instance handles; the value is fixed
        ''' and does not depend on any word.
        ''' </summary>
        Public Overrides ReadOnly Property Language() As Culture.EU.Language
            Get
                Return Culture.EU.Language.Portuguese
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing for Nothing; otherwise it returns the stem of the lowercased word.
        ''' Example: 'Conservação' becomes 'conservaça~o', which IsException finds in the splitter
        ''' list, so DoStem leaves it alone and the tilde pair is turned back to give 'conservação'.
        ''' </summary>
        Public Overrides Function [Stem](word As String) As String
            If word Is Nothing Then Return Nothing

            ' ToLowerInvariant runs first so that 'Ã' and 'Õ' also become the lowercase letters
            ' replaced here. The lists, the Select Case in IsException and the tables in Step1 and
            ' Step2 are all written in this lowercase tilde form, and 'ç' is kept as one letter.
            Me.Word = word.ToLowerInvariant.Replace(LOWER_A_TILDE, "a~").Replace(LOWER_O_TILDE, "o~")

            ' DoStem reads and rewrites Me.Word and the region positions in place and returns
            ' nothing.
            DoStem()

            ' The Nothing test covers a word left as Nothing after DoStem. The tilde search skips
            ' both replacements when no nasal vowel is left, for instance after Step2 removed
            ' 'ara~o'.
            If Me.Word IsNot Nothing AndAlso Me.Word.IndexOf("~"c) >= 0 Then
                ' Only a '~' directly after 'a' or 'o' is folded back; a tilde after any other
                ' letter stays in the output.
                Return Me.Word.Replace("a~", LOWER_A_TILDE).Replace("o~", LOWER_O_TILDE)
            Else
                ' Words without a tilde are returned exactly as DoStem left them, including fixed
                ' stems from IsException that contain '*'.
                Return Me.Word
            End If
        End Function

        ''' <summary>
        ''' Words shorter than three letters are returned unchanged. The flag is reset for each word
        ''' before Step1 because Step4 is skipped whenever Step1 or Step2 has shortened the current
        ''' word. The regions must be found before any step, since every suffix test is made against
        ''' R1, R2 or RV.
        ''' </summary>
        Private Sub DoStem()
            'If the word is longer or equal than 3 letters
            If (Length >= 3) Then
                'If is an exeption that can not be stemmed,
                'will be eliminated or return unstemmed will return
                If IsException() Then Return
                'Else do the stemming
                Me.m_step1_step2_altered = False

                'Find the regions
                FindR1(PORTUGUESE_VOWELS)
                FindR2(PORTUGUESE_VOWELS)
                ' FindPortugueseRv sets Rv, which Step1, Step3 and Step5 also read directly. They
                ' compare it with Length - n to check that the letter n places from the end,
                ' counting the last letter as 1, lies inside RV.
                FindPortugueseRv(PORTUGUESE_VOWELS)
                'Step 1
                Step1()
                'If there were no changes in Step1 or Step2
                If (Not m_step1_step2_altered) Then
                    ' Step 4
                    Step4()
                End If
                'Step 5
                Step5()
            End If
        End Sub

        ''' <summary>
        ''' Returns True when the word needs no suffix steps: it was eliminated, it is a listed
        ''' splitter kept as it is, or it is one of the Select Case words whose stem is set here
        ''' directly. False sends DoStem on to the regions and steps.
        ''' </summary>
        Private Function IsException() As Boolean
            ' Padding with spaces turns the IndexOf calls into whole-word lookups in the
            ' space-delimited lists; without the spaces, 'arra' would be found inside 'barrar'.
            Dim TempWord As String = " " + Me.Input + " "
            'Test if the word is on the list of eliminados
            'if it is, erase it and return
            If (ELIMINANDO.IndexOf(TempWord, StringComparison.OrdinalIgnoreCase) >= 0) Then
                ' Stopwords such as 'contendo' or 'outros' are passed to Eliminate, and the True
                ' return keeps DoStem from stemming whatever is left.
                Eliminate()
                Return True
                'Test if the word is in the list of splitters,
                'if it is, return
            ElseIf SPLITTERS.IndexOf(TempWord, StringComparison.OrdinalIgnoreCase) >= 0 Then
                ' Splitter words keep the form Stem gave them, nasal tilde pairs included, and
                ' Stem turns those pairs back afterwards.
                Return True
            End If
            'Because the stemming will not affect these words
            'we will stem them here instead of insert an exeption
            'list that could easily grow
            Select Case Me.Input
                ' 'bate' and 'bateria' return True without any assignment, so they keep their own
                ' spelling. The other cases below assign a fixed stem to Word and also return
                ' True.
                Case "bate"
                    Return True
                Case "bateria"
                    Return True
                Case "baterias"
                    Word = "bateria"
                    Return True
                Case "cama", "camas", "cames"
                    Word = "cama"
                    Return True
                Case "camada", "camadas"
                    Word = "camada"
                    Return True
                Case "canais", "cano", "canos"
                    ' Several spellings can share one fixed stem: 'canais', 'cano' and 'canos' all
                    ' become 'can'.
                    Word = "can"
                    Return True
                Case "cana", "canas"
                    Word = "cana"
                    Return True
                Case "canela", "canelas"
                    Word = "canela"
                    Return True
                Case "canelados", "canelar"
                    Word = "canel"
                    Return True
                Case "cardas", "cardos"
                    Word = "card"
                    Return True
                Case "cardada", "cardadas", _
                     "cardado", "cardados"
                    Word = "cardad"
                    Return True
                Case "carregados", "carregamento", _
                     "carregar", "carregáveis"
                    Word = "carreg"
                    Return True
                Case "carregadoras", "carregadores"
                    Word = "carregador"
                    Return True
                ' Case labels use the tilde spelling from Stem, so 'circulação' reaches this case
                ' as 'circulaça~o'. The stem 'circula' holds no tilde and is returned as it
                ' stands.
                Case "circulaça~o", "circuladores"
                    Word = "circula"
                    Return True
                Case "circular", "circulares"
                    Word = "circular"
                    Return True
                Case "condensaça~o", "condensaço~es", "condensador", "condensadores"
                    Word = "condensa"
                    Return True
                Case "condensado", "condensados"
                    Word = "condensado"
                    Return True
                Case "correia", "correias"
                    Word = "correia"
                    Return True
                Case "correr", "corrida"
                    Word = "corr"
                    Return True
                Case "cozinha", "cozinhas"
                    Word = "cozinha"
                    Return True
                Case "cozinhadas", "cozinhar"
                    Word = "cozinha*"
                    Return True
                Case "dourada", "douradas", "douro"
                    Word = "dour"
                    Return True
                Case "dourado", "dourados"
                    Word = "dourado"
                    Return True
                Case "bordo", "bordos"
                    Word = "bordo"
                    Return True
                Case "bacalhau", "bacalhaus"
                    Word = "bacalhau"
                    Return True
                Case "anidrido", "anidras"
                    ' The '*' stays in the returned stem, because Stem only rewrites tilde pairs
                    ' and no step runs after a True return.
                    Word = "anidr*"
                    Return True
                Case "encadernada", "encadernar"
                    Word = "encaderna"
                    Return True
                Case "encadernaça~o", "encadernaço~es"
                    ' 'encadernaç' keeps its 'ç' because Step5, which turns a final 'ç' into 'c',
                    ' does not run for words settled here.
                    Word = "encadernaç"
                    Return True
                Case "equipamento", "equipamentos"
                    Word = "equipamento"
                    Return True
                Case "fechada", "fechadas", "fechados"
                    Word = "fecha"
                    Return True
                Case "fecho", "fechos"
                    Word = "fecho"
                    Return True
                Case "fumo", "fumos"
                    Word = "fumo"
                    Return True
                Case "fumadas", "fumado", "fumados"
                    Word = "fumad"
                    Return True
                Case "fundo", "fundos"
                    Word = "fundo"
                    Return True
                Case "granada", "granadas"
                    Word = "granada"
                    Return True
                Case "granida", "granido"
                    Word = "granid"
                    Return True
                Case "indicadoras", "indicadores"
                    Word = "indicador"
                    Return True
                Case "liga", "ligas"
                    Word = "lig"
                    Return True
                Case "lixo", "lixos"
                    Word = "lix"
                    Return True
                Case "meio", "meios"
                    Word = "meio"
                    Return True
                Case "objectiva", "objectivas"
                    Word = "objectiv"
                    Return True
                Case "parte", "partes"
                    Word = "parte"
                    Return True
                Case "pelos", "pelo"
                    Word = "pelo"
                    Return True
                Case "pele", "peles"
                    Word = "pele"
                    Return True
                Case "ponto", "pontos"
                    Word = "ponto"
                    Return True
                Case "porto", "portos"
                    Word = "porto"
                    Return True
                Case "prato", "pratos"
                    Word = "prato"
                    Return True
                Case "sala", "salas"
                    Word = "sala"
                    Return True
                Case "salada", "saladas"
                    Word = "salada"
                    Return True
                Case "sola", "solas"
                    Word = "sola"
                    Return True
                Case Else
                    ' Only words that reach this case go through regions and steps.
                    Return False
            End Select
        End Function
        ''' <summary>
        ''' Tries the suffix rules in a fixed order and applies the first one that matches. It then
        ''' hands over to Step2 if the length did not change, or otherwise sets the flag and calls
        ''' Step3. Longer endings come before shorter ones that end them, such as 'amente' before
        ''' 'mente'. A match on the short form would end the chain and leave part of the long ending
        ''' behind.
        ''' </summary>
        Private Sub Step1()
            ' Length is the only change detector. Every branch here that erases or replaces
            ' letters ends shorter, including 'ência' to 'ente', which replaces five letters with
            ' four.
            Dim OriginalLength As Integer = Length

            'Test RV for (Plural) atribute
            If IsSuffixInR2("u"c, "c"c, "i"c, "o"c, "n"c, "e"c, "s"c) Then
                ' Seven letters are tested and six are erased; if TextErase drops trailing
                ' letters, 'uciones' is cut back to 'u', as 'ución' is further down.
                ' UpdateRSections follows each direct erase so that later tests read regions for
                ' the shorter word.
                TextErase(6)
                UpdateRSections()

                'Test RV for etc
            ElseIf DeleteIfIsInR2("a"c, "m"c, "e"c, "n"c, "t"c, "o"c, "s"c, True) _
                        OrElse DeleteIfIsInR2("i"c, "m"c, "e"c, "n"c, "t"c, "o"c, "s"c, True) _
                        OrElse DeleteIfIsInR2("a"c, "m"c, "e"c, "n"c, "t"c, "o"c, True) _
                        OrElse DeleteIfIsInR2("i"c, "m"c, "e"c, "n"c, "t"c, "o"c, True) _
                        OrElse DeleteIfIsInR2("a"c, "d"c, "o"c, "r"c, "a"c, "s"c, True) _
                        OrElse DeleteIfIsInR2("a"c, "d"c, "o"c, "r"c, "e"c, "s"c, True) _
                        OrElse DeleteIfIsInR2("a"c, "ç"c, "o"c, "~"c, "e"c, "s"c, True) Then
                'Do nothing else

                'Test R2 for (Plural) atribute
            ElseIf IsSuffixInR2("ê"c, "n"c, "c"c, "i"c, "a"c, "s"c) Then
                ' The six letters of 'ências' are erased and 'en' then 'te' are appended, giving
                ' 'ente'. A word of length 12 therefore ends with length 12 - 6 + 4 = 10.
                TextErase(6)
                AppendText("e"c, "n"c)
                AppendText("t"c, "e"c)
                UpdateRSections()
                'Test R2 for (Singular) atribute
            ElseIf IsSuffixInR2("l"c, "o"c, "g"c, "í"c, "a"c, "s"c) Then
                ' Three of the six letters of 'logías' are erased, leaving 'log'. The singular
                ' 'logía' reaches the same ending further down by erasing two of five.
                TextErase(3)
                UpdateRSections()
            ElseIf DeleteIfIsInR1("a"c, "m"c, "e"c, "n"c, "t"c, "e"c, True) Then
                ' After 'amente' goes, a preceding 'iv' is removed, and only in that case is an
                ' 'at' before it tried too. For example, 'relativamente' can end as 'rel' if each
                ' part lies in its region. Otherwise, at most one of 'os', 'ic' or 'ad' is
                ' removed.
                If DeleteIfIsInR2("i"c, "v"c, False) Then
                    DeleteIfIsInR2("a"c, "t"c, False)
                ElseIf DeleteIfIsInR2("o"c, "s"c, True) OrElse DeleteIfIsInR2("i"c, "c"c, True) OrElse _
                    DeleteIfIsInR2("a"c, "d"c, True) Then
                    'Do nothing else
                End If
            ElseIf DeleteIfIsInR2("i"c, "d"c, "a"c, "d"c, "e"c, "s"c, True) Then
                ' The Not ... AndAlso chain stops at the first successful deletion, so at most one
                ' of 'abil', 'ic' and 'iv' is removed after 'idades'.
                If Not DeleteIfIsInR2("a"c, "b"c, "i"c, "l"c, True) AndAlso Not DeleteIfIsInR2("i"c, "c"c, True) AndAlso DeleteIfIsInR2("i"c, "v"c, True) Then
                    'Do nothing else
                End If
                'Test R2 for (Singular) atribute
            ElseIf IsSuffixInR2("l"c, "o"c, "g"c, "í"c, "a"c) Then
                TextErase(2)
                UpdateRSections()
            ElseIf IsSuffixInR2("u"c, "c"c, "i"c, "ó"c, "n"c) Then
                TextErase(4)
                UpdateRSections()
            ElseIf IsSuffixInR2("ê"c, "n"c, "c"c, "i"c, "a"c) Then
                ' This is the same replacement as the plural form: five letters out and four in,
                ' so 'ência' ends as 'ente'.
                TextErase(5)
                AppendText("e"c, "n"c)
                AppendText("t"c, "e"c)
                UpdateRSections()
            ElseIf DeleteIfIsInR2("m"c, "e"c, "n"c, "t"c, "e"c, True) Then
                ' At most one of 'ante', 'avel' and 'ível' is removed before 'mente'. This branch
                ' is reached only when 'amente' did not match in R1.
                If Not DeleteIfIsInR2("a"c, "n"c, "t"c, "e"c, True) _
                     AndAlso Not DeleteIfIsInR2("a"c, "v"c, "e"c, "l"c, True) _
                     AndAlso DeleteIfIsInR2("í"c, "v"c, "e"c, "l"c, True) Then
                    'Do nothing else
                End If
            ElseIf DeleteIfIsInR2("i"c, "d"c, "a"c, "d"c, "e"c, True) Then
                ' The follow-up is the same as in the 'idades' branch: at most one of 'abil', 'ic'
                ' and 'iv' goes.
                If Not DeleteIfIsInR2("a"c, "b"c, "i"c, "l"c, True) AndAlso Not DeleteIfIsInR2("i"c, "c"c, True) AndAlso DeleteIfIsInR2("i"c, "v"c, True) Then
                    'Do nothing else
                End If
            ElseIf IsSuffix("e"c, "i"c, "r"c, "a"c, "s"c) Then
                ' This rule tests the ending anywhere in the word but acts only when RV starts no
                ' later than the 'i'. The last letter is at Length - 1, so the 'i' of 'eiras' is
                ' at Length - 4. For a ten-letter word that position is 6, so Rv must be 6 or
                ' less, and then two letters are erased, leaving 'eir'.
                If Rv <= Length - 4 Then
                    TextErase(2)
                    UpdateRSections()
                End If
                'Test R2 for (Singular) atribute
            Else
                ' Reached when no earlier branch matched. The chain removes at most one of these
                ' endings, testing longer forms first. Only when none of them matched does the
                ' nested chain below try 'ivas', 'ivos', 'eira', 'iva', 'ivo' and the rest.
                If Not DeleteIfIsInR2("a"c, "n"c, "t"c, "e"c, "s"c, True) _
                        AndAlso Not DeleteIfIsInR2("â"c, "n"c, "c"c, "i"c, "a"c, True) _
                        AndAlso Not DeleteIfIsInR2("i"c, "s"c, "m"c, "o"c, "s"c, True) _
                        AndAlso Not DeleteIfIsInR2("i"c, "s"c, "t"c, "a"c, "s"c, True) _
                        AndAlso Not DeleteIfIsInR2("a"c, "d"c, "o"c, "r"c, "a"c, True) _
                        AndAlso Not DeleteIfIsInR2("a"c, "ç"c, "a"c, "~"c, "o"c, True) _
                        AndAlso Not DeleteIfIsInR2("a"c, "n"c, "t"c, "e"c, True) _
                        AndAlso Not DeleteIfIsInR2("e"c, "z"c, "a"c, "s"c, True) _
                        AndAlso Not DeleteIfIsInR2("i"c, "c"c, "o"c, "s"c, True) _
                        AndAlso Not DeleteIfIsInR2("i"c, "c"c, "a"c, "s"c, True) _
                        AndAlso Not DeleteIfIsInR2("i"c, "s"c, "m"c, "o"c, True) _
                        AndAlso Not DeleteIfIsInR2("á"c, "v"c, "e"c, "l"c, True) _
                        AndAlso Not DeleteIfIsInR2("í"c, "v"c, "e"c, "l"c, True) _
                        AndAlso Not DeleteIfIsInR2("i"c, "s"c, "t"c, "a"c, True) _
                        AndAlso Not DeleteIfIsInR2("o"c, "s"c, "o"c, "s"c, True) _
                        AndAlso Not DeleteIfIsInR2("o"c, "s"c, "a"c, "s"c, True) _
                        AndAlso Not DeleteIfIsInR2("a"c, "d"c, "o"c, "r"c, True) _
                        Then
                    ' An 'ivas' ending may take a preceding 'at' with it, so 'ativas' is removed
                    ' in two parts. The same holds for 'ivos', 'iva' and 'ivo' below.
                    If DeleteIfIsInR2("i"c, "v"c, "a"c, "s"c, True) Then
                        If DeleteIfIsInR2("a"c, "t"c, True) Then
                            'Do nothing else
                        End If
                    ElseIf DeleteIfIsInR2("i"c, "v"c, "o"c, "s"c, True) Then
                        If DeleteIfIsInR2("a"c, "t"c, True) Then
                            'Do nothing else
                        End If
                    ElseIf IsSuffix("e"c, "i"c, "r"c, "a"c) Then
                        ' As for 'eiras', RV must start no later than the 'i', here at Length - 3.
                        ' Only the final 'a' is erased, again leaving 'eir'.
                        If Rv <= Length - 3 Then
                            TextErase(1)
                            UpdateRSections()
                        End If
                    ElseIf DeleteIfIsInR2("i"c, "v"c, "a"c, True) Then
                        If DeleteIfIsInR2("a"c, "t"c, True) Then
                            'Do nothing else
                        End If
                    ElseIf DeleteIfIsInR2("i"c, "v"c, "o"c, True) Then
                        If DeleteIfIsInR2("a"c, "t"c, True) Then
                            'Do nothing else
                        End If
                    ElseIf DeleteIfIsInR2("e"c, "z"c, "a"c, True) _
                        OrElse DeleteIfIsInR2("i"c, "c"c, "o"c, True) _
                        OrElse DeleteIfIsInR2("i"c, "c"c, "a"c, True) _
                        OrElse DeleteIfIsInR2("o"c, "s"c, "o"c, True) _
                    OrElse DeleteIfIsInR2("o"c, "s"c, "a"c, True) Then
                        'Do nothing else
                    End If
                End If
            End If

            ' Comparing with the length captured on entry tells whether any rule fired. An 'eira'
            ' or 'eiras' word whose Rv test failed therefore counts as unchanged and still goes to
            ' Step2.
            If OriginalLength = Length Then
                Step2()
            Else
                ' The flag tells DoStem to skip Step4 for this word.
                m_step1_step2_altered = True
                Step3()
            End If
        End Sub

        ''' <summary>
        ''' Called only when Step1 changed nothing. It removes at most one verb ending that lies in
        ''' RV, and within each family the longest forms come first, so 'aríamos' is tried before
        ''' 'íamos' and 'amos'.
        ''' </summary>
        Private Sub Step2()
            Dim OriginalLength As Integer = Length

            ' Each AndAlso Not stops the chain at the first deletion. Nasal endings use the tilde
            ' spelling from Stem, so 'falarão', seen as 'falara~o', can match 'ara~o'. 'adas'
            ' comes before 'as' and 'ariam' before 'iam', since a word ending in the longer form
            ' also ends in the shorter one and would otherwise lose too little.
            If Not DeleteIfIsInRV("a"c, "r"c, "í"c, "a"c, "m"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "r"c, "í"c, "a"c, "m"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "r"c, "í"c, "a"c, "m"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("á"c, "s"c, "s"c, "e"c, "m"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("ê"c, "s"c, "s"c, "e"c, "m"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("í"c, "s"c, "s"c, "e"c, "m"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "r"c, "í"c, "e"c, "i"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "r"c, "í"c, "e"c, "i"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "r"c, "í"c, "e"c, "i"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("á"c, "s"c, "s"c, "e"c, "i"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("é"c, "s"c, "s"c, "e"c, "i"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("í"c, "s"c, "s"c, "e"c, "i"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("á"c, "r"c, "a"c, "m"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("é"c, "r"c, "a"c, "m"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("í"c, "r"c, "a"c, "m"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("á"c, "v"c, "a"c, "m"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "r"c, "e"c, "m"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "r"c, "e"c, "m"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "r"c, "e"c, "m"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "r"c, "i"c, "a"c, "m"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "r"c, "i"c, "a"c, "m"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "r"c, "i"c, "a"c, "m"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "s"c, "s"c, "e"c, "m"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "s"c, "s"c, "e"c, "m"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "s"c, "s"c, "e"c, "m"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "r"c, "a"c, "~"c, "o"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "r"c, "a"c, "~"c, "o"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "r"c, "a"c, "~"c, "o"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "r"c, "i"c, "a"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "r"c, "i"c, "a"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "r"c, "i"c, "a"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "r"c, "d"c, "e"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "r"c, "d"c, "e"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "r"c, "d"c, "e"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "s"c, "s"c, "e"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "s"c, "s"c, "e"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "s"c, "s"c, "e"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "s"c, "t"c, "e"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "s"c, "t"c, "e"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "s"c, "t"c, "e"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("á"c, "r"c, "e"c, "i"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "r"c, "e"c, "i"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("é"c, "r"c, "e"c, "i"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "r"c, "e"c, "i"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("í"c, "r"c, "e"c, "i"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "r"c, "e"c, "i"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("á"c, "v"c, "e"c, "i"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("í"c, "a"c, "m"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "r"c, "m"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "r"c, "m"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "r"c, "m"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "r"c, "i"c, "a"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "r"c, "i"c, "a"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "r"c, "i"c, "a"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "s"c, "s"c, "e"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "s"c, "s"c, "e"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "s"c, "s"c, "e"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "s"c, "t"c, "e"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "s"c, "t"c, "e"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "s"c, "t"c, "e"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "r"c, "e"c, "i"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "r"c, "e"c, "i"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "r"c, "e"c, "i"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "r"c, "a"c, "m"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "r"c, "a"c, "m"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "r"c, "a"c, "m"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "v"c, "a"c, "m"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "r"c, "e"c, "m"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "r"c, "e"c, "m"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "r"c, "e"c, "m"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "n"c, "d"c, "o"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "n"c, "d"c, "o"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "n"c, "d"c, "o"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "d"c, "a"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "d"c, "a"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "r"c, "á"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "r"c, "a"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "r"c, "á"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "r"c, "a"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "r"c, "á"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "v"c, "a"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "r"c, "e"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "r"c, "e"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "r"c, "e"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("í"c, "e"c, "i"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "d"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "d"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("á"c, "m"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "m"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "m"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "m"c, "o"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "r"c, "a"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "d"c, "a"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "d"c, "a"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "r"c, "á"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "r"c, "a"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "r"c, "á"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "r"c, "a"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "r"c, "á"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "v"c, "a"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "a"c, "m"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "d"c, "o"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "d"c, "o"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "a"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "i"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "i"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "r"c, "a"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "a"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "i"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "m"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "m"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "r"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "r"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "r"c, False) _
                    AndAlso Not DeleteIfIsInRV("a"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "s"c, False) _
                    AndAlso Not DeleteIfIsInRV("e"c, "u"c, False) _
                    AndAlso Not DeleteIfIsInRV("i"c, "u"c, False) Then
                ' 'ou' is tried last, only when no other ending was removed.
                DeleteIfIsInRV("o"c, "u"c, False)
            End If

            ' Step3 runs only when a verb ending was removed, and the flag set here makes DoStem
            ' skip Step4.
            If OriginalLength <> Length Then
                m_step1_step2_altered = True
                Step3()
            End If
        End Sub

        ''' <summary>
        ''' Called only from Step1 or Step2 after the word got shorter. A trailing 'ci' loses its
        ''' 'i' when that 'i', at position Length - 1, lies inside RV, leaving 'c'.
        ''' </summary>
        Private Sub Step3()
            If IsSuffix("c"c, "i"c) AndAlso Rv <= Length - 1 Then
                TextErase(1)
                UpdateRSections()
            End If
        End Sub

        ''' <summary>
        ''' Runs only when Step1 and Step2 both changed nothing. At most one of the endings 'os',
        ''' 'a', 'i', 'o', 'á', 'í' or 'ó' is removed from RV, and 'ó' is tried only after all the
        ''' others failed.
        ''' </summary>
        Private Sub Step4()
            If Not DeleteIfIsInRV("o"c, "s"c, True) AndAlso Not DeleteIfIsInRV("a"c, True) AndAlso Not DeleteIfIsInRV("i"c, True) AndAlso Not DeleteIfIsInRV("o"c, True) _
        AndAlso Not DeleteIfIsInRV("á"c, True) AndAlso Not DeleteIfIsInRV("í"c, True) Then
                DeleteIfIsInRV("ó"c, True)
            End If
        End Sub

        ''' <summary>
        ''' Runs for every word that reached the steps. If a final 'e', 'é' or 'ê' in RV is removed
        ''' and the word then ends in 'gu' or 'ci' with the 'u' or 'i' inside RV, that letter is
        ''' erased too, so a word ending 'gue' can end in 'g'. Only when no such vowel was removed
        ''' does a final 'ç' become 'c'.
        ''' </summary>
        Private Sub Step5()
            If DeleteIfIsInRV("e"c, False) Then
                ' Length >= 1 keeps Length - 1 from being negative, and Rv <= Length - 1 places
                ' the last letter inside RV.
                If Length >= 1 AndAlso Rv <= Length - 1 AndAlso (IsSuffix("g"c, "u"c) OrElse IsSuffix("c"c, "i"c)) Then
                    TextErase(1)
                    UpdateRSections()
                End If
            ElseIf DeleteIfIsInRV("é"c, False) Then
                If Length >= 1 AndAlso Rv <= Length - 1 AndAlso (IsSuffix("g"c, "u"c) OrElse IsSuffix("c"c, "i"c)) Then
                    TextErase(1)
                    UpdateRSections()
                End If
            ElseIf DeleteIfIsInRV("ê"c, False) Then
                If Length >= 1 AndAlso Rv <= Length - 1 AndAlso (IsSuffix("g"c, "u"c) OrElse IsSuffix("c"c, "i"c)) Then
                    TextErase(1)
                    UpdateRSections()
                End If
            ElseIf Length >= 1 AndAlso Me(Length - 1) = "ç"c Then
                Me(Length - 1) = "c"c
            End If
        End Sub

    End Class
End Namespace
