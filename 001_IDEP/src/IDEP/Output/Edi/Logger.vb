' Collects one row per sent return in an in-memory copy of the SentMessages table. On commit it
' updates each return's header in the database of that return's PSI and saves the rows back. The
' constructor loads only the table schema, LogReturn adds rows stamped with the logger's single
' timestamp, Merge takes over rows from another logger, and Commit writes them out. Dispose runs
' Commit(False) so that the logged returns are unlocked even when the caller never commits.
' LogSession stands apart: it writes one EdiLog row at once.
Imports IDEP
Imports IDEP.Context
Imports Jalvedor.Database
Imports System.Globalization

Namespace IDEP.Output.Edi
	''' <summary>
	''' Helper class to accumulate messages that are sent one after each other
	''' within the context of larger *Import-Export-* transactions.
	''' </summary>
	Public Class Logger
		Implements IDisposable

#Region " Implements IDisposable "

		''' <summary>
		''' With disposing True, the logged returns are unlocked through Commit(False, None) first,
		''' while the data set still exists, because Commit reads it. The adapter and data set are
		''' released only after that.
		''' </summary>
		Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
			If disposing Then
				Me.Commit(False, IDEP.Types.OutputBitmap.None)
				If _adapter IsNot Nothing Then
					_adapter.Dispose()
					_adapter = Nothing
				End If
				If _dataSet IsNot Nothing Then
					_dataSet.Dispose()
					_dataSet = Nothing
				End If
			End If
		End Sub

		Public Overloads Sub Dispose() Implements IDisposable.Dispose
			Me.Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub
#End Region 'Implements IDisposable

#Region " Initialization "

		''' <summary>
		''' Only the schema of SentMessages is filled, with no rows, so the table starts empty and
		''' holds only rows added by LogReturn or Merge. The invariant culture keeps data set
		''' formatting independent of the user's locale.
		''' </summary>
		Public Sub New(ByVal timestamp As Date)
			_timestamp = timestamp
			_dataSet = New DataSet()
			_dataSet.Locale = CultureInfo.InvariantCulture
			Dim sql As String = "SELECT * FROM SentMessages"
			_adapter = New PritalorDataAdapter(OverallContext.Connection, sql, "SentMessages")
			_adapter.FillSchema(_dataSet, SchemaType.Mapped)
		End Sub

#End Region 'Initialization

		''' <summary>
		''' Merges the specified logger into this logger
		''' </summary>
		Public Sub Merge(ByVal otherLogger As Logger)
			' A Nothing logger is ignored. Merge with preserveChanges True keeps this logger's
			' current values where rows match, and the rows taken over are walked by this logger's
			' Commit like its own.
			If otherLogger Is Nothing Then Exit Sub
			Dim table As DataTable = otherLogger.DataTable
			Me.DataTable.Merge(table, True)
		End Sub

#Region " RowNumber | Timestamp | MessageNumber | DocumentID | PSI | Workstation | ReturnNumber | ReturnFlow | ReturnType "

		''' <summary>
		''' The ordinals are used as column indexes into SentMessages, so their order must match the
		''' column order that FillSchema produces, starting with Timestamp at index 0.
		''' </summary>
		Private Enum FieldMap
			Timestamp = 0
			MessageNumber
			DocumentID
			PSI
			Workstation
			ReturnNumber
			ReturnPeriod
			ReturnFlow
			ReturnType
		End Enum

		Private _dataSet As DataSet
		Private _adapter As PritalorDataAdapter

		''' <summary>
		''' This is the first table of the data set, the only one the constructor fills.
		''' </summary>
		Private ReadOnly Property DataTable() As DataTable
			Get
				Return _dataSet.Tables(0)
			End Get
		End Property

#End Region 'RowNumber | Timestamp | MessageNumber | DocumentID | PSI | Workstation | ReturnNumber | ReturnFlow | ReturnType

#Region " Defaults "

		Private _timestamp As Date

#End Region 'Defaults

#Region " Log "

		''' <param name="documentId">DocumentId, 35 numeric characters, used as mrn</param>
		''' <param name="messageNumber">message (subfile) number, as used for "Ticket" in VAT engine</param>
		Public Sub LogReturn( _
		 ByVal psi As String, _
		 ByVal returnNumber As Integer, _
		 ByVal returnFlow As String, _
		 ByVal returnType As String, _
		 ByVal returnCategory As String, _
		 ByVal returnPeriod As String, _
		 ByVal documentId As String, _
		 ByVal messageNumber As Integer)
			' ReturnNumber later keys the ReturnHeaders update, and Commit may rewrite
			' MessageNumber. All rows share the constructor's timestamp.
			Dim row As DataRow = _dataSet.Tables(0).NewRow
			row(FieldMap.Timestamp) = _timestamp
			row(FieldMap.PSI) = psi
			row(FieldMap.ReturnNumber) = returnNumber
			row(FieldMap.ReturnFlow) = returnFlow
			row(FieldMap.ReturnType) = returnType
			row(FieldMap.ReturnPeriod) = returnPeriod
			row(FieldMap.DocumentID) = documentId
			row(FieldMap.MessageNumber) = messageNumber
			_dataSet.Tables(0).Rows.Add(row)
		End Sub

		''' <summary>
		''' Default view over the pending rows, for binding or display.
		''' </summary>
		Public ReadOnly Property DataView() As DataView
			Get
				Return _dataSet.Tables(0).DefaultView
			End Get
		End Property

		''' <summary>
		''' Writes one EdiLog row immediately on the shared connection, independent of the rows held
		''' for Commit. It returns True on success and False after a non-critical error has been
		''' reported. A critical error is rethrown wrapped in an AppException.
		''' </summary>
		Public Function LogSession(ByVal mnemonic As String, ByVal isCorrect As Boolean, ByVal fileName As String, ByVal info As String) As Boolean
			Dim cmd As PritalorCommand = Nothing
			Try
				cmd = New PritalorCommand()
				cmd.Connection = OverallContext.Connection
				' Nothing becomes an empty string, and longer text is cut to fit the 150-character
				' parameter. For example, a 200-character info keeps its first 150 characters.
				If info Is Nothing Then
					info = String.Empty
				ElseIf info.Length > 150 Then
					info = info.Substring(0, 150)
				End If
				If fileName Is Nothing Then
					fileName = String.Empty
				ElseIf fileName.Length > 150 Then
					fileName = fileName.Substring(0, 150)
				End If
				cmd.AddParameter("Timestamp", GetType(Date))
				cmd.AddParameter("Mnemonic", GetType(String), 32)
				cmd.AddParameter("IsCorrect", GetType(Boolean))
				cmd.AddParameter("Filename", GetType(String), 150)
				cmd.AddParameter("Info", GetType(String), 150)
				cmd.CommandType = CommandType.Text
				cmd.CommandText = _
					"INSERT INTO EdiLog ([Timestamp], Mnemonic, IsCorrect, Filename, Info) VALUES (?, ?, ?, ?, ?)"
				' The parameters are set by name, but the text uses positional ? markers, so the
				' AddParameter order above must match the column order of the INSERT.
				cmd("Timestamp") = _timestamp
				cmd("Mnemonic") = mnemonic
				cmd("IsCorrect") = isCorrect
				cmd("Filename") = fileName
				cmd("Info") = info
				cmd.ExecuteNonQuery()
				Return True
			Catch x As Exception
				EH.Handler.Report(x, mnemonic, isCorrect, fileName, info)
				If EH.Handler.IsCritical(x) Then Throw New EH.AppException(x, mnemonic, isCorrect, fileName, info)
				Return False
			Finally
				If cmd IsNot Nothing Then
					cmd.Dispose()
					cmd = Nothing
				End If
			End Try
		End Function

		''' <summary>
		''' Maps a PSI to its ticket text. When it is set, Commit uses it to build message numbers
		''' and to decide IsSent.
		''' </summary>
		Private _FileList As Dictionary(Of String, String)

		Public Property FileList() As Dictionary(Of String, String)
			Get
				Return _FileList
			End Get
			Set(ByVal Value As Dictionary(Of String, String))
				_FileList = Value
			End Set
		End Property

		''' <summary>
		''' Returns -1 when there is no map, 0 when the entry does not parse as an integer, and
		''' otherwise the parsed ticket. Commit treats 0 as no ticket.
		''' </summary>
		Private Function GetTicket(ByVal psi As String) As Integer
			If _FileList Is Nothing Then Return -1
			Dim ticket As Integer
			If Not Integer.TryParse(_FileList(psi), ticket) Then Return 0
			Return ticket
		End Function

#End Region 'Log

#Region " Commit "

		''' <summary>
		''' Commit the logger
		''' </summary>
		Public Function Commit(ByVal doCommit As Boolean, ByVal media As Types.OutputBitmap) As Boolean
			' Runs one ReturnHeaders update per pending row on the database of that row's PSI.
			' Only when doCommit is True does it then save the rows to SentMessages through the
			' adapter. It returns True at once when nothing is pending, and False when a PSI
			' database cannot be opened or a non-critical error occurs.
			Dim conn As PritalorDataConnection = Nothing
			Dim cmd As New PritalorCommand()
			Try
				If Not _dataSet.HasChanges() Then Return True
				cmd.CommandType = CommandType.Text
				' Both statements release the lock. With doCommit True the header is also marked
				' as sent, with document, user, medium and date.
				If doCommit Then
					cmd.CommandText = "UPDATE ReturnHeaders SET IsLocked=0, IsSent=?, DocumentID=?, SendUser=?, SendMedium=?, SendDate=? WHERE ReturnNumber=?"
				Else
					cmd.CommandText = "UPDATE ReturnHeaders SET IsLocked=0 WHERE ReturnNumber=?"
				End If
				' Parameters are added in the order of the ? markers, with ReturnNumber last to
				' match the WHERE clause.
				If doCommit Then
					cmd.AddParameter("IsSent", GetType(Boolean))
					cmd.AddParameter("DocumentID", GetType(String), 35)
					cmd.AddParameter("SendUser", GetType(String), 8)
					cmd.AddParameter("SendMedium", GetType(String), 1)
					cmd.AddParameter("SendDate", GetType(Date))
				End If
				cmd.AddParameter("ReturnNumber", GetType(Integer))

				Dim psi As String
				Dim currentPsi As String = String.Empty
				' A PSI database is reopened only when the PSI differs from the previous row's, so
				' consecutive rows of one PSI share a connection. A failed open ends the commit
				' with False, after the headers of earlier rows have already been updated.
				For Each row As DataRow In _dataSet.Tables(0).Rows
					psi = Rows.Utility.GetString(row, Logger.FieldMap.PSI)
					If psi <> currentPsi Then
						Utility.ClosePsiDatabase(conn)
						conn = Utility.OpenPsiDatabase(psi)
						If conn Is Nothing Then Return False
						currentPsi = psi
						cmd.Connection = conn
					End If
					If doCommit Then
						cmd("IsSent") = True
						' With a file list, ticket 0 marks the return unsent and negates its
						' message number, so 3 becomes -3. Ticket 7 with message 3 gives 7 * 100 +
						' 3 = 703.
						If Not _FileList Is Nothing Then
							Dim ticket As Integer = GetTicket(psi)
							If ticket = 0 Then
								cmd("IsSent") = False
								row("MessageNumber") = -CInt(row("MessageNumber"))
							Else
								row("MessageNumber") = ticket * 100 + CInt(row("MessageNumber"))
							End If
						End If
						cmd("DocumentID") = Rows.Utility.GetString(row, Logger.FieldMap.DocumentID)
						cmd("SendUser") = OverallContext.User.Id
						' The medium is stored as the first letter of the enum value's name.
						cmd("SendMedium") = media.ToString.Substring(0, 1)
						cmd("SendDate") = _timestamp
					End If
					cmd("ReturnNumber") = Rows.Utility.GetInteger(row, Logger.FieldMap.ReturnNumber)
					cmd.ExecuteNonQuery()
				Next
				' SentMessages rows are saved only on a real commit. An unlock-only call leaves
				' them pending in the data set.
				If doCommit Then
					_adapter.Update(_dataSet)
				End If
				Return True
			Catch x As Exception
				EH.Handler.Report(x, doCommit)
				If EH.Handler.IsCritical(x) Then Throw New EH.AppException(x, doCommit)
				Return False
			Finally
				If cmd IsNot Nothing Then
					cmd.Dispose()
					cmd = Nothing
				End If
				' The PSI connection is closed whether the loop finished, returned early or
				' failed.
				Utility.ClosePsiDatabase(conn)
				conn = Nothing
			End Try
		End Function

#End Region 'Commit
	End Class
End Namespace
