' Shared helpers for producing output from the application. CallOutput turns an output kind into
' an IOutput object, runs it and disposes it, or opens the report window instead. The decimal
' formatters turn database values, including Nothing and DBNull, into fixed-form strings.
' OpenPsiDatabase and ClosePsiDatabase are used as a pair that either borrows the current
' context's connection or owns a new one. ExportGrid writes the rows of a grid's view to a file
' the user picks, in a format chosen from the file type.
Imports System.Data.OleDb
Imports System.IO
Imports System.Windows.Forms

Imports Jalvedor

Imports Daba = Database
Imports Ets = IDEP.EuToolsDb
Imports Str = Strings
Imports IO = FileSystem.Utility
Imports Views = IDEP.Views
Imports Files = FileSystem
Imports Msg = Localisation.Message
Imports Res = Localisation.ResourceManager
Imports Prompt = IDEP.Prompting

Namespace IDEP.Output

	Public NotInheritable Class Utility

#Region " Shared methods "

		'----------------------------------------------------------------------------------------------------
		'   Shared methods
		'----------------------------------------------------------------------------------------------------

		Public Shared Function CallOutput(ByVal outputKind As Kind) As Boolean

			' Passes 0 and 0 as the range and False for the selection.
			Return CallOutput(outputKind, 0, 0, False)

		End Function

		Public Shared Function CallOutput(ByVal outputKind As Kind, ByVal fromNumber As Integer, _
			ByVal toNumber As Integer, ByVal useSelection As Boolean) As Boolean

			Dim ok As Boolean
			Dim output As IOutput = Nothing

			' Official and Draft each create an IOutput that is run and disposed below. Report
			' only opens the report window if it is not already open, and returns True without
			' producing any output. Any other kind leaves output as Nothing, so the function
			' returns False.
			Select Case outputKind
			Case Kind.Official
				output = New Official(fromNumber, toNumber, useSelection)
			Case Kind.Draft
				output = New Draft(fromNumber, toNumber)
			Case Kind.Report
				If Not ViewX.Manager.FormExists("Report") Then
					Dim report As New Views.Report(Main.MainWindow)
					report.Show()
				End If
				Return True
			Case Else
				output = Nothing
			End Select

			If output IsNot Nothing Then
				ok = output.Perform()
				' The output is disposed right after Perform, whatever result Perform gave.
				output.Dispose()
				output = Nothing
			End If

			Return ok

		End Function

    ''' <summary>
    ''' Shared format with a comma as decimal separator and no group separator, used by
    ''' DecimalToStringThreeDecimals; for example, 1234.5 is written as 1234,5.
    ''' </summary>
    Private Shared _threeDecimalsFormat As System.Globalization.NumberFormatInfo = SetThreeDecimalsFormat()

    Private Shared Function SetThreeDecimalsFormat() As System.Globalization.NumberFormatInfo
      Return New System.Globalization.NumberFormatInfo() With { _
        .NumberDecimalDigits = 3, _
        .NumberDecimalSeparator = ",", _
        .NumberGroupSeparator = "" _
      }
    End Function

    ''' <summary>
    ''' Shared format with a point as decimal separator and no group separator, used by
    ''' DecimalToStringTwoDecimals.
    ''' </summary>
    Private Shared _twoDecimalsInvariantFormat As System.Globalization.NumberFormatInfo = SetTwoDecimalsInvariantFormat()

    Private Shared Function SetTwoDecimalsInvariantFormat() As System.Globalization.NumberFormatInfo
      Return New System.Globalization.NumberFormatInfo() With { _
        .NumberDecimalDigits = 2, _
        .NumberDecimalSeparator = ".", _
        .NumberGroupSeparator = "" _
      }
    End Function

    ''' <summary>
    ''' Rounds half away from zero to a whole number. It adds 0.5 to positive values and subtracts
    ''' 0.5 from the rest, and Decimal.ToInt64 then truncates toward zero. So 2.5 becomes 3.0 and
    ''' then 3, -2.5 becomes -3.0 and then -3, and 2.4 becomes 2.9 and then 2. Zero becomes -0.5 and
    ''' truncates to 0. Nothing stays Nothing and DBNull gives "0".
    ''' </summary>
    Public Shared Function DecimalToString(ByVal value As Object) As String

      If value Is Nothing Then Return Nothing
      If value Is DBNull.Value Then Return "0"

      Dim decimalValue As Decimal = Convert.ToDecimal(value, System.Globalization.CultureInfo.InvariantCulture)
      If decimalValue > 0 Then
        decimalValue += 0.5D
      Else
        decimalValue -= 0.5D
      End If

      Return Decimal.ToInt64(decimalValue).ToString(System.Globalization.CultureInfo.InvariantCulture)

    End Function

    ''' <summary>
    ''' Writes the value unrounded in invariant form, so the separator is a point and the decimal
    ''' keeps its own scale; Nothing and DBNull are handled as in DecimalToString.
    ''' </summary>
    Public Shared Function DecimalToStringNoRound(ByVal value As Object) As String

      If value Is Nothing Then Return Nothing
      If value Is DBNull.Value Then Return "0"

      Dim decimalValue As Decimal = Convert.ToDecimal(value, System.Globalization.CultureInfo.InvariantCulture)

      Return decimalValue.ToString(System.Globalization.CultureInfo.InvariantCulture)

    End Function

    ''' <summary>
    ''' Rounds the value to three places with Jalvedor.Alternative.Round, then writes it with a
    ''' comma separator and no grouping.
    ''' </summary>
    Public Shared Function DecimalToStringThreeDecimals(ByVal value As Object) As String

      If value Is Nothing Then Return Nothing
      If value Is DBNull.Value Then Return "0"

      Dim decimalValue As Decimal = Convert.ToDecimal(value, System.Globalization.CultureInfo.InvariantCulture)

      Return Jalvedor.Alternative.Round(decimalValue, 3).ToString(_threeDecimalsFormat)

    End Function

    ''' <summary>
    ''' Rounds the value to two places with Jalvedor.Alternative.Round, then writes it with a point
    ''' separator and no grouping.
    ''' </summary>
    Public Shared Function DecimalToStringTwoDecimals(ByVal value As Object) As String

      If value Is Nothing Then Return Nothing
      If value Is DBNull.Value Then Return "0"

      Dim decimalValue As Decimal = Convert.ToDecimal(value, System.Globalization.CultureInfo.InvariantCulture)

      Return Jalvedor.Alternative.Round(decimalValue, 2).ToString(_twoDecimalsInvariantFormat)

    End Function

    ''' <summary>
    ''' When psi is the current context's id, the context's own connection is returned; it is
    ''' shared, and the caller must not dispose it. Otherwise a new connection is opened, and the
    ''' caller owns it. ClosePsiDatabase follows the same rule, so each call should be paired with
    ''' it.
    ''' </summary>
    Public Shared Function OpenPsiDatabase(ByVal psi As String) As Jalvedor.Database.PritalorDataConnection
      Try
        ' ===== Open the connection. ===========================================================================

        If psi = Context.PsiContext.CurrentId Then
          Return Context.PsiContext.Current.Connection
        End If

        Dim connection As New Jalvedor.Database.PritalorDataConnection("Psi", psi)
        connection.Open()

        ' A connection that did not reach the Open state is disposed and Nothing is returned, so
        ' callers must check for Nothing.
        If Not connection.State = ConnectionState.Open Then
          connection.Dispose()
          Return Nothing
        End If

        Return connection

      Catch ex As Exception
        ' A non-critical error is reported and gives Nothing; a critical one is reported, wrapped
        ' in AppException and rethrown.
        EH.Handler.Report(ex)
        If EH.Handler.IsCritical(ex) Then
          Throw New EH.AppException(ex)
        End If
        Return Nothing
      End Try
    End Function

    Public Shared Sub ClosePsiDatabase(ByVal connection As Jalvedor.Database.PritalorDataConnection)
      Try
        If connection IsNot Nothing Then
          ' The current context's connection is shared and stays open; only connections opened for
          ' another PSI are disposed.
          If Not connection Is Context.PsiContext.Current.Connection Then
            connection.Dispose()
          End If
          ' This clears only the ByVal parameter; the caller's variable still refers to the
          ' connection.
          connection = Nothing
        End If
      Catch ex As Exception
        EH.Handler.Report(ex)
        If EH.Handler.IsCritical(ex) Then
          Throw New EH.AppException(ex)
        End If
      End Try
    End Sub

    ''' <summary>
    ''' Writes every row of the grid's DataView, in view order, to a file the user picks. The first
    ''' table style's column styles decide both which columns are written and in what order. It
    ''' returns True only after all rows are written. An empty view, a refused overwrite or a failed
    ''' delete ends with False before any saver is created.
    ''' </summary>
    Public Shared Function ExportGrid(ByVal grid As Gui.Grid.ListGrid, ByVal contextName As String) As Boolean

      If grid Is Nothing Then Return False

      Dim view As System.Data.DataView = grid.DataView
      Dim style As DataGridTableStyle = grid.TableStyles(0)
      Dim dialogCaption As String = Res.GetCaption("Export", contextName)

      ' ===== Check view. ======================================================================================

      If view.Count = 0 Then
        Msg.ShowInformation("NoInformation", Res.GetCaption(contextName, "Title"))
        Return False
      End If

      ' ===== Open the file to save to. ========================================================================

      Dim selection As String

      selection = Files.Prompt.GetFile(Nothing, dialogCaption, Files.FileType.Any, True)

      ' The type chosen in the dialog wins. If that type is Unknown, it is taken from the file
      ' name, and Any falls back to Text. The file's extension is then changed to match the final
      ' type.
      Dim fileType As Files.FileType = Files.Prompt.SelectedType
      If fileType = Files.FileType.Unknown Then
        fileType = Files.Utility.FileTypeOfFile(selection)
      End If
      If fileType = Files.FileType.Any Then
        fileType = Files.FileType.Text
      End If

      selection = Files.Utility.ChangeExtension(selection, fileType)

      If IDEP.Operations.Warnings.WarnProtectedDirectory(selection) Then Return False

      If selection Is Nothing Then Return False

      ' An existing file is only replaced after the user confirms, and it is deleted before
      ' writing; if the delete fails, the export stops with a warning.
      If File.Exists(selection) Then
        If Not Msg.Confirm("FileExistsOverwrite", dialogCaption, selection) Then
          Return False
        End If
        If Not Files.Utility.DeleteFile(selection) Then
          Msg.ShowWarning("ErrorAction", Res.GetCaption("Delete", selection))
          Return False
        End If
      End If

      ' ===== Open output. =====================================================================================

      Dim saver As Daba.ISaver = Nothing

      Try
      ' Each kind of saver is set up before any rows are written. Excel and Access get a table
      ' plus one field per column, text and HTML get a header record, and XML gets a saver built
      ' from the context name and "Item". Any other file type leaves saver as Nothing, and the
      ' export returns False.
      Select Case fileType

        Case Files.FileType.Excel, Files.FileType.Access

          ' ----- Define database. --------------------------------------------------------------------------------

          saver = New Daba.DatabaseSaver(selection, fileType)

          With CType(saver, Daba.DatabaseSaver)

            ' ----- Set table. ------------------------------------------------------------------------------------

            .AddTable(contextName, True)

            ' ----- Set columns. ----------------------------------------------------------------------------------

            Dim columnView As DataGridColumnStyle
            Dim fieldLength As Integer
            For Each columnView In style.GridColumnStyles
              ' MaxLength is -1 for a column without a length limit, and that is passed on as a
              ' field length of 0.
              fieldLength = view.Table.Columns(columnView.MappingName).MaxLength
              If fieldLength = -1 Then fieldLength = 0
              .AddField(contextName, columnView.MappingName, columnView.HeaderText, fieldLength)
            Next

            .OpenTable(contextName)

          End With

        Case Files.FileType.Text, Files.FileType.Html

          ' ----- Define with line for each record (no tables). --------------------------------------------------

          If fileType = Files.FileType.Text Then
            saver = New Daba.TextSaver(selection)
          Else
            saver = New Daba.HtmlSaver(selection)
          End If

          With saver

          ' ----- Create header line. ---------------------------------------------------------------------------

          .StartRecord()
          Dim columnView As DataGridColumnStyle
            For Each columnView In style.GridColumnStyles
              ' Each column's header text is written under its mapping name, so the titles form
              ' the first record of the file.
              .WriteValue(columnView.MappingName, columnView.HeaderText)
            Next
          .EndRecord()

          End With

        Case Files.FileType.Xml

          saver = New Daba.XmlSaver(selection, contextName, "Item")

      End Select
      Catch
        ' If setup fails after the saver was created, the saver is closed to release the file, and
        ' the exception is passed on.
        If saver IsNot Nothing Then
          saver.Close()
        End If
        Throw
      End Try

      ' ===== Do export. =======================================================================================

      If saver Is Nothing Then Return False

      Dim counter As Integer

      Try

        ' ----- Set progress bar. -----------------------------------------------------------------------------

        Main.ProgressBar.Configure(1, view.Count, 100, Res.GetCaption("Export", contextName))

        ' ----- Write records. --------------------------------------------------------------------------------

        Dim index As Integer
        Dim columnView As DataGridColumnStyle
        For index = 0 To view.Count - 1
          ' The progress bar moves once for every 100 records; with 250 records it moves twice,
          ' and the last 50 records give no step.
          counter += 1
          saver.StartRecord()
          For Each columnView In style.GridColumnStyles
            saver.WriteValue(columnView.MappingName, view(index).Row(columnView.MappingName))
          Next
          saver.EndRecord()
          If counter = 100 Then
            counter = 0
            Main.ProgressBar.Increment()
          End If
        Next

        Msg.ShowInformation("OperationComplete", dialogCaption, selection)

        Return True

      Catch ex As Exception
        EH.Handler.Report(ex)
        If EH.Handler.IsCritical(ex) Then
          Throw New EH.AppException(ex)
        End If
      Finally
        ' The saver is closed and the progress bar reset whether the export succeeded, reported an
        ' error or rethrew one.
        If saver IsNot Nothing Then
          saver.Close()
        End If
        Main.ProgressBar.Reset()
      End Try

      ' This is reached only after a non-critical error was reported in the catch block.
      Return False

    End Function

#End Region

		'----------------------------------------------------------------------------------------------------
		'   Constructor (shared class)
		'----------------------------------------------------------------------------------------------------

		Private Sub New()
		End Sub

	End Class

End Namespace
