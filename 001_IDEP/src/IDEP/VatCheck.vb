' Exposes a static front end over a checker object that is built by reflection from an assembly
' deployed and loaded at run time. Calls for VAT number checks, unlock, registration and install
' codes, and registry settings are all forwarded to that object by member name. Initialise must
' run first: it loads the assembly into _wrapper once and creates _checker for a member state.
' Until then, every other method returns False, 0 or Nothing, or does nothing. Each call goes
' through _wrapper.InvokeMethod or GetProperty and converts the untyped result. Exceptions are
' passed to EH.Handler and rethrown only when IsCritical says so; otherwise the same default is
' returned.
Namespace IDEP
	Public NotInheritable Class VatCheck
		''' <summary>
		''' The private constructor keeps the class from being instantiated, since every member is
		''' Shared.
		''' </summary>
		Private Sub New()
		End Sub

		''' <summary>
		''' Holds the instance made by the last successful Initialise; it is the target of each
		''' reflected call and is replaced on every later Initialise.
		''' </summary>
		Shared _checker As Object
		Shared _wrapper As Dynamic.Wrapper
		''' <summary>
		''' Set after the first load attempt whether it succeeded or not, so a failed load is not
		''' retried and _wrapper then stays Nothing.
		''' </summary>
		Shared _loaded As Boolean
		Public Shared Sub Initialise(ByVal memberState As Culture.EU.MemberState, ByVal tpdIsInternational As Boolean, ByVal zeroAllowed As Boolean)
			Try
				If Not _loaded Then
					' When loader.Load reports failure, _wrapper is cleared so that all later
					' calls take their default-return branch.
					Dim path As String = Deployment.Deploy("VatCheck.ell")
					Dim loader As New Dynamic.AssemblyLoader
					If loader.Load(path) Then
						_wrapper = New Dynamic.Wrapper(loader, "Dynamic.IDEP.VatCheck")
					Else
						_wrapper = Nothing
					End If
					_loaded = True
				End If

				If _wrapper IsNot Nothing Then
					' A new checker is created on every call, even when the assembly was already
					' loaded, so calling again with another member state switches the instance
					' that all methods use. The member state is passed by its ToString name.
					_checker = _wrapper.CreateInstance(memberState.ToString, tpdIsInternational, zeroAllowed)
				End If
			Catch ex As Exception
				EH.Handler.Report(ex, memberState, tpdIsInternational, zeroAllowed)
				' If the load itself throws before _loaded is set, the next Initialise tries
				' again; a failed CreateInstance leaves the previous _checker in place.
				If EH.Handler.IsCritical(ex) Then
					Throw
				End If
			End Try
		End Sub

		Public Shared Function Validate() As Boolean
			Try
				If _wrapper Is Nothing Then Return False

				' Validate is read as a property of the checker rather than invoked, and its
				' errors are only logged, without the arguments that Report receives elsewhere.
				Return CBool(_wrapper.GetProperty(_checker, "Validate"))
			Catch ex As Exception
				EH.Handler.Log(ex)
				If EH.Handler.IsCritical(ex) Then
					Throw
				End If
				Return False
			End Try
		End Function

		Public Shared Function Check(ByVal vatNumber As String, ByVal numberType As IDEP.Types.VatType, ByRef incomplete As Boolean) As Boolean
			Try
				If _wrapper Is Nothing Then Return False

				' incomplete is passed to the reflected call by value. Its new value is read back
				' from the checker's Incomplete property only after a non-null result; when the
				' result is Nothing, False is returned and the caller's flag is left unchanged.
				Dim result As Object = _wrapper.InvokeMethod(_checker, "Check", vatNumber, numberType, incomplete)
				If result Is Nothing Then Return False

				incomplete = CBool(_wrapper.GetProperty(_checker, "Incomplete"))
				Return CBool(result)
			Catch ex As Exception
				EH.Handler.Report(ex, vatNumber, numberType, incomplete)
				If EH.Handler.IsCritical(ex) Then
					Throw
				End If
				Return False
			End Try
		End Function

		''' <summary>
		''' Works like the overload above but does not read back Incomplete.
		''' </summary>
		Public Shared Function Check(ByVal vatNumber As String, ByVal numberType As IDEP.Types.VatType) As Boolean
			Try
				If _wrapper Is Nothing Then Return False

				Dim result As Object = _wrapper.InvokeMethod(_checker, "Check", vatNumber, numberType)
				If result Is Nothing Then Return False

				Return CBool(result)
			Catch ex As Exception
				EH.Handler.Report(ex, vatNumber, numberType)
				If EH.Handler.IsCritical(ex) Then
					Throw
				End If
				Return False
			End Try
		End Function

		''' <summary>
		''' Returns 0 when nothing is loaded, when the call yields Nothing, or after a non-critical
		''' exception, so these cases look the same as a real 0 result.
		''' </summary>
		Public Shared Function CheckUnlockCode(ByVal productCode As String, ByVal erts As String, ByVal testCode As String) As Integer
			Try
				If _wrapper Is Nothing Then Return 0

				Dim result As Object = _wrapper.InvokeMethod(_checker, "CheckUnlockCode", productCode, erts, testCode)
				If result Is Nothing Then Return 0

				Return CInt(result)
			Catch ex As Exception
				EH.Handler.Report(ex, productCode, erts, testCode)
				If EH.Handler.IsCritical(ex) Then
					Throw
				End If
				Return 0
			End Try
		End Function

		''' <summary>
		''' maxYear is forwarded as a Long; every failure path returns Nothing.
		''' </summary>
		Public Shared Function ComputeUnlockCode(ByVal productCode As String, ByVal usid As String, ByVal maxYear As Long, ByVal erts As String) As String
			Try
				If _wrapper Is Nothing Then Return Nothing

				Dim result As Object = _wrapper.InvokeMethod(_checker, "ComputeUnlockCode", productCode, usid, maxYear, erts)
				If result Is Nothing Then Return Nothing

				Return CStr(result)
			Catch ex As Exception
				EH.Handler.Report(ex, usid, maxYear, erts)
				If EH.Handler.IsCritical(ex) Then
					Throw
				End If
				Return Nothing
			End Try
		End Function

		Public Shared Function GetScreenColor(ByVal ms As String) As Integer
			Try
				' Return Nothing in an Integer function yields 0, which matches the other failure
				' branches.
				If _wrapper Is Nothing Then Return Nothing

				Dim result As Object = _wrapper.InvokeMethod(_checker, "GetScreenColor", ms)
				If result Is Nothing Then Return 0

				Return CInt(result)
			Catch ex As Exception
				EH.Handler.Report(ex, ms)
				If EH.Handler.IsCritical(ex) Then
					Throw
				End If
				Return 0
			End Try
		End Function

		''' <summary>
		''' Only ms is sent to the checker; the four ByRef strings are outputs. After a non-null
		''' result they are overwritten, in order, from the ProductCode, Usid, Erts and UnlockCode
		''' properties. On a Nothing result they keep the caller's values.
		''' </summary>
		Public Shared Function GetScreenColor(ByRef productCode As String, ByRef usid As String, ByRef erts As String, ByRef unlockCode As String, ByVal ms As String) As Integer
			Try
				If _wrapper Is Nothing Then Return Nothing

				Dim result As Object = _wrapper.InvokeMethod(_checker, "GetScreenColor", ms)
				If result Is Nothing Then Return 0

				productCode = CStr(_wrapper.GetProperty(_checker, "ProductCode"))
				usid = CStr(_wrapper.GetProperty(_checker, "Usid"))
				erts = CStr(_wrapper.GetProperty(_checker, "Erts"))
				unlockCode = CStr(_wrapper.GetProperty(_checker, "UnlockCode"))
				Return CInt(result)
			Catch ex As Exception
				EH.Handler.Report(ex, productCode, usid, erts, unlockCode, ms)
				If EH.Handler.IsCritical(ex) Then
					Throw
				End If
				Return 0
			End Try
		End Function

		Public Shared Function ComputeDeInstallCode(ByVal productCode As String, ByVal erts As String) As String
			Try
				If _wrapper Is Nothing Then Return Nothing

				Dim result As Object = _wrapper.InvokeMethod(_checker, "ComputeDeInstallCode", productCode, erts)
				If result Is Nothing Then Return Nothing

				Return CStr(result)
			Catch ex As Exception
				EH.Handler.Report(ex, productCode, erts)
				If EH.Handler.IsCritical(ex) Then
					Throw
				End If
				Return Nothing
			End Try
		End Function

		Public Shared Function ComputeUSID() As String
			Try
				If _wrapper Is Nothing Then Return Nothing

				' Takes no input; the checker's computed identifier is returned as a string, or
				' Nothing.
				Dim result As Object = _wrapper.InvokeMethod(_checker, "ComputeUSID")
				If result Is Nothing Then Return Nothing

				Return CStr(result)
			Catch ex As Exception
				EH.Handler.Report(ex)
				If EH.Handler.IsCritical(ex) Then
					Throw
				End If
				Return Nothing
			End Try
		End Function

		Public Shared Function ComputeERTS(ByVal productCode As String, ByVal usid As String) As String
			Try
				If _wrapper Is Nothing Then Return Nothing

				' The usid is typically the one from ComputeUSID, passed in together with the
				' product code.
				Dim result As Object = _wrapper.InvokeMethod(_checker, "ComputeERTS", productCode, usid)
				If result Is Nothing Then Return Nothing

				Return CStr(result)
			Catch ex As Exception
				EH.Handler.Report(ex, productCode, usid)
				If EH.Handler.IsCritical(ex) Then
					Throw
				End If
				Return Nothing
			End Try
		End Function

		Public Shared Function CheckSumOk(ByVal registrationCode As String) As Boolean
			Try
				If _wrapper Is Nothing Then Return False

				Dim result As Object = _wrapper.InvokeMethod(_checker, "CheckSumOk", registrationCode)
				If result Is Nothing Then Return False

				Return CBool(result)
			Catch ex As Exception
				EH.Handler.Report(ex, registrationCode)
				If EH.Handler.IsCritical(ex) Then
					Throw
				End If
				Return False
			End Try
		End Function

		''' <summary>
		''' Any value returned by the reflected call is discarded, and a non-critical failure gives
		''' the caller no sign.
		''' </summary>
		Public Shared Sub SaveRegistration(ByVal registrationCode As String, ByVal registrationYear As Integer, ByVal unlockCode As String, ByVal ms As String)
			Try
				If _wrapper Is Nothing Then Return

				_wrapper.InvokeMethod(_checker, "SaveRegistration", registrationCode, registrationYear, unlockCode, ms)
			Catch ex As Exception
				EH.Handler.Report(ex, registrationCode, registrationYear, unlockCode, ms)
				If EH.Handler.IsCritical(ex) Then
					Throw
				End If
			End Try
		End Sub

		''' <summary>
		''' Each of the three registry methods forwards ms along with the setting name to the
		''' checker.
		''' </summary>
		Public Shared Function GetRegistrySetting(ByVal name As String, ByVal ms As String) As String
			Try
				If _wrapper Is Nothing Then Return Nothing

				Dim result As Object = _wrapper.InvokeMethod(_checker, "GetRegistrySetting", name, ms)
				If result Is Nothing Then Return Nothing

				Return CStr(result)
			Catch ex As Exception
				EH.Handler.Report(ex, name, ms)
				If EH.Handler.IsCritical(ex) Then
					Throw
				End If
				Return Nothing
			End Try
		End Function

		Public Shared Sub SaveRegistrySetting(ByVal name As String, ByVal value As String, ByVal ms As String)
			Try
				' With no wrapper loaded, the write is silently skipped.
				If _wrapper Is Nothing Then Return

				_wrapper.InvokeMethod(_checker, "SaveRegistrySetting", name, value, ms)
			Catch ex As Exception
				EH.Handler.Report(ex, name, value, ms)
				If EH.Handler.IsCritical(ex) Then
					Throw
				End If
			End Try
		End Sub

		Public Shared Sub DeleteRegistrySetting(ByVal name As String, ByVal ms As String)
			Try
				If _wrapper Is Nothing Then Return

				' As with the save, the deletion is skipped without notice when nothing is loaded.
				_wrapper.InvokeMethod(_checker, "DeleteRegistrySetting", name, ms)
			Catch ex As Exception
				EH.Handler.Report(ex, name, ms)
				If EH.Handler.IsCritical(ex) Then
					Throw
				End If
			End Try
		End Sub
	End Class
End Namespace
