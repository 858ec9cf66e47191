Imports System.Data.OleDb
Imports System.Globalization

Namespace IDEP.Upgrade

    ''' <summary>
    ''' SQL steps of the database upgrade. Each runs one statement on the command given and writes
    ''' failures to the upgrade log. SqlErrors counts the failures that were not expected.
    ''' </summary>
    Public NotInheritable Class Utility

        ''' <summary>
        ''' The number of failed statements whose failure was not to be ignored.
        ''' </summary>
        Public Shared SqlErrors As Integer

        ''' <summary>
        ''' Runs sql, first formatted with args when there are any. A failure is logged, counted in
        ''' SqlErrors and gives False.
        ''' </summary>
        Public Shared Function DoSafeSql(ByVal cmd As OleDbCommand, ByVal sql As String, ByVal logger As Logging.IFormattedLogger, ByVal ParamArray args() As Object) As Boolean
            Return DoSafeSql(False, cmd, sql, logger, args)
        End Function

        ''' <summary>
        ''' As above; with ignore the failure is expected (a table an older version may not have),
        ''' so it is logged but not counted.
        ''' </summary>
        Public Shared Function DoSafeSql(ByVal ignore As Boolean, ByVal cmd As OleDbCommand, ByVal sql As String, ByVal logger As Logging.IFormattedLogger, ByVal ParamArray args() As Object) As Boolean
            If args IsNot Nothing AndAlso args.Length > 0 Then
                sql = String.Format(CultureInfo.InvariantCulture, sql, args)
            End If
            Try
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                Return True
            Catch ex As Exception
                If EH.Handler.IsCritical(ex) Then Throw
                EH.Handler.Log(ex, sql)
                If Not ignore Then SqlErrors += 1
                If logger IsNot Nothing Then
                    logger.Format("*** SQL error: {0} ({1})", ex.Message, sql)
                End If
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Runs sql. A failure is written to the log and thrown on to the caller.
        ''' </summary>
        Public Shared Sub DoSql(ByVal cmd As OleDbCommand, ByVal sql As String, ByVal logger As Logging.IFormattedLogger)
            Try
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                If logger IsNot Nothing AndAlso Not EH.Handler.IsCritical(ex) Then
                    logger.Format("*** SQL error: {0} ({1})", ex.Message, sql)
                End If
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' The first column of every row sql returns; Nothing, after logging, when it fails.
        ''' </summary>
        Public Shared Function ReaderToList(ByVal cmd As OleDbCommand, ByVal sql As String) As ArrayList
            Try
                cmd.CommandText = sql
                Dim list As New ArrayList()
                Using reader As IDataReader = cmd.ExecuteReader()
                    Do While reader.Read()
                        list.Add(reader.GetValue(0))
                    Loop
                End Using
                Return list
            Catch ex As Exception
                If EH.Handler.IsCritical(ex) Then Throw
                EH.Handler.Log(ex, sql)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Copies the import definitions and their fields from the old database named by connect
        ''' (a file name with its password, as used between brackets). Templates are copied only with
        ''' includeTemplates; otherwise they come again from ms.xml. isEmu is not needed by the copy:
        ''' value fields are renamed afterwards by the caller.
        ''' </summary>
        Public Shared Sub CopyImportFormats(ByVal cmd As OleDbCommand, ByVal connect As String, ByVal includeTemplates As Boolean, ByVal logger As Logging.IFormattedLogger, ByVal isEmu As Boolean)
            Dim condition As String = String.Empty
            If Not includeTemplates Then condition = " WHERE d.IsTemplate = 0"
            DoSafeSql(cmd, "INSERT INTO ImportDefinitions SELECT d.* FROM [{0}].ImportDefinitions AS d{1}", logger, connect, condition)
            DoSafeSql(cmd, "INSERT INTO ImportFields SELECT f.* FROM [{0}].ImportFields AS f INNER JOIN [{0}].ImportDefinitions AS d ON f.ImportName = d.ImportName{1}", logger, connect, condition)
        End Sub

        ''' <summary>
        ''' Only shared members; no instances.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The importable fields of each import type, keyed by the ImportType name. The applicable
        ''' field requirements of the years (ms_YYYY.xml) name the line fields; the three kinds of
        ''' port share the line's Port column, and a foreign value brings its currency. Each list
        ''' holds only names of the FieldMaps enum the import maps its columns with. An import
        ''' takes the goods code as GoodsCode (ContainsPsiGC tells whether it is the PSI's own code
        ''' or the CN8 code); a draft format names the ReturnLines columns, CN8Code and
        ''' PsiGoodsCode, which the draft output reads by name. Vies and ProdCom have no fields.
        ''' </summary>
        Public Shared Function OrganisePrototypes(ByVal applicableFields As Hashtable, ByVal memberState As Culture.EU.MemberState) As Hashtable
            Dim line As New ArrayList
            For Each name As String In applicableFields.Keys
                Select Case name
                    Case "Seaport", "Airport", "InlandPort"
                        name = "Port"
                    Case "InvoiceValueForeign", "StatisticalValueForeign"
                        If Not line.Contains("CurrencyCodeForeign") Then line.Add("CurrencyCodeForeign")
                End Select
                If [Enum].IsDefined(GetType(Common.FieldMaps.LineFields), name) AndAlso Not line.Contains(name) Then line.Add(name)
            Next
            If Not line.Contains("CN8Code") Then line.Add("CN8Code")
            line.Sort()
            Dim draft As New ArrayList(line)
            line.Remove("CN8Code")
            line.Remove("PsiGoodsCode")
            line.Insert(0, "GoodsCode")

            Dim multi As New ArrayList(New String() {"Declarant", "ReturnFlow", "ReturnPeriod"})
            multi.AddRange(line)

            Dim prototypes As New Hashtable
            prototypes("Line") = line
            prototypes("Ets") = line
            prototypes("Draft") = draft
            prototypes("MultiPsi") = multi
            prototypes("Combined") = multi
            prototypes("ExchangeRate") = New ArrayList(New String() {"CurrencyCode", "ExchangeRate", "Description"})
            prototypes("PsiGoodsCode") = New ArrayList(New String() {"PsiGoodsCode", "CN8Code", "AdditionalCode", "GoodsDescription", "FactorName"})
            prototypes("TradePartner") = New ArrayList(New String() {"PartnerVat", "PartnerName"})
            prototypes("Vies") = New ArrayList
            prototypes("ProdCom") = New ArrayList
            Return prototypes
        End Function

    End Class

End Namespace
