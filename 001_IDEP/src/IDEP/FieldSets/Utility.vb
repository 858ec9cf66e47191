Namespace IDEP.FieldSets

''' <summary>
''' Shared helpers only. The private constructor below keeps it from being created.
''' </summary>
Public NotInheritable Class Utility

#Region " FileSystem "

        ''' <summary>
        ''' Fills the given table name cache with the valid table names (sheets or worksheets) of an Access or Excel table respectively.
        ''' </summary>
        ''' <param name="tableName">The table name field to set the values into.</param>
        ''' <param name="pathName">The path name of the file to retrieve the table names from.</param>
        ''' <param name="fileType">The type of file to use.</param>
        ''' <param name="rowsToSkip">The number of leading rows to skip.</param>
        ''' <remarks>Valid for Access and Excel files.</remarks>
        Public Shared Sub FillTableNameCache _
            (ByVal tableName As Validation.EnumField, _
            ByVal pathName As String, _
            ByVal fileType As FileSystem.FileType, _
            ByVal rowsToSkip As Short)

            ' Returns without touching the pick list when either argument is Nothing.
            If tableName Is Nothing OrElse pathName Is Nothing Then
                Exit Sub
            End If

            Dim table As Caching.Cache = tableName.PickList
            Dim file As Import.ImportConnection = Nothing
            Dim names As ArrayList

            ' Cleared before the file is opened, so a file that cannot be read leaves an empty
            ' list rather than the previous names.
            table.Clear()
            Try
                ' Only whether any rows are skipped is passed on, not how many.
                file = New Import.ImportConnection(pathName, fileType, (rowsToSkip > 0))
                names = file.TableNames
                If names IsNot Nothing Then
                    For Each name As String In names
                        Dim text As String = name
                        Select Case fileType
                            Case FileSystem.FileType.Access
                                If Not table.Contains(text) Then
                                    table.Add(text, text)
                                End If
                            Case FileSystem.FileType.Excel
                                ' Quoted sheet names lose their surrounding apostrophes before the
                                ' '$' test, e.g. 'My Sheet$' becomes My Sheet$.
                                If text.StartsWith("'", StringComparison.OrdinalIgnoreCase) AndAlso _
                                    text.EndsWith("'", StringComparison.OrdinalIgnoreCase) Then
                                    text = text.Substring(1, text.Length - 2)
                                End If
                                ' Only names ending in '$' are listed. The shown name drops the
                                ' '$', e.g. Sheet1$ becomes Sheet1, while the raw name is kept
                                ' with the entry.
                                If text.EndsWith("$", StringComparison.OrdinalIgnoreCase) Then
                                    text = text.Substring(0, text.Length - 1)
                                    ' '#' is shown as '.', and a doubled apostrophe as a single
                                    ' one.
                                    text = text.Replace("#", ".").Replace("''", "'")
                                    If Not table.Contains(text) Then
                                        table.Add(text, name)
                                    End If
                                End If
                            Case FileSystem.FileType.dBase
                                ' dBase names are added without a duplicate check.
                                table.Add(text, name)
                        End Select
                    Next
                End If
            Catch ex As Exception
                ' Errors are reported and logged. Only critical ones are rethrown, so otherwise
                ' the caller gets an empty or partial list.
                Localisation.Message.ShowWarning(Mnemonics.ErrorAction, Localisation.ResourceManager.GetCaption(Mnemonics.ExternalName), pathName)
                EH.Handler.Log(ex, pathName)
                If EH.Handler.IsCritical(ex) Then
                    Throw New EH.AppException(ex)
                End If
            Finally
                If Not file Is Nothing Then
                    file.Dispose()
                    file = Nothing
                End If
                ' Runs after success and failure alike, and LastUpdated goes up by one each time.
                table.Refresh()
                table.LastUpdated += 1
            End Try

        End Sub

#End Region

#Region " Csv Specific "

        ''' <summary>
        ''' Checks whether the Csv period format contains a year of the format yyyy followed by a month of the format mm.
        ''' </summary>
        ''' <param name="periodFormat">The Csv period format to check.</param>
        ''' <returns>True if the format is correct.</returns>
        Public Shared Function CheckPeriodFormat(ByVal periodFormat As String) As Boolean

            If periodFormat Is Nothing Then
                Return False
            End If

            Dim ok As Boolean = True

            ' Translated first, so JJJJMM becomes YYYYMM. The tests below ignore case, but the
            ' translation only maps capital letters.
            periodFormat = TranslatePeriodFormat(periodFormat)
            ' The year passes with YYYY. Otherwise YY is needed with no YYY, so YYMM passes and
            ' YYYMM fails.
            If periodFormat.IndexOf("YYYY", StringComparison.OrdinalIgnoreCase) < 0 Then
                If periodFormat.IndexOf("YYY", StringComparison.OrdinalIgnoreCase) >= 0 OrElse _
                   periodFormat.IndexOf("YY", StringComparison.OrdinalIgnoreCase) < 0 Then
                    ok = False
                End If
            End If

            ' The month needs MM without MMM, so a single M fails and so does MMM.
            If periodFormat.IndexOf("MMM", StringComparison.OrdinalIgnoreCase) >= 0 OrElse _
               periodFormat.IndexOf("MM", StringComparison.OrdinalIgnoreCase) < 0 Then
                ok = False
            End If

            Return ok

        End Function

        ''' <summary>
        ''' Translates a period format in another national language to a period format in English.
        ''' </summary>
        ''' <param name="periodFormat">The period format string in another national language.</param>
        ''' <returns>The period format string in English.</returns>
        Public Shared Function TranslatePeriodFormat(ByVal periodFormat As String) As String

            If periodFormat Is Nothing Then
                Return Nothing
            End If

            ' Each letter is replaced throughout the string, including any other text in the
            ' format. Order does not matter, since Y and M are never replaced themselves.
            periodFormat = periodFormat.Replace("J", "Y")  ' j First in most languages
            periodFormat = periodFormat.Replace("A", "Y")  ' a First for Portuguese & Spanish
            periodFormat = periodFormat.Replace("V", "Y")  ' v First for Dutch and French
            periodFormat = periodFormat.Replace("Å", "Y")  ' å First in Danish and Norwegian
            periodFormat = periodFormat.Replace("T", "M")
            periodFormat = periodFormat.Replace("K", "M")
            Return periodFormat

        End Function

#End Region

#Region " Word Specific "

        ''' <summary>
        ''' Checks whether the flow (I, X or I+N) in the flow report field is in the format I[ +N]
        ''' </summary>
        ''' <param name="flowFormat">The flow report field to check.</param>
        ''' <returns>True if the flow field is valid, false otherwise.</returns>
        Public Shared Function CheckFlowFormat(ByVal flowFormat As String) As Boolean

            If flowFormat Is Nothing Then
                Return False
            End If

            If flowFormat.Length <> 3 Then
                Return False
            End If

            ' Only the length and the first and third characters are tested. "I+N" gives True and
            ' "I+I" gives False.
            Return (flowFormat.Substring(0, 1) <> flowFormat.Substring(2, 1))

        End Function

#End Region

#Region " Cn8-Chapter "

        ''' <summary>
        ''' Check whether to explicitly enter a value in an import definition.
        ''' </summary>
        ''' <param name="field">Textfield.</param>
        ''' <param name="ccChapter98">Cn8Chapter98Cn8's cache.</param>
        Public Shared Function HandleChapter98Code _
            (ByVal field As Validation.TextField, _
             ByVal ccChapter98 As Caching.Cache) As Boolean

            If field Is Nothing Then
                Return False
            Else
                ' Both overloads read the field's current value and write the validity onto that
                ' same field.
                Return HandleChapter98Code(field.Value, field, ccChapter98)
            End If

        End Function

        ''' <summary>
        ''' Check whether to explicitly enter a value in an import definition.
        ''' </summary>
        ''' <param name="field">Enumfield.</param>
        ''' <param name="ccChapter98">Cn8Chapter98Cn8's cache.</param>
        Public Shared Function HandleChapter98Code _
            (ByVal field As Validation.EnumField, _
             ByVal ccChapter98 As Caching.Cache) As Boolean

            If field Is Nothing Then
                Return False
            Else
                Return HandleChapter98Code(field.Value, field, ccChapter98)
            End If

        End Function

        Private Shared Function HandleChapter98Code _
            (ByVal value As String, _
             ByVal field As Validation.AnyField, _
             ByVal ccChapter98 As Caching.Cache) As Boolean

            With field
                ' AndAlso binds before OrElse, so any 98 code qualifies, but 99 codes qualify only
                ' if not one of the four listed.
                If value IsNot Nothing Then
                    ' Starts with "98", or with "99" except for 99450000, 99500000, 99600000 and 99700000
                    If value.StartsWith("98", StringComparison.Ordinal) OrElse _
                        value.StartsWith("99", StringComparison.Ordinal) AndAlso _
                        value <> "99450000" AndAlso _
                        value <> "99500000" AndAlso _
                        value <> "99600000" AndAlso _
                        value <> "99700000" Then
                        ' A partial code counts as empty, so it is valid only when the field is
                        ' optional.
                        If value.Length < 8 Then
                            .IsValid = Not .Mandatory
                            .IsEmpty = True
                        ElseIf IsInChapter98Range(value, ccChapter98) Then
                            .IsValid = True
                            .IsEmpty = False
                        Else
                            .IsValid = False
                            .IsEmpty = False
                        End If
                        ' True only for a full code inside a chapter 98 range. False also covers
                        ' Nothing and every code outside the 98/99 test.
                        Return .IsValid
                    End If
                End If
                Return False
            End With

        End Function

        ''' <summary>
        ''' Each cache item is a range, with Key as the lower and Description as the upper bound,
        ''' both inclusive.
        ''' </summary>
        Private Shared Function IsInChapter98Range _
            (ByVal value As String, _
             ByVal ccChapter98 As Caching.Cache) As Boolean

            For Each item As Caching.CacheItem In ccChapter98
                ' Compared as text, which orders like numbers only while both sides have the same
                ' length, e.g. 98000000 <= 98123456 <= 98999999.
                If item.Key <= value AndAlso value <= item.Description Then
                    Return True
                End If
            Next
            Return False

        End Function

#End Region

        ''' <summary>
        ''' No instances, only shared members.
        ''' </summary>
        Private Sub New()
            ' Nothing
        End Sub

    End Class

End Namespace
