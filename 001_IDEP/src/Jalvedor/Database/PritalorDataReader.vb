' Wraps an IDataReader handed in by the caller and forwards nearly every member to it. Several
' typed getters first ask IsDBNull and return a fixed default instead of failing on a database
' null, while the rest forward directly and keep the inner reader's behaviour. Closing or
' disposing releases the inner reader and drops the reference to it.
Namespace Jalvedor.Database
	Public Class PritalorDataReader
		Implements IDisposable, IDataReader, IEnumerable

#Region "Private fields"
		''' <summary>
		''' Owned by this wrapper once passed in: Close and Dispose dispose it and set the field to
		''' Nothing.
		''' </summary>
		Private _dataReader As IDataReader
#End Region


#Region "Constructor"
		Public Sub New(ByVal reader As IDataReader)
			' The reader is stored as given, without any check.
			_dataReader = reader
		End Sub
#End Region

#Region "Public properties"
#End Region

#Region "Public methods"

		''' <summary>
		''' Closes the inner reader, then disposes it; afterwards the field is Nothing, so the
		''' wrapper cannot be read again.
		''' </summary>
		Public Sub Close() Implements IDataReader.Close
			If Not (_dataReader Is Nothing) Then
				_dataReader.Close()
			End If
			Dispose()
		End Sub

		ReadOnly Property Depth() As Integer Implements IDataReader.Depth
			Get
				Return _dataReader.Depth
			End Get
		End Property

		Public Function GetSchemaTable() As DataTable Implements IDataReader.GetSchemaTable
			Return _dataReader.GetSchemaTable()
		End Function

		ReadOnly Property IsClosed() As Boolean Implements IDataReader.IsClosed
			Get
				Return _dataReader.IsClosed
			End Get
		End Property

		Public Function NextResult() As Boolean Implements IDataReader.NextResult
			Return _dataReader.NextResult()
		End Function

		Public Function Read() As Boolean Implements IDataReader.Read
			Return _dataReader.Read
		End Function

		ReadOnly Property RecordsAffected() As Integer Implements IDataReader.RecordsAffected
			Get
				Return _dataReader.RecordsAffected
			End Get
		End Property

		ReadOnly Property FieldCount() As Integer Implements IDataRecord.FieldCount
			Get
				Return _dataReader.FieldCount
			End Get
		End Property

		''' <summary>
		''' A database null reads as False, so a null and a stored False look alike; call IsDBNull
		''' first when that difference matters.
		''' </summary>
		Public Function GetBoolean(ByVal i As Integer) As Boolean Implements IDataRecord.GetBoolean
			Dim result As Boolean

			If IsDBNull(i) Then
				result = False
			Else
				result = _dataReader.GetBoolean(i)
			End If

			Return result
		End Function

		''' <summary>
		''' GetByte, GetFloat, GetGuid and GetInt64 forward without a null check, so a null field
		''' behaves as the inner reader decides.
		''' </summary>
		Public Function GetByte(ByVal i As Integer) As Byte Implements IDataRecord.GetByte
			Return _dataReader.GetByte(i)
		End Function

		Public Function GetBytes(ByVal i As Integer, ByVal fieldOffset As Long, ByVal buffer As Byte(), ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetBytes
			Return _dataReader.GetBytes(i, fieldOffset, buffer, bufferoffset, length)
		End Function

		''' <summary>
		''' A null field returns the conversion of String.Empty to Char rather than calling the
		''' inner reader.
		''' </summary>
		Public Function GetChar(ByVal i As Integer) As Char Implements IDataRecord.GetChar
			Dim result As Char

			If IsDBNull(i) Then
				result = CChar(String.Empty)
			Else
				result = _dataReader.GetChar(i)
			End If

			Return result
		End Function

		Public Function GetChars(ByVal i As Integer, ByVal fieldoffset As Long, ByVal buffer As Char(), ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetChars
			Return _dataReader.GetChars(i, fieldoffset, buffer, bufferoffset, length)
		End Function

		Public Function GetData(ByVal i As Integer) As IDataReader Implements IDataRecord.GetData
			Return _dataReader.GetData(i)
		End Function

		Public Function GetDataTypeName(ByVal i As Integer) As String Implements IDataRecord.GetDataTypeName
			Return _dataReader.GetDataTypeName(i)
		End Function

		''' <summary>
		''' A null date reads as DateTime.MinValue, which callers can compare against to spot a
		''' missing date.
		''' </summary>
		Public Function GetDateTime(ByVal i As Integer) As DateTime Implements IDataRecord.GetDateTime
			Dim result As DateTime

			If IsDBNull(i) Then
				result = DateTime.MinValue
			Else
				result = _dataReader.GetDateTime(i)
			End If

			Return result
		End Function

		''' <summary>
		''' A null field reads as 0 here and in GetDouble, GetInt16 and GetInt32.
		''' </summary>
		Public Function GetDecimal(ByVal i As Integer) As Decimal Implements IDataRecord.GetDecimal
			Dim result As Decimal

			If IsDBNull(i) Then
				result = 0
			Else
				result = _dataReader.GetDecimal(i)
			End If

			Return result
		End Function

		Public Function GetDouble(ByVal i As Integer) As Double Implements IDataRecord.GetDouble
			Dim result As Double

			If IsDBNull(i) Then
				result = 0
			Else
				result = _dataReader.GetDouble(i)
			End If

			Return result
		End Function

		Public Function GetFieldType(ByVal i As Integer) As Type Implements IDataRecord.GetFieldType
			Return _dataReader.GetFieldType(i)
		End Function

		Public Function GetFloat(ByVal i As Integer) As Single Implements IDataRecord.GetFloat
			Return _dataReader.GetFloat(i)
		End Function

		Public Function GetGuid(ByVal i As Integer) As Guid Implements IDataRecord.GetGuid
			Return _dataReader.GetGuid(i)
		End Function

		Public Function GetInt16(ByVal i As Integer) As Int16 Implements IDataRecord.GetInt16
			Dim result As Int16

			If IsDBNull(i) Then
				result = 0
			Else
				result = _dataReader.GetInt16(i)
			End If

			Return result
		End Function

		Public Function GetInt32(ByVal i As Integer) As Int32 Implements IDataRecord.GetInt32
			Dim result As Int32

			If IsDBNull(i) Then
				result = 0
			Else
				result = _dataReader.GetInt32(i)
			End If

			Return result
		End Function

		Public Function GetInt64(ByVal i As Integer) As Int64 Implements IDataRecord.GetInt64
			Return _dataReader.GetInt64(i)
		End Function

		Public Function GetName(ByVal i As Integer) As String Implements IDataRecord.GetName
			Return _dataReader.GetName(i)
		End Function

		Public Function GetOrdinal(ByVal name As String) As Integer Implements IDataRecord.GetOrdinal
			Return _dataReader.GetOrdinal(name)
		End Function

		''' <summary>
		''' A null field reads as String.Empty; GetNullableString below returns Nothing for it
		''' instead.
		''' </summary>
		Public Function GetString(ByVal i As Integer) As String Implements IDataRecord.GetString
			Dim result As String

			If IsDBNull(i) Then
				result = String.Empty
			Else
				result = _dataReader.GetString(i)
			End If

			Return result
		End Function

		''' <summary>
		''' Not part of IDataRecord: both a database null and an empty string give Nothing, so A
		''' stays A while an empty value becomes Nothing.
		''' </summary>
		Public Function GetNullableString(ByVal i As Integer) As String
			Dim result As String

			If IsDBNull(i) Then
				result = Nothing
			Else
				Dim value As String = _dataReader.GetString(i)
				result = If(String.IsNullOrEmpty(value), Nothing, value)
			End If

			Return result
		End Function

		Public Function GetValue(ByVal i As Integer) As Object Implements IDataRecord.GetValue
			Return _dataReader.GetValue(i)
		End Function

		Public Function GetValues(ByVal values As Object()) As Integer Implements IDataRecord.GetValues
			Return _dataReader.GetValues(values)
		End Function

		''' <summary>
		''' The null-checking getters above call this method, which asks the inner reader.
		''' </summary>
		Public Function IsDBNull(ByVal i As Integer) As Boolean Implements IDataRecord.IsDBNull
			Return _dataReader.IsDBNull(i)
		End Function

		Default ReadOnly Property Item(ByVal i As Integer) As Object Implements IDataRecord.Item
			Get
				Return _dataReader.Item(i)
			End Get
		End Property

		Default ReadOnly Property Item(ByVal name As String) As Object Implements IDataRecord.Item
			Get
				Return _dataReader.Item(name)
			End Get
		End Property

		''' <summary>
		''' The inner reader is disposed only when disposing is True, but the reference is cleared
		''' in both cases.
		''' </summary>
		Protected Overridable Sub Dispose(ByVal disposing As Boolean)
			If disposing Then
				If Not (_dataReader Is Nothing) Then
					_dataReader.Dispose()
				End If
			End If
			_dataReader = Nothing
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			' Do not change this code.  Put cleanup code in Dispose(Boolean disposing) above.
			Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub

		Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
			Throw New NotImplementedException("PritalorDataReader.GetEnumerator")
		End Function

#End Region

#Region "Protected/internal properties"
#End Region

#Region "Protected/internal methods"
#End Region

#Region "Private properties"
#End Region

#Region "Private methods"
#End Region

	End Class
End Namespace
