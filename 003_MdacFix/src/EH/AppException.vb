' Wraps another exception and carries the values in play when it was raised, such as a registry
' key and value name. The values survive serialization because the array is stored under
' "Parameters".
Imports System.Runtime.Serialization
Imports System.Security.Permissions

Namespace EH
<Serializable()> _
Public Class AppException
  Inherits Exception

  Private _parameters As Object()

  Public Sub New(ByVal innerException As Exception, ByVal ParamArray parameters() As Object)
    MyBase.New("Unexpected exception", innerException)
    _parameters = parameters
  End Sub

  Public Sub New()
    MyBase.New()
  End Sub
  Public Sub New(ByVal message As String)
    MyBase.New(message)
  End Sub
  Public Sub New(ByVal message As String, ByVal innerException As Exception)
    MyBase.New(message, innerException)
  End Sub
  ''' <summary>
  ''' Reads back the array that GetObjectData stored under the same name.
  ''' </summary>
  Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
    MyBase.New(info, context)
    _parameters = DirectCast(info.GetValue("Parameters", GetType(Object())), Object())
  End Sub

  <SecurityPermission(SecurityAction.Demand, SerializationFormatter:=True)> _
  Public Overloads Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
    ' With no info object, this returns before the base class adds its own data.
    If (info Is Nothing) Then Return
    MyBase.GetObjectData(info, context)
    info.AddValue("Parameters", _parameters, GetType(Object()))
  End Sub

  Public Function Parameters() As Object()
    Return _parameters
  End Function

End Class
End Namespace
