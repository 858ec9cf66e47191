' An exception that carries an array of extra values next to its message and inner exception.
' GetObjectData writes that array under the "Parameters" key when the exception is serialized, and
' the protected constructor reads it back.
Imports System.Runtime.Serialization
Imports System.Security.Permissions

Namespace EH

	<Serializable()>
	Public Class AppException
		Inherits Exception

		Private _parameters As Object()

		''' <summary>
		''' The message is always the fixed text, and the values array is kept as Parameters returns
		''' it.
		''' </summary>
		Public Sub New(ByVal innerException As Exception, ByVal ParamArray values As Object())
			MyBase.New("Unexpected exception", innerException)
			_parameters = values
		End Sub

		Public Sub New()
		End Sub

		Public Sub New(ByVal message As String)
			MyBase.New(message)
		End Sub

		Public Sub New(ByVal message As String, ByVal innerException As Exception)
			MyBase.New(message, innerException)
		End Sub

		Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
			MyBase.New(info, context)
			' The key and type here must match what GetObjectData writes, or the value is not
			' found.
			_parameters = CType(info.GetValue("Parameters", GetType(Object())), Object())
		End Sub

		<SecurityPermission(SecurityAction.Demand, SerializationFormatter:=True)>
		Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
			If info IsNot Nothing Then
				MyBase.GetObjectData(info, context)
				info.AddValue("Parameters", _parameters, GetType(Object()))
			End If
		End Sub

		Public Function Parameters() As Object()
			Return _parameters
		End Function
	End Class

End Namespace
