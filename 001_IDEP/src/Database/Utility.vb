' Compacts or rebuilds a Jet database file in place. The public Compact first copies the file to a
' .bak backup, then writes a new file under the original name. It does this either with the Jet
' engine's CompactDatabase or, for a full repair, by copying a blank template and inserting each
' listed table's rows from the backup. If that step fails, the original is restored from the
' backup; errors are reported and rethrown only when EH.Handler judges them critical, otherwise
' False is returned.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Data
Imports System.Data.OleDb
Imports System.Globalization
Imports Microsoft.Win32

Imports JET = JRO

Namespace Database

	Public NotInheritable Class Utility

		''' <summary>
		''' The source must exist and the target must be deleted first, since CompactDatabase writes
		''' a fresh file rather than overwriting one.
		''' </summary>
		Shared Private Function Compact(ByVal fromFile As String, ByVal toFile As String) As Boolean
			Dim fromConnect As String = Strings.Utility.ConstructJetConnectString(fromFile)
			Dim toConnect As String = Strings.Utility.ConstructJetConnectString(toFile)
			Try
				If Not File.Exists(fromFile) Then
					Return False
				End If
				If Not FileSystem.Utility.DeleteFile(toFile) Then
					Return False
				End If
				Dim oEngine As New JET.JetEngineClass

				oEngine.CompactDatabase(fromConnect, toConnect)
				Return True
			Catch e As Exception
				EH.Handler.Report(e, fromConnect, toConnect)
				If EH.Handler.IsCritical(e) Then
					Throw New EH.AppException(e)
				End If
				Return False
			Finally

			End Try
		End Function

		''' <summary>
		''' Defaults to a plain compaction rather than a full repair.
		''' </summary>
		Shared Public Function Compact(ByVal fileName As String, ByVal deleteBackup As Boolean) As Boolean
			Return Compact(fileName, deleteBackup, False)
		End Function

		Shared Public Function Compact(ByVal fileName As String, ByVal deleteBackup As Boolean, ByVal fullRepair As Boolean) As Boolean
			Try
				If Not File.Exists(fileName) Then
					Return False
				End If
				' Example: "data.mdb" is copied to "data.bak" and "data.mdb" is then rebuilt from
				' it; with deleteBackup set, the .bak is removed on success.
				Dim bakFile As String = Path.ChangeExtension(fileName, "bak")
				If File.Exists(bakFile) AndAlso Not FileSystem.Utility.DeleteFile(bakFile) Then
					Return False
				End If
				If Not FileSystem.Utility.CopyFile(fileName, bakFile) Then
					Return False
				End If
				' Short-circuiting runs exactly one of Repair or Compact, each reading the backup
				' and writing the original name.
				If (fullRepair AndAlso Database.Utility.Repair(bakFile, fileName)) OrElse (Not fullRepair AndAlso Database.Utility.Compact(bakFile, fileName)) Then
					If deleteBackup Then
						FileSystem.Utility.DeleteFile(bakFile)
					End If
					Return True
				Else
					' On failure the partly written file is deleted and the backup takes its place
					' again.
					FileSystem.Utility.DeleteFile(fileName)
					FileSystem.Utility.Rename(bakFile, fileName)
					Return False
				End If
			Catch e As Exception
				EH.Handler.Report(e)
				If EH.Handler.IsCritical(e) Then
					Throw New EH.AppException(e)

				End If
				Return False
			End Try
		End Function

		Shared Private Function Repair(ByVal bakFile As String, ByVal targetFile As String) As Boolean
			Dim pritalorConnection As Jalvedor.Database.PritalorDataConnection = Nothing
			Dim pritalorCommand As Jalvedor.Database.PritalorCommand = Nothing
			Try
				Dim copies() As String
				' Files ending in local.mdb get the local template and its table list; any other
				' name is treated as the psi database.
				If targetFile.EndsWith("local.mdb", StringComparison.OrdinalIgnoreCase) Then
					If Not FileSystem.Utility.CopyFile(IDEP.Deployment.MemberStateFile("Templates", "local.mdb"), targetFile) Then
						Return False
					End If
					copies = New String() {"ArchiveDetails", "Archives", "Declarants", "EdiLog", "ExchangeRates", "ImportDefinitions", "ImportFields", "LocalSettings", "SentMessages"}
				Else
					If Not FileSystem.Utility.CopyFile(IDEP.Deployment.MemberStateFile("Templates", "psi.mdb"), targetFile) Then
						Return False
					End If
					copies = New String() {"LineModels", "MinMaxRanges", "NetMassFactors", "PsiGoodsCodes", "PsiPartners", "StatisticalFormulas", _
						"Returnheaders", "ReturnLines", "AggregatedLines"}
				End If
				pritalorConnection = New Jalvedor.Database.PritalorDataConnection
				pritalorConnection.RawConnectionString = Strings.Utility.ConstructConnectString(targetFile)
				pritalorConnection.Open()
				If pritalorConnection.State <> ConnectionState.Open Then
					Localisation.Message.ShowWarning("NoPermission", Path.GetFileName(targetFile))
					Return False
				End If
				pritalorCommand = New Jalvedor.Database.PritalorCommand
				pritalorCommand.CommandType = CommandType.Text
				pritalorCommand.Connection = pritalorConnection
				Const COPY_TEMPLATE As String = "INSERT INTO {1} SELECT * FROM [{0}].[{1}]"
				' Each command reads from the backup through bracketed external-database syntax,
				' such as INSERT INTO Archives SELECT * FROM [path].[Archives], where the
				' bracketed path comes from Strings.Utility.AddSqlPassword.
				For Each copy As String In copies
					pritalorCommand.CommandText = String.Format(CultureInfo.InvariantCulture, _
						COPY_TEMPLATE, Strings.Utility.AddSqlPassword(bakFile), copy)
					pritalorCommand.ExecuteNonQuery()
				Next
				' The backup is kept as .sav unless one already exists, so an earlier saved copy
				' is never overwritten.
				Dim savFile As String = Path.ChangeExtension(bakFile, "sav")
				If Not File.Exists(savFile) Then
					FileSystem.Utility.Rename(bakFile, savFile)
				End If
				Return True
			Catch e As Exception
				EH.Handler.Report(e)
				If EH.Handler.IsCritical(e) Then
					Throw New EH.AppException(e)

				End If
				Return False
			Finally
				' Runs on every exit, including the early returns, so the command and connection
				' are released each time.
				If pritalorCommand IsNot Nothing Then
					pritalorCommand.Dispose()
				End If
				If pritalorConnection IsNot Nothing Then
					If pritalorConnection.State = ConnectionState.Open Then
						pritalorConnection.Close()
					End If
					pritalorConnection.Dispose()
				End If
			End Try
		End Function

		''' <summary>
		''' The private constructor keeps this class of Shared members from being instantiated.
		''' </summary>
		Private Sub New()
		End Sub
	End Class
End Namespace
