' Binds to one class in an assembly held by an AssemblyLoader and calls into it by reflection. The
' constructor resolves the type by exact, case-sensitive name, and the other methods create
' instances, call static or instance methods and read properties by member name. Every method
' returns Nothing when the loader, assembly or type was not resolved. The usual reflection
' failures become logged or reported Nothing results instead of exceptions, and only what
' IsCritical flags is rethrown. Arguments are bound with the invariant culture.
Option Explicit On
Option Strict On

Imports System.Reflection
Imports System.Globalization

Namespace Dynamic
Public Class Wrapper
  Private _type As Type
  Private _assembly As Assembly

  Public Sub New(ByVal loader As AssemblyLoader, ByVal className As String)
    MyBase.New()

    ' A null loader, or one with no assembly, leaves the wrapper without a type and logs nothing.
    If loader Is Nothing Then Return

    _assembly = loader.Assembly

    If _assembly Is Nothing Then Return

    Try
      ' With throwOnError False a missing name yields Nothing instead of an exception, and
      ' ignoreCase False makes "Ns.Foo" and "ns.foo" different names.
      _type = _assembly.GetType(className, False, False)
      If (_type Is Nothing) OrElse (_type.IsClass = False) Then
        EH.Handler.Log(Nothing, "Could not load type from assembly", className)
      End If
    Catch ex As Exception
      EH.Handler.Report(ex, className)
      If EH.Handler.IsCritical(ex) Then Throw
    End Try
  End Sub

  Public Function Invoke(ByVal name As String, ByVal ParamArray parameters() As Object) As Object
    Try
      If _type Is Nothing Then Return Nothing

      ' Only public static methods are searched, with no target object; the parameters select the
      ' overload and are converted with the invariant culture.
      Return _type.InvokeMember(name, BindingFlags.InvokeMethod Or BindingFlags.Static Or BindingFlags.Public, Nothing, Nothing, parameters, CultureInfo.InvariantCulture)
    Catch ex0 As MissingMethodException
      EH.Handler.Log(ex0, name, parameters)
      Return Nothing
    Catch ex1 As System.Reflection.TargetInvocationException
      EH.Handler.Report(ex1, name, parameters)
      Return Nothing
    Catch ex2 As Security.SecurityException
      EH.Handler.Report(ex2, name, parameters)
      Return Nothing
    Catch ex As Exception
      EH.Handler.Report(ex, name, parameters)
      If EH.Handler.IsCritical(ex) Then Throw

      Return Nothing
    End Try
  End Function

  Public Function InvokeMethod(ByVal target As Object, ByVal name As String, ByVal ParamArray parameters() As Object) As Object
    Try
      If target Is Nothing Then Return Nothing
      If _type Is Nothing Then Return Nothing

      ' Calls a method on the given instance; unlike Invoke, failures raised inside the method and
      ' security denials are only logged.
      Return _type.InvokeMember(name, BindingFlags.InvokeMethod, Nothing, target, parameters, CultureInfo.InvariantCulture)
    Catch ex0 As MissingMethodException
      EH.Handler.Log(ex0, name, parameters)
      Return Nothing
    Catch ex1 As System.Reflection.TargetInvocationException
      EH.Handler.Log(ex1, name, parameters)
      Return Nothing
    Catch ex2 As Security.SecurityException
      EH.Handler.Log(ex2, name, parameters)
      Return Nothing
    Catch ex As Exception
      EH.Handler.Report(ex, name, parameters)
      If EH.Handler.IsCritical(ex) Then Throw

      Return Nothing
    End Try
  End Function

  Public Function GetProperty(ByVal target As Object, ByVal name As String) As Object
    Try
      If target Is Nothing Then Return Nothing
      If _type Is Nothing Then Return Nothing

      ' Reads a property value from the given instance, passing no index arguments.
      Return _type.InvokeMember(name, BindingFlags.GetProperty, Nothing, target, Nothing, CultureInfo.InvariantCulture)
    Catch ex0 As MissingMethodException
      EH.Handler.Log(ex0, name)
      Return Nothing
    Catch ex1 As System.Reflection.TargetInvocationException
      EH.Handler.Log(ex1, name)
      Return Nothing
    Catch ex2 As Security.SecurityException
      EH.Handler.Log(ex2, name)
      Return Nothing
    Catch ex As Exception
      EH.Handler.Report(ex, name)
      If EH.Handler.IsCritical(ex) Then Throw

      Return Nothing
    End Try
  End Function

  Public Function CreateInstance(ByVal ParamArray parameters() As Object) As Object
    Try
      If _assembly Is Nothing OrElse _type Is Nothing Then Return Nothing

      ' The parameters are passed to the constructor that matches them, and ignoreCase False
      ' requires the type's exact full name.
      Return _assembly.CreateInstance(_type.FullName, False, BindingFlags.Default, Nothing, parameters, CultureInfo.InvariantCulture, Nothing)
    Catch ex0 As MissingMethodException
      EH.Handler.Log(ex0, parameters)
      Return Nothing
    Catch ex1 As System.Reflection.TargetInvocationException
      EH.Handler.Log(ex1, parameters)
      Return Nothing
    Catch ex2 As Security.SecurityException
      EH.Handler.Log(ex2, parameters)
      Return Nothing
    Catch ex As Exception
      EH.Handler.Report(ex, parameters)
      If EH.Handler.IsCritical(ex) Then Throw

      Return Nothing
    End Try
  End Function
End Class
End Namespace
