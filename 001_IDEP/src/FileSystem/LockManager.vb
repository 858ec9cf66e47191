Option Explicit On 
Option Strict On

Imports System.IO
Imports System.Threading
Imports EH

Namespace FileSystem


	''' <summary>
	''' Provides a mechanism for detecting multiple users of the program.
	''' Upon loading the program, each instance creates and holds a session
	''' lock file in the lock directory. The lock files are removed when the
	''' locks are released or the manager is disposed.
	''' </summary>
	Public NotInheritable Class LockManager
		Implements IDisposable

		'	Instance Strategy Variables
		Private Shared _singleton As LockManager

		'	Configuration Variables
		Private Shared _lockDirectory As String
		Private Shared _sessionId As Integer

		'	Runtime Variables
		Private Shared _locks As LockList

		'	System Variables
		Private Const DUMMY_CONTENTS As String = "Zippy the pinhead sez: Murphy stinks!"
		Private Shared _logging As Boolean

		Private Class LockList

			Private _hashTable As Hashtable

			'	Constructs an empty list of locks
			Public Sub New()
				MyBase.New()

				' Keys compare case-insensitively, like Windows file names, so "Session0" and
				' "session0" name the same lock file.
				_hashTable = New Hashtable(System.StringComparer.InvariantCultureIgnoreCase)
			End Sub

			Public Sub Add(ByVal key As String, ByVal value As FileStream)
				_hashTable.Add(key, value)
			End Sub
			Public ReadOnly Property Count() As Integer
				Get
					Return _hashTable.Count
				End Get
			End Property
			Public ReadOnly Property Keys() As ICollection
				Get
					Return _hashTable.Keys
				End Get
			End Property
			Public Function Item(ByVal key As String) As FileStream
				Return CType(_hashTable.Item(key), FileStream)
			End Function
			Public Function Contains(ByVal key As String) As Boolean
				' Nothing or empty names never count as held.
				If key Is Nothing OrElse key = String.Empty Then
					Return False
				End If
				Return _hashTable.ContainsKey(key)
			End Function
			Public Sub Remove(ByVal key As String)
				_hashTable.Remove(key)
			End Sub
			''' <summary>
			''' The table is dropped as well, so the list cannot be used after Clear.
			''' </summary>
			Public Sub Clear()
				If _hashTable IsNot Nothing Then
					_hashTable.Clear()
					_hashTable = Nothing
				End If
			End Sub
		End Class

		''' <summary>
		''' Initializes an instance of the class
		''' </summary>
		''' <remarks>
		''' Only exists to prevent outside classes from instantiating the lock
		''' manager.
		''' </remarks>
		Private Sub New()

			'	Initialize the lock list

			_locks = New LockList
		End Sub

		''' <summary>
		''' Only the first call uses lockDirectory; later calls return the same instance and ignore
		''' the argument until Dispose.
		''' </summary>
		Public Shared ReadOnly Property Instance(ByVal lockDirectory As String) As LockManager
			Get
				If _singleton Is Nothing Then
					Try
						_singleton = New LockManager
						_lockDirectory = lockDirectory
						' Verbose logging is switched on by the presence of lckmgr.txt in the lock
						' directory.
						_logging = File.Exists(Path.Combine(lockDirectory, "lckmgr.txt"))
						If _logging Then Handler.Log(Nothing, "*** LockManager in Overlog mode. Expect lots of messages")
						' The sweep must run before the session lock is made. Files held open by
						' live instances fail to delete and survive, while leftovers are removed
						' and their slots freed.
						Cleanup()
						MakeSessionLock()

					Catch exception As Exception
						Handler.Report(exception, _lockDirectory)
						If Handler.IsCritical(exception) Then Throw
					End Try
				End If
				Return _singleton
			End Get
		End Property

		Public Shared ReadOnly Property IsMultiUserMode() As Boolean
			Get
				Try
					' Our own session file is one of these, so more than one means another
					' instance holds a slot.
					Return Directory.GetFiles(_lockDirectory, "session*.mem").Length > 1
				Catch exception As Exception
					Handler.Report(exception, _lockDirectory)
					If Handler.IsCritical(exception) Then Throw
					Return False
				End Try
			End Get
		End Property
		Public Shared Function LocksExist() As Boolean
			Try
				If _locks Is Nothing Then Return False
				' The session lock is one entry, so more than one means a named lock was also
				' taken.
				Return _locks.Count > 1
			Catch exception As Exception
				Handler.Report(exception, _lockDirectory)
				If Handler.IsCritical(exception) Then Throw
				Return False
			End Try
		End Function
		Private Shared Function AcquireLock(ByVal id As Integer) As Boolean
			Return AcquireLock("session" & id)
		End Function
		Public Shared Function AcquireLock(ByVal name As String) As Boolean
			' A lock already held by this instance counts as success and creates no second file.
			If IsLocked(name) Then Return True
			Dim lockFile As String = LockFileName(name)
			Try
				Dim content() As Byte = System.Text.Encoding.Default.GetBytes(DUMMY_CONTENTS)
				' FileMode.Create truncates any leftover file. The stream stays open in the list,
				' and this constructor shares for reading only, so other instances cannot delete
				' the file while it is held.
				Dim f As FileStream = New FileStream(lockFile, FileMode.Create)
				Try
					f.Write(content, 0, content.Length)
					f.Flush()
				Catch
					f.Close()
					Throw
				End Try
				_locks.Add(name, f)

			Catch exception As UnauthorizedAccessException
				If _logging Then
					Handler.Log(exception, name)
				Else
					Handler.Ignore(exception)
				End If
				Return False

			Catch exception As Security.SecurityException
				If _logging Then
					Handler.Log(exception, name)
				Else
					Handler.Ignore(exception)
				End If
				Return False

			Catch exception As IOException
				If _logging Then
					Handler.Log(exception, name)
				Else
					Handler.Ignore(exception)
				End If
				Return False

			Catch exception As Exception
				Handler.Report(exception, name, _lockDirectory)
				If Handler.IsCritical(exception) Then Throw
				Return False
			End Try
			Return True
		End Function
		Public Shared Function ReleaseLock(ByVal name As String) As Boolean
			' A lock that is not held needs no release.
			If Not IsLocked(name) Then Return True

			'	The system may throw an exception, but the lock is still
			'	removed from the list, so it won't leak

			Try
				_locks.Item(name).Close()
				_locks.Remove(name)
				Return True

			Catch exception As IOException
				Handler.Report(exception, name, _lockDirectory)
				_locks.Remove(name)
				Return False

			Catch exception As Exception
				Handler.Report(exception, name, _lockDirectory)
				If Handler.IsCritical(exception) Then Throw
				Return False

			Finally
				' The file is deleted on every path, including failures.
				Utility.DeleteFile(LockFileName(name))
			End Try
		End Function
		Public Shared Function IsLocked(ByVal name As String) As Boolean
			Return _locks.Contains(name)
		End Function
		''' <summary>
		''' For example, session 2 in the lock directory maps to "session2.mem", which matches the
		''' "session*.mem" pattern counted by IsMultiUserMode.
		''' </summary>
		Private Shared Function LockFileName(ByVal name As String) As String
			Return Path.Combine(_lockDirectory, name & ".mem")
		End Function
		Private Shared Function LockFileName(ByVal id As Integer) As String
			Return LockFileName("session" & id)
		End Function
		''' <summary>
		''' Takes the lowest free slot and reuses gaps. If session0 and session1 exist, id becomes
		''' 2.
		''' </summary>
		Private Shared Function MakeSessionLock() As Boolean
			'	Find the first empty session slot

			Dim id As Integer = 0
			Dim path As String = LockFileName(id)

			While File.Exists(path)
				id += 1
				path = LockFileName(id)
			End While

			'	Create the new session lock file

			_sessionId = id
			Return AcquireLock(_sessionId)
		End Function
		Private Shared Sub Cleanup()

			'	Sweeps the lock directory for stray locks

			Try
				Dim dir As New DirectoryInfo(_lockDirectory)
				' This takes every *.mem file, including other instances' locks; only those not
				' held open are removed.
				For Each file As FileInfo In dir.GetFiles("*.mem")
					Try
						file.Delete()

					Catch exception As UnauthorizedAccessException
						If _logging Then
							Handler.Log(exception, file.Name)
						Else
							Handler.Ignore(exception)
						End If
						'	May be in locked use by another user, our work is done here

					Catch exception As IOException
						If _logging Then
							Handler.Log(exception, file.Name)
						Else
							Handler.Ignore(exception)
						End If
						'	May be in locked use by another user, our work is done here

					Catch exception As Security.SecurityException
						If _logging Then
							Handler.Log(exception, file.Name)
						Else
							Handler.Ignore(exception)
						End If
						'	May be in locked use by another user, our work is done here

					Catch exception As Exception
						Handler.Report(exception, _lockDirectory)
						If Handler.IsCritical(exception) Then Throw
					End Try
				Next

			Catch exception As Exception
				Handler.Report(exception, _lockDirectory)
				If Handler.IsCritical(exception) Then Throw
			End Try
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose

			Try
				Dim key As String
				' The loop only closes streams and deletes files; entries are removed later by
				' Clear, so the table is not changed while its keys are enumerated.
				For Each key In _locks.Keys
					_locks.Item(key).Close()
					Utility.DeleteFile(LockFileName(key))
				Next

			Catch exception As Exception
				Handler.Report(exception, _lockDirectory)
				If Handler.IsCritical(exception) Then Throw
			End Try

			Cleanup()
			_locks.Clear()
			_locks = Nothing
			' Clearing the singleton lets the next Instance call set up again, possibly with a new
			' directory.
			_singleton = Nothing
		End Sub
	End Class

End Namespace
