' Evaluates arithmetic formulas over five named inputs, A to E, and returns a Decimal, with
' IllegalValue as the error result. Evaluate and CheckFormulaSyntax each build a fresh
' EvalSymbolTable and Eval. Eval first converts the infix text into a space-separated postfix
' string, putting each symbol's value in as text, and then computes that string with an EvalStack
' of Doubles. The position and message of a failure are copied into shared fields, so
' ErrorPosition describes the most recent failing call across all callers.
Imports EH
Imports Jalvedor
Imports System.Globalization

Namespace Formulas

    Public NotInheritable Class Evaluator

        ''' <summary>
        ''' Character index of the last detected error; 0 for errors found while computing, and -1
        ''' after an Evaluate that succeeded. CheckFormulaSyntax sets it only when it returns False.
        ''' </summary>
        Public Shared ReadOnly Property ErrorPosition() As Integer
            Get
                Return _errorPosition
            End Get
        End Property

        ''' <summary>
        ''' The inputs map, in order, to A, B, C, D and E; with invoiceValue 200 and netMass 5, the
        ''' formula A*C/1000 gives 1.
        ''' </summary>
        Public Shared Function Evaluate(formula As String, invoiceValue As Decimal, supplementaryUnits As Decimal, _
                    netMass As Decimal, varD As Decimal, varE As Decimal) As Decimal
            Dim _SymbolTable As New EvalSymbolTable
            Dim calculator As New Eval
            ' Reset before every evaluation so that a success leaves ErrorPosition at -1.
            _errorPosition = -1
            _errorMessage = Nothing

            Try
                'Check for empty formula
                If (formula = String.Empty) Then
                    ' An empty formula returns IllegalValue without setting the error fields, so
                    ' ErrorPosition stays -1.
                    Return IllegalValue
                End If

                'Adding symbol declarations
                With _SymbolTable
                    .Add("A", invoiceValue)
                    .Add("B", supplementaryUnits)
                    .Add("C", netMass)
                    .Add("D", varD)
                    .Add("E", varE)
                End With

                'Calculate the  expression value
                calculator.SymbolTable = _SymbolTable
                Dim result As Decimal = calculator.Calculate(formula)
                ' Failure is detected through the position, not through the returned value.
                If calculator.ErrorPosition >= 0 Then
                    _errorPosition = calculator.ErrorPosition
                    _errorMessage = calculator.ErrorMessage
                    Return IllegalValue
                Else
                    Return result
                End If
            Catch ex As Exception
                ' Non-critical exceptions are reported and turned into IllegalValue; ErrorPosition
                ' is not updated for them.
                Handler.Report(ex, formula, invoiceValue, supplementaryUnits, netMass, varD, varE)
                If Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex)
                Else
                    Return IllegalValue
                End If
            Finally
                _SymbolTable = Nothing
                calculator = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Checks only structure and symbol names: every symbol gets 1 and nothing is computed, so
        ''' A/(B-1) passes even though it would divide by zero with those values.
        ''' </summary>
        Public Shared Function CheckFormulaSyntax(formula As String) As Boolean
            Dim _SymbolTable As New EvalSymbolTable
            Dim calculator As New Eval

            Try
                'Check for empty formula
                If (formula = String.Empty) Then
                    Return False
                End If

                'Adding symbol declarations with default value (1)
                With _SymbolTable
                    .Add("A", 1)
                    .Add("B", 1)
                    .Add("C", 1)
                    .Add("D", 1)
                    .Add("E", 1)
                End With

                'Check the expression syntax with default values
                calculator.SymbolTable = _SymbolTable
                Dim result As Boolean = calculator.CheckSyntax(formula)
                If calculator.ErrorPosition >= 0 Then
                    _errorPosition = calculator.ErrorPosition
                    _errorMessage = calculator.ErrorMessage
                    Return False
                Else
                    Return True
                End If
            Catch ex As Exception
                Handler.Report(ex, formula)
                If Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex)
                Else
                    Return False
                End If
            Finally
                _SymbolTable = Nothing
                calculator = Nothing
            End Try

        End Function

        Private Sub New() 'this class contains only shared members. so no need for instantiation
        End Sub

        ''' <summary>
        ''' Sentinel returned by Evaluate and Eval.Calculate for an empty formula, a syntax or
        ''' evaluation error, or a non-critical exception.
        ''' </summary>
        Public Const IllegalValue As Decimal = -666.666D

#Region "Eval Class"

        ''' <summary>
        ''' Infix calculator. InfixToPostfix performs shunting-yard conversion and DoEvaluate runs
        ''' the postfix result; SymbolTable must be filled before either public method is called.
        ''' </summary>
        Private Class Eval

            ''' <summary>
            ''' Parser states: NONE before any token, OPERAND after a number, symbol or closing
            ''' parenthesis, OPERATOR after a binary operator, and UNARYOP after a leading sign. An
            ''' opening parenthesis keeps the state, except that it turns UNARYOP into OPERATOR.
            ''' </summary>
            Private Const STATE_NONE As Integer = 0
            Private Const STATE_OPERAND As Integer = 1
            Private Const STATE_OPERATOR As Integer = 2
            Private Const STATE_UNARYOP As Integer = 3
            ''' <summary>
            ''' Postfix token for unary minus, kept apart from binary - so that DoEvaluate negates
            ''' one operand instead of subtracting two.
            ''' </summary>
            Private Const UNARY_NEG As String = "(-)"

            Private _errorMessage As String
            Private _errorPosition As Integer

            Public SymbolTable As New EvalSymbolTable

            Public ReadOnly Property ErrorMessage() As String
                Get
                    Return _errorMessage
                End Get
            End Property
            Public ReadOnly Property ErrorPosition() As Integer
                Get
                    Return _errorPosition
                End Get
            End Property

            Public Function CheckSyntax(expression As String) As Boolean
                Dim buffer As String = Nothing
                ' The postfix buffer is discarded; only the returned error position is used.
                _errorPosition = InfixToPostfix(expression, buffer)

                Return _errorPosition = -1
            End Function

            Public Function Calculate(expression As String) As Decimal
                Dim buffer As String = Nothing
                Try
                    _errorPosition = InfixToPostfix(expression, buffer)
                    If _errorPosition >= 0 Then
                        Return IllegalValue
                    End If
                    ' Arithmetic is done in Double and converted at the end. A result outside the
                    ' Decimal range, including the infinity from dividing a non-zero value by
                    ' zero, makes Convert.ToDecimal throw OverflowException.
                    Return Convert.ToDecimal(DoEvaluate(buffer))

                Catch over As OverflowException
                    ' Evaluation errors have no character position, so 0 is used and only the
                    ' message key tells the cases apart.
                    _errorPosition = 0
                    _errorMessage = "OverFlow"
                    Return IllegalValue
                Catch dividebyzero As DivideByZeroException
                    _errorPosition = 0
                    _errorMessage = "DivZero"
                    Return IllegalValue
                Catch ex As Exception
                    ' Anything else, including the BadToken and empty-stack exceptions raised by
                    ' the helpers, becomes FatalEvalError; it is rethrown wrapped only when
                    ' EH.Handler.IsCritical returns True.
                    _errorPosition = 0
                    _errorMessage = "FatalEvalError"
                    If EH.Handler.IsCritical(ex) Then
                        Throw New EH.AppException(ex, expression)
                    Else
                        Return IllegalValue
                    End If
                End Try

            End Function

            ''' <summary>
            ''' Returns -1 on success, with buffer holding the postfix tokens, each followed by one
            ''' space; on failure it returns the index of the offending character and sets
            ''' _errorMessage to a key. With A = 3, the formula 2*(A+1) yields 2 3 1 + * .
            ''' </summary>
            Private Function InfixToPostfix(expression As String, ByRef buffer As String) As Integer

                Dim _evalStack As New EvalStack
                Dim state As Integer = STATE_NONE
                Dim parenthesesLevel As Integer = 0
                Dim i As Integer = 0
                Dim representation As String
                Dim ch As Char
                Dim decimalSeparatorFound As Boolean

                While (i < expression.Length)
                    ' Both . and , are mapped to the culture's decimal separator before any test,
                    ' so 1.5 and 1,5 parse alike.
                    ch = Convert.ToChar(expression.Substring(i, 1), CultureInfo.InvariantCulture)
                    If ch = "."c Or ch = ","c Then
                        ch = Culture.Settings.DecimalDigit
                    End If
                    Select Case ch
                        Case "("c
                            ' A parenthesis directly after an operand, as in 2(3), fails at index
                            ' 1; there is no implicit multiplication.
                            If state = STATE_OPERAND Then
                                _errorMessage = "OperExp" 'Operator expected
                                Return i
                            End If
                            If state = STATE_UNARYOP Then
                                state = STATE_OPERATOR
                            End If
                            ' The ( stays on the stack as a barrier: its precedence is 0, so
                            ' binary operators never pop past it.
                            _evalStack.Push(ch)
                            parenthesesLevel += 1
                        Case ")"c
                            If state <> STATE_OPERAND Then
                                _errorMessage = "OperExp" 'Operator expected
                                Return i
                            End If
                            If parenthesesLevel = 0 Then
                                _errorMessage = "MatchClPar" 'No matching Opening Parenteses
                                Return i
                            End If

                            'Appending tokens to the output stream until a "(" is encountered
                            representation = _evalStack.Pop
                            ' Pops operators into the output until the matching (, which is
                            ' dropped; the level check above guarantees that one exists.
                            While representation <> "("
                                buffer = buffer & representation & " "
                                representation = _evalStack.Pop
                            End While
                            parenthesesLevel -= 1
                        Case "-"c, "+"c, "*"c, "/"c, "^"c
                            If state = STATE_OPERAND Then

                                'While the stack has operators with higher precedence 
                                'than current token, pop them. The Immediate operators are 
                                'popped and appended to the PostFix string 

                                While _evalStack.StackSize > 0
                                    ' Using >= pops operators of equal precedence first, which
                                    ' makes every binary operator left-associative: 8-3-2 gives 3,
                                    ' and 2^3^2 becomes 2 3 ^ 2 ^ and gives 64.
                                    If GetPrecedence(_evalStack.GetPop) >= _
                                     GetPrecedence(ch) Then
                                        buffer = buffer & _evalStack.Pop & " "
                                    Else
                                        Exit While
                                    End If
                                End While

                                _evalStack.Push(ch)
                                state = STATE_OPERATOR
                            Else ' if state is <> STATE_OPERAND then unary operator
                                ' A sign where an operand is expected is unary. Two signs in a
                                ' row, such as --2, are rejected, and *, / or ^ in that position
                                ' is an error.
                                If state = STATE_UNARYOP Then
                                    _errorMessage = "OperExp" 'Operator expected
                                    Return i
                                End If
                                'PostFix + and - operators as unary +operators 
                                'will always come before their operand, they are Pushed, 
                                'and popped from the stack before -high precedence ones - 
                                'are not popped by the prior to operations

                                If ch = "-"c Then
                                    ' With precedence 10, the unary minus is popped by any binary
                                    ' operator that follows, so -2^2 becomes 2 (-) 2 ^ and gives
                                    ' 4.
                                    _evalStack.Push(UNARY_NEG) ' "(-)" is unary minus
                                    state = STATE_UNARYOP
                                ElseIf ch = "+"c Then
                                    'omit plus unary
                                    state = STATE_UNARYOP
                                Else
                                    _errorMessage = "OperExp" 'Operator expected
                                    Return i
                                End If
                            End If
                        Case Else
                            If (ch >= "0"c AndAlso ch <= "9"c) OrElse ch = Culture.Settings.DecimalDigit Then
                                If state = STATE_OPERAND Then
                                    _errorMessage = "OperExp" 'Operator expected
                                    Return i
                                End If
                                'Get all the whole part of the digit
                                representation = String.Empty
                                decimalSeparatorFound = False
                                ' Consumes the whole run of digits and separators; the loop leaves
                                ' i one past the number, or at the end of the text.
                                While ("0123456789" & Culture.Settings.DecimalDigit).IndexOf(ch) >= 0
                                    If ch = Culture.Settings.DecimalDigit Then
                                        If decimalSeparatorFound Then
                                            _errorMessage = "MultiPoints" 'Multi decimal separators detected
                                            ' A second separator fails at its own index: for 1.2.3
                                            ' that is 3.
                                            Return i
                                        End If
                                        decimalSeparatorFound = True
                                    End If
                                    representation &= ch
                                    i += 1
                                    If i >= expression.Length Then
                                        Exit While
                                    End If
                                    ch = Convert.ToChar(expression.Substring(i, 1), CultureInfo.InvariantCulture)
                                    If ch = "."c Or ch = ","c Then
                                        ch = Culture.Settings.DecimalDigit
                                    End If
                                End While
                                ' Steps back one so that the outer loop's i += 1 lands on the
                                ' first character after the number.
                                i -= 1

                                ' A separator on its own, such as a lone . between operators, is
                                ' not a number.
                                If representation = CStr(Culture.Settings.DecimalDigit) Then
                                    _errorMessage = "OperInval" 'Invalid operand detected
                                    Return i
                                End If
                                buffer = buffer & representation & " "
                                state = STATE_OPERAND
                            ElseIf ch > " "c Then
                                If state = STATE_OPERAND Then
                                    _errorMessage = "OperExp" 'Operator expected
                                    Return i
                                End If
                                ' Symbols are read greedily, so AB is looked up as one name rather
                                ' than as A followed by B.
                                If IsSymbolCharFirst(ch) Then
                                    'Parse sting 
                                    representation = ch
                                    i = i + 1
                                    If i < expression.Length Then
                                        ch = Convert.ToChar(expression.Substring(i, 1), CultureInfo.InvariantCulture)
                                        If ch = "."c Or ch = ","c Then
                                            ch = Culture.Settings.DecimalDigit
                                        End If
                                        While IsSymbolChar(ch)
                                            representation &= ch
                                            i = i + 1
                                            If i >= expression.Length Then
                                                Exit While
                                            End If
                                            ch = Convert.ToChar(expression.Substring(i, 1), CultureInfo.InvariantCulture)
                                            If ch = "."c Or ch = ","c Then
                                                ch = Culture.Settings.DecimalDigit
                                            End If
                                        End While
                                    End If
                                Else
                                    _errorMessage = "UnExpChars" 'Unexpected text detected
                                    Return i
                                End If

                                If SymbolTable.IsSymbolDefined(representation) Then
                                    ' The symbol is replaced in the postfix text by its value
                                    ' converted with CStr, so DoEvaluate never sees names.
                                    buffer = buffer & CStr(SymbolTable.Value(representation)) & " "
                                    state = STATE_OPERAND
                                    ' After the scan, i is on the character after the name;
                                    ' stepping back lets the outer loop process that character.
                                    i -= 1
                                Else
                                    _errorMessage = "UndefinedSymbol" 'Symbol not defined
                                    ' Moves i back to the first character of the name, so for 2*F
                                    ' the error index is 2.
                                    i -= representation.Length
                                    Return i
                                End If
                            End If
                    End Select
                    i += 1
                End While

                ' The text must end with an operand. Blank input, a trailing operator or a
                ' trailing sign all fail, with the index equal to the text length.
                If state = STATE_NONE Or state = STATE_OPERATOR Or state = STATE_UNARYOP Then
                    _errorMessage = "OperExp" 'Operator expected
                    Return i
                ElseIf parenthesesLevel > 0 Then
                    _errorMessage = "ExpClPar" 'Expected a closing parenthesis
                    Return i
                Else
                    ' Flushes the remaining operators; no ( can be left, because parenthesesLevel
                    ' is 0 here.
                    Do While _evalStack.StackSize <> 0
                        buffer &= _evalStack.Pop & " "
                    Loop

                    Return -1
                End If
            End Function

            Private Shared Function GetPrecedence(ch As String) As Integer
                If ch = "+" Or ch = "-" Then
                    Return 1
                ElseIf ch = "*" Or ch = "/" Then
                    Return 2
                ElseIf ch = "^" Then
                    Return 3
                ElseIf ch = UNARY_NEG Then
                    Return 10
                Else
                    Return 0
                End If
            End Function

            ''' <summary>
            ''' Reads the space-terminated tokens from left to right, pushing numbers as Double and
            ''' applying each operator to the top stack values. The space after every token is what
            ''' lets the IndexOf loop pick up the last one.
            ''' </summary>
            Private Shared Function DoEvaluate(expression As String) As Double
                Dim _evalStack As New EvalStack
                Dim lastSpace, lastIndex As Integer
                lastIndex = 0
                lastSpace = expression.IndexOf(" ")
                Dim representation As String

                While lastSpace >= 0
                    representation = expression.Substring(lastIndex, _
                       lastSpace - lastIndex)
                    If Alternative.IsNumeric(representation) Then
                        _evalStack.Push(Convert.ToDouble(Alternative.ToCultureDecimal(representation))) ' only real numerals are converted
                    Else
                        Select Case representation
                            Case "+"
                                _evalStack.Push(_evalStack.PopValue + _evalStack.PopValue)
                            Case "-"
                                ' The right operand is on top, so it is popped first: 8 3 - gives
                                ' 5, not -5.
                                Dim subtrahend As Double = _evalStack.PopValue
                                Dim minuend As Double = _evalStack.PopValue
                                _evalStack.Push(minuend - subtrahend)
                            Case "*"
                                _evalStack.Push(_evalStack.PopValue * _evalStack.PopValue)
                            Case "/"
                                Dim divisor As Double = _evalStack.PopValue
                                Dim dividend As Double = _evalStack.PopValue
                                _evalStack.Push(dividend / divisor)
                            Case "^"
                                ' The same order applies to ^: the exponent is popped first, so 2
                                ' 3 ^ gives 8.
                                Dim divisor As Double = _evalStack.PopValue
                                Dim dividend As Double = _evalStack.PopValue
                                _evalStack.Push(Math.Pow(dividend, divisor))
                            Case UNARY_NEG  'A trick to differenciate substraction from allegebraic sign
                                _evalStack.Push(-_evalStack.PopValue)
                            Case Else ' functions or veribales
                                ' Any token that is neither numeric nor an operator aborts the
                                ' evaluation.
                                Throw New EH.AppException("BadToken")
                        End Select
                    End If

                    lastIndex = lastSpace + 1
                    lastSpace = expression.IndexOf(" ", lastIndex)
                End While

                ' Returns the top of the stack, or 0 when nothing was pushed.
                If _evalStack.StackSize > 0 Then
                    Return _evalStack.PopValue
                Else
                    Return 0.0R
                End If
            End Function

            Private Shared Function IsSymbolCharFirst(testChar As String) As Boolean
                ' This verifies that the character is a valid "symbol" character -- for our purposes 
                ' in order for something to be considered a symbol, it must start with an
                ' uppercase letter "A" - "Z" OR an underscore -- "_".
                If testChar Is Nothing Or testChar.Length < 1 Then
                    Return False
                End If

                Dim _char As String = testChar.Substring(0, 1)
                If (_char >= "A" And _char <= "Z") Or (_char = "_") _
                Then
                    Return True
                End If
                Return False
            End Function

            Private Shared Function IsSymbolChar(testChar As String) As Boolean
                ' This is a similar function to IsSymbolCharFirst, except that it also allows for centrally
                ' located numbers (although not the first character).
                If testChar Is Nothing Or testChar.Length < 1 Then
                    Return False
                End If

                Dim _char As String = testChar.Substring(0, 1)
                If (_char >= "A" And _char <= "Z") _
                Or "0123456789_".IndexOf(_char) >= 0 _
                Then
                    Return True
                End If

                Return False
            End Function

        End Class

        ''' <summary>
        ''' Maps symbol names to values in a case-sensitive Hashtable. Each name may be added only
        ''' once, and Add throws rather than returning False.
        ''' </summary>
        Private Class EvalSymbolTable
            Private _Symbols As New Hashtable
            Public Function Add(name As String, value As Object) As Boolean
                Dim result As Boolean = False

                If Not IsSymbolDefined(name) Then
                    ' Only values accepted by Alternative.IsNumeric are stored.
                    If Alternative.IsNumeric(value) Then
                        _Symbols.Add(name, value)
                        result = True
                    Else
                        Throw New EH.AppException("InvalidSymbolValue")
                    End If
                Else
                    Throw New EH.AppException("SymbolAlreadyDefined")
                End If

                Return result

            End Function
            Public Function IsSymbolDefined(name As String) As Boolean
                Return _Symbols.Contains(name)
            End Function

            Public Function Value(name As String) As Object
                If IsSymbolDefined(name) Then
                    Return _Symbols(name)
                Else
                    Throw New EH.AppException("UndefinedSymbol")
                End If

            End Function
        End Class

        ''' <summary>
        ''' Untyped stack used by both phases: InfixToPostfix stores operator strings and reads them
        ''' with Pop and GetPop, while DoEvaluate stores Doubles and reads them with PopValue. Each
        ''' method creates its own instance, so the casts match what was pushed.
        ''' </summary>
        Private Class EvalStack
            Private _stack As New Stack(10)
            Public ReadOnly Property StackSize() As Integer
                Get
                    Return _stack.Count
                End Get
            End Property

            Public Overloads Sub Push(value As String)
                _stack.Push(value)
            End Sub

            Public Overloads Sub Push(value As Double)
                _stack.Push(value)
            End Sub

            Public Function Pop() As String
                If _stack.Count > 0 Then
                    Return DirectCast(_stack.Pop(), String)
                Else
                    ' NOTE: this should never happen
                    Throw New EH.AppException("PopEmptyStack")
                End If
            End Function

            Public Function PopValue() As Double
                If _stack.Count > 0 Then
                    Return DirectCast(_stack.Pop(), Double)
                Else
                    Throw New EH.AppException("PopEmptyStack")
                End If
            End Function

            ''' <summary>
            ''' Peeks at the top entry without removing it.
            ''' </summary>
            Public Function GetPop() As String
                If _stack.Count > 0 Then
                    Return DirectCast(_stack.Peek(), String)
                Else
                    ' NOTE: this should never happen
                    Throw New EH.AppException("GetEmptyStack")
                End If
            End Function

        End Class


#End Region

        ''' <summary>
        ''' Shared error state, overwritten by each failing call from any caller.
        ''' </summary>
        Private Shared _errorPosition As Integer

        Private Shared _errorMessage As String
    End Class

End Namespace
