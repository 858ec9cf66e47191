' Writes tabular data into a Jet database file. The file is either a new Access .mdb built through
' an ADOX catalog or an Excel .xls workbook opened over an ADO connection. Callers define a table
' with AddTable and AddField, which build an ADOX Table in memory; that table is appended to the
' catalog only when the next AddTable or OpenTable runs. OpenTable then opens an ADO recordset on
' the table, and each row is written by StartRecord, any number of WriteValue calls, and
' EndRecord. Column types and sizes come from a fixed field-name map built at construction, and
' handled errors are reported and rethrown only when EH.Handler judges them critical.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Runtime.InteropServices
Imports ADODB
Imports ADOX
Imports System.Globalization

Namespace Database

	''' <summary>
	''' I/O object that saves data to a database file.
	''' </summary>

	Public Class DatabaseSaver
		Inherits System.Object
		Implements ISaver


		''' <summary>
		''' Constructs the database containing spreadsheet
		''' for a file with a particular table name.
		''' Caller must call Close.
		''' </summary>
		Public Sub New(ByVal fileName As String, ByVal theType As FileSystem.FileType)
			' The file name's extension is replaced to match the type, so "report.txt" with Excel
			' becomes "report.xls"; only Excel adds the Extended Properties clause that makes Jet
			' treat the file as a workbook.
			Try
				' The field map must exist before any AddField call reads it.
				Me.SetTypeInfo()
				Me._fileType = theType
				Dim extendedProperties As String = String.Empty
				Dim connectionString As String
				Dim dataFile As String = String.Empty
				Select Case theType
					Case FileSystem.FileType.Excel
						dataFile = Path.ChangeExtension(fileName, ".xls")
						extendedProperties = ";Extended Properties=Excel 8.0;"
					Case FileSystem.FileType.Access
						dataFile = Path.ChangeExtension(fileName, ".mdb")
				End Select

				Me._catalog = New Catalog
				connectionString = String.Format(CultureInfo.InvariantCulture, _
				"Provider=Microsoft.Jet.OLEDB.4.0;Mode=ReadWrite;Data Source={0}{1}", _
					dataFile, extendedProperties)
				If theType = FileSystem.FileType.Access Then
					' For Access, Catalog.Create makes the new .mdb file and returns the open
					' connection it used, which is kept for the recordset work later.
					Dim oConnection As Object = _
						CType(Me._catalog, _Catalog).Create(connectionString)

					Me._connection = CType(oConnection, Connection)
				Else
					' For Excel the workbook is opened through a plain ADO connection, which is
					' then handed to the catalog so tables can be appended to it.
					Me._connection = New Connection

					CType(Me._connection, _Connection).ConnectionString = connectionString
					CType(Me._connection, _Connection).Open()
					CType(Me._catalog, _Catalog).ActiveConnection = Me._connection
				End If

			Catch e As Exception
				' Only critical errors leave the constructor; others are reported and the object
				' is still returned, possibly without an open connection.
				EH.Handler.Report(e, fileName, theType)
				If EH.Handler.IsCritical(e) Then
					Throw New EH.AppException(e, fileName, theType)

				End If

			End Try
		End Sub

		''' <summary>
		''' Plain tables carry no auto-number key column.
		''' </summary>
		Public Sub AddTable(ByVal tableName As String) Implements ISaver.AddTable
			AddTable(tableName, False)
		End Sub

		''' <summary>
		''' Ensures that the whole table has been written
		''' to the database, and that the table is committed.
		''' </summary>
		Private Sub CommitTable()
			Try

				If (Me._currentTable IsNot Nothing) Then

					' Appending the pending Table to the catalog's Tables collection is what
					' creates it in the file, with all columns added so far; clearing the field
					' afterwards makes a second call do nothing.
					CType(Me._catalog, _Catalog).Tables.Append(Me._currentTable)
					Me._currentTable = Nothing
				End If
			Catch e As Exception
				EH.Handler.Report(e)
				If EH.Handler.IsCritical(e) Then
					Throw New EH.AppException(e)

				End If
			End Try
		End Sub

		''' <summary>
		''' Create a new table with the specified name
		''' and write the headers for it. Must call
		''' openTable before calling writeRow.
		''' </summary>
		Public Sub AddTable(ByVal tableName As String, ByVal autoNumber As Boolean)
			Try
				' Any table still being defined is created first, so the column definitions from
				' the previous AddTable reach the file before a new one starts.
				CommitTable()
				Dim newTable As Table = New Table
				' ParentCatalog is set before any column is added so provider-specific column
				' properties such as AutoIncrement can be reached below.
				CType(newTable, _Table).ParentCatalog = Me._catalog
				CType(newTable, _Table).Name = tableName

				' The auto-number key is only built for Access; for Excel the flag has no effect.
				If Me._fileType = FileSystem.FileType.Access Then


					If autoNumber Then
						' Sequence is an integer column that Jet fills itself and that also serves
						' as the primary key, through an index of the same name over that single
						' column.
						Dim sequenceColumn As Column = New Column
						CType(sequenceColumn, _Column).Name = "Sequence"
						CType(sequenceColumn, _Column).Type = ADOX.DataTypeEnum.adInteger
						CType(newTable, _Table).Columns.Append(sequenceColumn, ADOX.DataTypeEnum.adVarWChar, 0)

						' The property is reached through the table's Columns collection after the
						' append, where the column is bound to the catalog.
						CType(CType(newTable, _Table).Columns("Sequence"), _Column).Properties("AutoIncrement").Value = True

						Dim keyIndex As Index = New Index
						CType(keyIndex, _Index).Name = "Sequence"
						CType(keyIndex, _Index).Columns.Append("Sequence", ADOX.DataTypeEnum.adVarWChar, 0)
						CType(keyIndex, _Index).PrimaryKey = True
						CType(newTable, _Table).Indexes.Append(keyIndex, System.Reflection.Missing.Value)

					End If

				End If
				' The table stays pending here; it is created in the file by the next CommitTable.
				Me._currentTable = newTable
			Catch e As Exception
				EH.Handler.Report(e, tableName, autoNumber)
				If EH.Handler.IsCritical(e) Then
					Throw New EH.AppException(e, tableName, autoNumber)
				End If
			End Try
		End Sub

		''' <summary>
		''' Determine if a data type has a null value as valid.
		''' </summary>
		''' <param name="dataType">The data type to check.</param>
		''' <returns>True for currency, integer, date and text types.
		''' False for all other types.</returns>
		Private Shared Function Nullable(ByVal dataType As ADOX.DataTypeEnum) As Boolean
			Select Case dataType
				Case ADOX.DataTypeEnum.adCurrency, ADOX.DataTypeEnum.adInteger, ADOX.DataTypeEnum.adDate, ADOX.DataTypeEnum.adVarWChar, ADOX.DataTypeEnum.adLongVarWChar
					Return True
				Case Else
					Return False
			End Select
		End Function

		''' <summary>
		''' Append a field to the in-progress table
		''' </summary>
		Public Sub AddField(ByVal tableName As String, ByVal fieldName As String, ByVal size As Integer) Implements ISaver.AddField
			AddField(tableName, fieldName, Nothing, size)
		End Sub

		''' <summary>
		''' Append a field to the in-progress table.
		''' </summary>
		Public Sub AddField(ByVal tableName As String, ByVal fieldName As String, ByVal caption As String, ByVal size As Integer)
			Dim dataType As ADOX.DataTypeEnum
			Dim precision As Integer
			Try
				' Field names not in the map return Nothing and get a text column sized from the
				' caller's size.
				Dim info As TypeInfo = Me.DataTypeInfo(fieldName)
				If (info Is Nothing) Then
					' A negative size on an unknown field asks for a memo (adLongVarWChar) column;
					' zero defaults to 14 characters, so a size of 0 for "Notes" yields a
					' 14-character adVarWChar column.
					If size < 0 Then
						dataType = ADOX.DataTypeEnum.adLongVarWChar
					Else
						If size = 0 Then
							size = 14
						End If
						dataType = ADOX.DataTypeEnum.adVarWChar
					End If
				Else
					' For a mapped field a negative size overrides the map with its absolute
					' value, and any other size is replaced by the map's: "CN8Code" gets 16 for
					' size 5 but 20 for size -20.
					If size < 0 Then
						size = -size
					Else
						size = info.Size
					End If
					dataType = info.DataType
					' Mapped adNumeric fields become currency columns and adDecimal fields become
					' adNumeric with precision 18; "InvoiceTotal" (adNumeric, 19) ends as
					' adCurrency with DefinedSize 19, while "NetMass" (adDecimal, 19) ends as
					' adNumeric with precision 18 and scale 4.
					Select Case dataType
						Case ADOX.DataTypeEnum.adNumeric
							dataType = ADOX.DataTypeEnum.adCurrency
						Case ADOX.DataTypeEnum.adDecimal
							dataType = ADOX.DataTypeEnum.adNumeric
							precision = 18
					End Select
				End If
				Dim newColumn As Column = New Column
				With CType(newColumn, _Column)
					.Name = fieldName
					.Type = dataType
					' After the branches above, only an unknown memo field arrives here with a
					' size not above zero, and it keeps the provider's default size.
					If size > 0 Then
						.DefinedSize = size
					End If
					If Nullable(dataType) Then
						.Attributes = ColumnAttributesEnum.adColNullable
					End If
					' Precision is only set on the adDecimal path; a scale of 4 within precision
					' 18 leaves 14 digits before the decimal point.
					If (precision > 0) Then
						.Precision = precision
						.Attributes = ColumnAttributesEnum.adColNullable
						' hopefully 4 digits decimal precision is enough
						.NumericScale = CType(4, Byte)
					End If
				End With

				' The column goes into the pending table, not the file; AddTable must have been
				' called first so _currentTable is set.
				CType(Me._currentTable, _Table).Columns.Append(newColumn, ADOX.DataTypeEnum.adVarWChar, 0)
				newColumn = Nothing
			Catch e As Exception
				EH.Handler.Report(e, tableName, fieldName, size)
				If EH.Handler.IsCritical(e) Then
					Throw New EH.AppException(e, tableName, fieldName, size)

				End If
			End Try
		End Sub


		''' <summary>
		''' Open the passed table for writes
		''' </summary>
		Public Sub OpenTable(ByVal tableName As String) Implements ISaver.OpenTable
			Try
				' Commits any pending definition so the table exists before a recordset is opened
				' on it.
				CommitTable()
				' Asking again for the table already open keeps the current recordset, and any row
				' in progress on it, untouched.
				If (Not (Me._recordset) Is Nothing) AndAlso (CType(Me._recordset, _Recordset).Source.Equals(tableName)) Then
					Return
				End If
				' A recordset on a different table is closed first, which cancels an unfinished
				' row there.
				Me.CloseTable()
				Me._recordset = New Recordset
				CType(Me._recordset, _Recordset).ActiveConnection = Me._connection
				' A keyset cursor with optimistic locking lets AddNew and Update write rows; the
				' Unspecified arguments to Open below defer to these property values.
				CType(Me._recordset, _Recordset).CursorType = CursorTypeEnum.adOpenKeyset
				CType(Me._recordset, _Recordset).LockType = LockTypeEnum.adLockOptimistic
				CType(Me._recordset, _Recordset).Open(tableName, System.Reflection.Missing.Value, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, 512)
			Catch e As Exception
				EH.Handler.Report(e, tableName)
				If EH.Handler.IsCritical(e) Then
					Throw New EH.AppException(e, tableName)

				End If
			End Try
		End Sub

		''' <summary>
		''' Write the value into the currnt row. Must call
		''' startRow and endRow. Can write multiple fields.
		''' </summary>
		''' <param name="fieldName">The name of the field.</param>
		''' <param name="value">The value to write in a field.</param>
		Public Sub WriteValue(ByVal fieldName As String, ByVal value As Object) Implements ISaver.WriteValue
			Try
				' Nothing and DBNull are skipped, so the field keeps what AddNew gave it instead
				' of being assigned a null explicitly.
				If (Not (value) Is Nothing) AndAlso (Not (value) Is DBNull.Value) Then
					' The write goes to the row begun by StartRecord and reaches the file only
					' when EndRecord calls Update.
					CType(Me._recordset, _Recordset).Fields(fieldName).Value = value
				End If
			Catch e As Exception
				EH.Handler.Report(e, fieldName, value)
				If EH.Handler.IsCritical(e) Then
					Throw New EH.AppException(e, fieldName, value)

				End If
			End Try
		End Sub

		Public Sub CloseTable()
			Try
				If (Not (Me._recordset) Is Nothing) Then
					' A row begun with AddNew but not yet updated is discarded rather than saved
					' when the table closes.
					If (Not CType(Me._recordset, _Recordset).BOF) AndAlso (Not CType(Me._recordset, _Recordset).EOF) AndAlso (CType(Me._recordset, _Recordset).EditMode <> EditModeEnum.adEditNone) Then
						CType(Me._recordset, _Recordset).CancelUpdate()

					End If
					CType(Me._recordset, _Recordset).Close()
					Me._recordset = Nothing
				End If
			Catch e As Exception
				EH.Handler.Report(e)
				If EH.Handler.IsCritical(e) Then
					Throw New EH.AppException(e)

				End If
			End Try
		End Sub

		Public Sub Close() Implements ISaver.Close
			Try
				CloseTable()
				' Only the recordset and connection are released here; a table still pending from
				' AddTable is not appended by Close.
				If (Not (Me._connection) Is Nothing) Then
					CType(Me._connection, _Connection).Close()
					Me._connection = Nothing

				End If
				Me._catalog = Nothing
			Catch e As Exception
				EH.Handler.Report(e)
				If EH.Handler.IsCritical(e) Then
					Throw New EH.AppException(e)
				End If
			End Try
		End Sub

		''' <summary>
		''' Start a new row in the file.
		''' </summary>
		Public Sub StartRecord() Implements ISaver.StartRecord
			' Requires an open recordset from OpenTable; AddNew starts a blank row that WriteValue
			' calls fill.
			CType(Me._recordset, _Recordset).AddNew(System.Reflection.Missing.Value, System.Reflection.Missing.Value)
		End Sub

		''' <summary>
		''' End the new row.
		''' </summary>
		Public Sub EndRecord() Implements ISaver.EndRecord
			' Update saves the row built since StartRecord into the file.
			CType(Me._recordset, _Recordset).Update(System.Reflection.Missing.Value, System.Reflection.Missing.Value)
		End Sub

		''' <summary>
		''' Retrieve information for a given database field.
		''' </summary>
		Private ReadOnly Property DataTypeInfo(ByVal fieldName As String) As TypeInfo
			Get
				' A Hashtable returns Nothing for an absent key and matches keys case-sensitively,
				' so "cn8code" falls back to AddField's unmapped branch.
				Return CType(Me._typeInfo(fieldName), TypeInfo)
			End Get
		End Property

		Private Sub SetTypeInfo()
			' Sizes feed AddField's DefinedSize: text entries give character lengths, while
			' integer, date and boolean entries use 4, 8 and 2; adding a name twice would make
			' Hashtable.Add throw.
			Me._typeInfo = New Hashtable
			Me._typeInfo.Add("AdditionalCode", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 1))
			Me._typeInfo.Add("AggregatedLineCount", New TypeInfo(ADOX.DataTypeEnum.adInteger, 4))
			Me._typeInfo.Add("AggregatedLineNumber", New TypeInfo(ADOX.DataTypeEnum.adInteger, 4))
			Me._typeInfo.Add("ApprovedStatus", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 1))
			Me._typeInfo.Add("CN8Code", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 16))
			Me._typeInfo.Add("ChangeDate", New TypeInfo(ADOX.DataTypeEnum.adDate, 8))
			Me._typeInfo.Add("ChangeUser", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 16))
			Me._typeInfo.Add("CurrencyCodeForeign", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 3))
			Me._typeInfo.Add("DeclarantReference", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 14))
			Me._typeInfo.Add("DeliveryFreeText", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 70))
			Me._typeInfo.Add("DeliveryTerms", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 6))
			Me._typeInfo.Add("DocumentID", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 35))
			Me._typeInfo.Add("Formula", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 25))
			Me._typeInfo.Add("GoodsDescription", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 140))
			Me._typeInfo.Add("InvoiceTotal", New TypeInfo(ADOX.DataTypeEnum.adNumeric, 19))
			Me._typeInfo.Add("InvoiceValue", New TypeInfo(ADOX.DataTypeEnum.adNumeric, 19))
			Me._typeInfo.Add("InvoiceValueForeign", New TypeInfo(ADOX.DataTypeEnum.adNumeric, 19))
			Me._typeInfo.Add("IsApproved", New TypeInfo(ADOX.DataTypeEnum.adBoolean, 2))
			Me._typeInfo.Add("IsArchived", New TypeInfo(ADOX.DataTypeEnum.adBoolean, 2))
			Me._typeInfo.Add("IsCorrect", New TypeInfo(ADOX.DataTypeEnum.adBoolean, 2))
			Me._typeInfo.Add("IsFirstReturn", New TypeInfo(ADOX.DataTypeEnum.adBoolean, 2))
			Me._typeInfo.Add("IsLastReturn", New TypeInfo(ADOX.DataTypeEnum.adBoolean, 2))
			Me._typeInfo.Add("IsLocked", New TypeInfo(ADOX.DataTypeEnum.adBoolean, 2))
			Me._typeInfo.Add("IsSent", New TypeInfo(ADOX.DataTypeEnum.adBoolean, 2))
			Me._typeInfo.Add("IsValid", New TypeInfo(ADOX.DataTypeEnum.adBoolean, 2))
			Me._typeInfo.Add("NeedsValidation", New TypeInfo(ADOX.DataTypeEnum.adBoolean, 2))
			Me._typeInfo.Add("LastItemNumber", New TypeInfo(ADOX.DataTypeEnum.adInteger, 4))
			Me._typeInfo.Add("LineCount", New TypeInfo(ADOX.DataTypeEnum.adInteger, 4))
			Me._typeInfo.Add("LineNumber", New TypeInfo(ADOX.DataTypeEnum.adInteger, 4))
			Me._typeInfo.Add("LocationDescription", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 35))
			Me._typeInfo.Add("LocationId", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 2))
			Me._typeInfo.Add("NetMass", New TypeInfo(ADOX.DataTypeEnum.adDecimal, 19))
			Me._typeInfo.Add("NetMassTotal", New TypeInfo(ADOX.DataTypeEnum.adDecimal, 19))
			Me._typeInfo.Add("NumberOfConsignments", New TypeInfo(ADOX.DataTypeEnum.adInteger, 4))
			Me._typeInfo.Add("OriginCountry", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 3))
			Me._typeInfo.Add("PartnerCountry", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 4))
			Me._typeInfo.Add("PartnerVat", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 22))
			Me._typeInfo.Add("Port", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 4))
			Me._typeInfo.Add("Procedure", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 5))
			Me._typeInfo.Add("PsiGoodsCode", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 25))
			Me._typeInfo.Add("ReferenceReturn", New TypeInfo(ADOX.DataTypeEnum.adInteger, 4))
			Me._typeInfo.Add("Region", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 4))
			Me._typeInfo.Add("ReturnCategory", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 2))
			Me._typeInfo.Add("ReturnFlow", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 2))
			Me._typeInfo.Add("ReturnNumber", New TypeInfo(ADOX.DataTypeEnum.adInteger, 4))
			Me._typeInfo.Add("ReturnPeriod", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 12))
			Me._typeInfo.Add("ReturnType", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 2))
			Me._typeInfo.Add("SendDate", New TypeInfo(ADOX.DataTypeEnum.adDate, 8))
			Me._typeInfo.Add("SendMedium", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 2))
			Me._typeInfo.Add("SendUser", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 16))
			Me._typeInfo.Add("SequenceNumber", New TypeInfo(ADOX.DataTypeEnum.adInteger, 4))
			Me._typeInfo.Add("StatisticalTotal", New TypeInfo(ADOX.DataTypeEnum.adNumeric, 19))
			Me._typeInfo.Add("StatisticalValue", New TypeInfo(ADOX.DataTypeEnum.adNumeric, 19))
			Me._typeInfo.Add("StatisticalValueForeign", New TypeInfo(ADOX.DataTypeEnum.adNumeric, 19))
			Me._typeInfo.Add("SupplementaryUnits", New TypeInfo(ADOX.DataTypeEnum.adDecimal, 19))
			Me._typeInfo.Add("TransactionCodeA", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 2))
			Me._typeInfo.Add("TransactionCodeB", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 2))
			Me._typeInfo.Add("TransportMode", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 2))
			Me._typeInfo.Add("UnitQualifier", New TypeInfo(ADOX.DataTypeEnum.adVarWChar, 6))
			Me._typeInfo.Add("UnitsTotal", New TypeInfo(ADOX.DataTypeEnum.adDecimal, 19))
			Me._typeInfo.Add("ValuesInEuro", New TypeInfo(ADOX.DataTypeEnum.adBoolean, 2))
		End Sub

		''' <summary>
		''' Set between OpenTable and CloseTable, Nothing otherwise.
		''' </summary>
		Private _recordset As Recordset
		Private _connection As Connection
		''' <summary>
		''' Used only to append table definitions; in Excel mode it shares _connection.
		''' </summary>
		Private _catalog As Catalog
		Private _fileType As FileSystem.FileType
		''' <summary>
		''' Table built by AddTable and AddField that CommitTable has not yet appended.
		''' </summary>
		Private _currentTable As Table
		Private _typeInfo As Hashtable

		''' <summary>
		''' Immutable pair of column type and size for one mapped field name.
		''' </summary>
		Private Class TypeInfo
			Inherits System.Object

			Public Sub New(ByVal theType As ADOX.DataTypeEnum, ByVal theSize As Integer)
				MyBase.New
				Me._type = theType
				Me._size = theSize
			End Sub

			Public ReadOnly Property DataType() As ADOX.DataTypeEnum
				Get
					Return Me._type
				End Get
			End Property

			Public ReadOnly Property Size() As Integer
				Get
					Return Me._size
				End Get
			End Property

			Private _type As ADOX.DataTypeEnum
			Private _size As Integer
		End Class

	End Class
End Namespace
