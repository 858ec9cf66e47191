#Region "Imports"

Imports IoPath = System.IO.Path
Imports IoFile = System.IO.File
Imports IoDirectory = System.IO.Directory

#End Region

Namespace IDEP.Operations

	''' <summary>
	''' Contains IDEP maintenance operations
	''' </summary>
	Public NotInheritable Class Support

		''' <summary>
		''' All maintenance operations share this one lock name, so only one of them can run at a
		''' time whatever mnemonic is passed.
		''' </summary>
		Private Const MaintenanceLock As String = "Maintenance"

#Region "Support mechanism: exclusive access and locks mechanism"

		''' <summary>
		''' Tries to begin a maintenance operations and shows a warning message
		''' if not possible; uses the keyword as operation description
		''' </summary>
		''' <param name="operationMnemonic">Code used for the warning message
		''' box and as maintenance lock name</param>
		Public Shared Function MaintenanceOperationPossible(ByVal operationMnemonic As String) As Boolean
			Return Support.MaintenanceOperationPossible(operationMnemonic, True)
		End Function 'MaintenanceOperationPossible

		''' <summary>
		''' Tries to begin a maintenance operations and optionally shows a warning
		''' message if not possible; uses the keyword as operation description
		''' </summary>
		''' <param name="operationMnemonic">Code used for the warning message
		''' box and as maintenance lock name</param>
		''' <param name="verbose">If <c>true</c> shows a warning message</param>
		Public Shared Function MaintenanceOperationPossible(ByVal operationMnemonic As String, ByVal verbose As Boolean) As Boolean
			' The caption is looked up first because every warning below shows it as the operation
			' description.
			Dim operationDescription As String = Localisation.ResourceManager.GetCaption(operationMnemonic)

			' Multi-user mode refuses maintenance before any lock is checked or taken.
			If (FileSystem.LockManager.IsMultiUserMode) Then
				If (verbose) Then Localisation.Message.ShowWarning("NotExclusive", operationDescription)
				Return False
			End If

			If (FileSystem.LockManager.IsLocked(Support.MaintenanceLock)) Then
				If (verbose) Then Localisation.Message.ShowWarning("AlreadyInUse", operationDescription)
				Return False
			End If

			' Acquiring can still fail after the IsLocked check; that case is reported the same
			' way as an existing lock.
			If (FileSystem.LockManager.AcquireLock(Support.MaintenanceLock)) Then
				Return True
			Else
				If (verbose) Then Localisation.Message.ShowWarning("AlreadyInUse", operationDescription)
				Return False
			End If
		End Function 'MaintenanceOperationPossible

		''' <summary>
		''' Acquire a user lock and display an error message
		''' if not possible
		''' </summary>
		''' <param name="lockName">User mnemonic, also used for the warning message
		''' box</param>
		Public Shared Function AcquireLock(ByVal lockName As String) As Boolean
			If (FileSystem.LockManager.AcquireLock(lockName)) Then
				Return True
			Else
				Localisation.Message.ShowWarning("AlreadyInUse", Localisation.ResourceManager.GetCaption(lockName))
				Return False
			End If
		End Function 'AcquireLock

		''' <summary>
		''' Releases the lock acquired with <c>maintenanceOperationPossible</c>
		''' </summary>
		Public Shared Sub ReleaseLock()
			' This always releases the shared maintenance lock, never a lock taken through
			' AcquireLock(lockName).
			FileSystem.LockManager.ReleaseLock(Support.MaintenanceLock)
		End Sub 'ReleaseLock

		''' <summary>
		''' Releases a user lock acquired with <c>AcquireLock(lockName)</c>.
		''' </summary>
		Public Shared Sub ReleaseLock(ByVal lockName As String)
			FileSystem.LockManager.ReleaseLock(lockName)
		End Sub 'ReleaseLock

#End Region

#Region "Support mechanism: log cleanup"

		''' <summary>
		''' Deletes old logs
		''' </summary>
		Public Shared Sub CleanupLogs()
			Try
				' Only log names containing an underscore are candidates for deletion.
				Dim allFiles As String() = IoDirectory.GetFiles(Deployment.Deploy("LogDirectory"), "*_*.txt")
				If (allFiles Is Nothing OrElse allFiles.Length = 0) Then Return
				' Age is judged by creation time, so a log written to recently but created over
				' six months ago is still deleted.
				Dim limit As DateTime = DateTime.Now.AddMonths(-6)
				For Each logFile As String In allFiles
					If (DateTime.Compare(IoFile.GetCreationTime(logFile), limit) < 0) Then
						EH.Handler.Log(Nothing, "Cleanup Log", logFile)
						FileSystem.Utility.DeleteFile(logFile, True)
					End If
				Next
			Catch ex As Exception
				' Only critical exceptions are rethrown; any other failure stops the remaining
				' deletions without telling the caller.
				EH.Handler.Report(ex)
				If (EH.Handler.IsCritical(ex)) Then Throw New EH.AppException(ex)
			End Try
		End Sub 'CleanupLogs

		''' <summary>
		''' Deletes saved <c>Psi</c> tables used for previous repair
		''' until last two months, including the current one if it is a
		''' copy of the previous repair
		''' </summary>
		Public Shared Sub CleanupSavedPreRepairs()
			Try
				' Only the directory part of the deployed Psi path is used.
				Dim directoryPsi As String = IoPath.GetDirectoryName(Deployment.Deploy("Psi", "*"))
				If (IoDirectory.Exists(directoryPsi) = False) Then Return

				Dim allFiles As String() = IoDirectory.GetFiles(directoryPsi, "*.sav")
				If (allFiles Is Nothing OrElse allFiles.Length = 0) Then Return

				Dim fileLocal As String = IoPath.ChangeExtension(Deployment.Deploy("Local"), ".sav")
				If (IoFile.Exists(fileLocal) = True) Then
					' ReDim takes the new upper bound, so this grows the array by one slot; with 3
					' files the local copy goes into index 3.
					ReDim Preserve allFiles(allFiles.Length)
					allFiles(allFiles.Length - 1) = fileLocal
				End If

				' Saved copies, including the local one, are kept for two months by creation time.
				Dim limit As DateTime = DateTime.Now.AddMonths(-2)
				For Each savFile As String In allFiles
					If (DateTime.Compare(IoFile.GetCreationTime(savFile), limit) < 0) Then
						EH.Handler.Log(Nothing, "Cleanup Saved PreRepair", savFile)
						FileSystem.Utility.DeleteFile(savFile, True)
					End If
				Next
			Catch ex As Exception
				EH.Handler.Report(ex)
				If (EH.Handler.IsCritical(ex)) Then Throw New EH.AppException(ex)
			End Try
		End Sub 'CleanupSavedPreRepairs

#End Region

		Private Sub New()
		End Sub 'New

	End Class 'Support

End Namespace 'IDEP.Operations
