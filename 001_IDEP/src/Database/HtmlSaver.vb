Option Explicit On
Option Strict On

Imports System.IO
Imports System.Text
Imports System.Xml

Namespace Database

	''' <summary>
	''' This class is an HTML file formatter for the Exchange module.
	''' </summary>

	Public Class HtmlSaver
		Implements ISaver
		Implements IDisposable

		''' <summary>
		''' Create an instance for the specified filename
		''' </summary>
		Public Sub New(ByVal fileName As String)
			' The extension is forced to .htm and an existing file is overwritten. Other readers
			' may still open it. The text uses the system's default code page. The html, body and
			' table elements are left open for Close.
			MyBase.New
			Try
				Dim f As FileStream = New FileStream(Path.ChangeExtension(fileName, ".htm"), FileMode.Create, FileAccess.Write, FileShare.Read)
				Me._writer = New XmlTextWriter(f, System.Text.Encoding.Default)
				Me._writer.Formatting = Formatting.Indented
				Me._writer.WriteStartElement("html")
				Me._writer.WriteStartElement("head")
				Me._writer.WriteStartElement("title")
				Me._writer.WriteString(Path.GetFileNameWithoutExtension(fileName))
				Me._writer.WriteEndElement()
				Me._writer.WriteEndElement()
				Me._writer.WriteStartElement("body")
				Me._writer.WriteStartElement("table")
				Me._writer.WriteAttributeString("border", "1")
				Me._writer.WriteStartElement("caption")
				Me._writer.WriteString(Path.GetFileNameWithoutExtension(fileName))
				Me._writer.WriteEndElement()
				' The first record written becomes the header row.
				Me._header = True
			Catch e As Exception
				EH.Handler.Report(e, fileName)
				If EH.Handler.IsCritical(e) Then
					Throw New EH.AppException(e, fileName)

				End If
			End Try
		End Sub

		''' <summary>
		''' Opens specified table. 
		''' </summary>
		Public Sub OpenTable(ByVal tableName As String) Implements ISaver.OpenTable
		End Sub

		''' <summary>
		''' Close the stream for write.
		''' </summary>
		Public Sub Close() Implements ISaver.Close
			' Closes table, body and html, in that order.
			If (Not (Me._writer) Is Nothing) Then
				Me._writer.WriteEndElement()
				Me._writer.WriteEndElement()
				Me._writer.WriteEndElement()
				Me._writer.Close()
				Me._writer = Nothing
			End If
		End Sub

		''' <summary>
		''' Write the value into the currnt row.
		''' </summary>
		Public Sub WriteValue(ByVal fieldName As String, ByVal value As Object) Implements ISaver.WriteValue
			' Decimals are rounded to at most two places, so 1234.567 is written as 1234.57 in
			' local digits. Zero is always written as "0".
			If TypeOf (value) Is Decimal Then
				Dim v As Decimal = CDec(value)
				If v = 0 Then
					value = "0"
				Else
					value = v.ToString("#0.##", Culture.Settings.LocalCulture)
				End If
			ElseIf TypeOf (value) Is Double Then
				Dim v As Double = CDbl(value)
				If v = 0 Then
					value = "0"
				Else
					' Doubles are rounded to at most six decimal places, so 0.1234567 is written
					' as 0.123457.
					value = v.ToString("#0.#####0", Culture.Settings.LocalCulture)
				End If
			End If

			' Header cells use th and data cells use td.
			If Me._header Then
				Me._writer.WriteStartElement("th")
			Else
				Me._writer.WriteStartElement("td")
			End If
			' Nothing produces an empty cell.
			If value Is Nothing Then
				Me._writer.WriteString(Nothing)
			Else
				Me._writer.WriteString(Convert.ToString(value, Culture.Settings.LocalCulture))
			End If
			Me._writer.WriteEndElement()
		End Sub

		''' <summary>
		''' Mark a new row start.
		''' </summary>
		Public Sub StartRecord() Implements ISaver.StartRecord
			Me._writer.WriteStartElement("tr")
		End Sub

		''' <summary>
		''' Mark the row end.
		''' </summary>
		Public Sub EndRecord() Implements ISaver.EndRecord
			' The header flag is cleared at the first EndRecord, so every later row uses td cells.
			Me._header = False
			Me._writer.WriteEndElement()
		End Sub

		''' <summary>
		''' This method does nothing. Fields are added after 
		''' the first row is written to inhance display.
		''' </summary>
		Public Sub AddField(ByVal tableName As String, ByVal fieldname As String, ByVal size As Integer) Implements ISaver.AddField

		End Sub

		Public Sub AddTable(ByVal tableName As String) Implements ISaver.AddTable
		End Sub

		''' <summary>
		''' Disposing closes the document by way of Close.
		''' </summary>
		Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
			If disposing Then
				Me.Close()
			End If
		End Sub

		''' <summary>
		''' Releases the resources used by this instance.
		''' </summary>
		Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
			Me.Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub

		Private _writer As XmlTextWriter
		Private _header As Boolean

	End Class
End Namespace
