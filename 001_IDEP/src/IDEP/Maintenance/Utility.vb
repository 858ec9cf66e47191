' Logs archive and de-archive operations to the Archives and ArchiveDetails tables, asks the user
' for an archive file, and refreshes the open return and de-archive lists. UpdateArchiveLog uses
' the shared connection from OverallContext. It runs one command whose positional parameters are
' reused across both inserts, and it takes each declarant's row filter from GetWhereClause.
' GetFileArchive saves the chosen path in the preferences, so the next prompt starts in that
' file's folder.
Imports Jalvedor.Database

Imports ADODB
Imports System.Globalization
Imports ActorX

Imports IDEP.Main
Imports IDEP.Context
Imports IDEP.Actors
Imports IDEP.Settings
Imports IDEP.Utils
Imports Strings

Namespace IDEP.Maintenance
''' <summary>
''' Shared methods for Archiving and De-Archiving
''' </summary>
Public NotInheritable Class Utility

  ''' <summary>
  ''' Update the List of Archived or De-Archived returns recorded in the 
  ''' arch folder
  ''' </summary><remarks>
  ''' This method also inserts entries in the Archives table of the Archive 
  ''' database (i.e. the archive DB not the "archived" database!!).
  ''' </remarks>
  Public Shared Sub UpdateArchiveLog _
                                                        (ByVal declarantsList As Hashtable, _
                                                         ByVal fileArchive As String, _
                                                         ByVal logType As String)

    ' A null list means there is nothing to log, so the method returns before any command is
    ' created.
    If declarantsList Is Nothing Then Return
    Dim pritalorCommand As PritalorCommand
    Try

      pritalorCommand = New PritalorCommand

      With pritalorCommand
        .CommandType = CommandType.Text
        .Connection = OverallContext.Connection

        ' The placeholders are positional, so the order in which parameters are added must match
        ' the column order of the INSERT that uses them.
        Dim parTimeStamp = .AddParameter("TimeStamp", GetType(Date))
        parTimeStamp.Value = Date.Now

        Dim parDec As ADODB.Parameter = .AddParameter("Declarant", _
                                                                        PsiContext.CurrentId)
        Dim parArchive As ADODB.Parameter = .AddParameter("par3", fileArchive)
        Dim parUser As ADODB.Parameter = .AddParameter("par4", OverallContext.User.Id)
        Dim parOperation As ADODB.Parameter = .AddParameter("par5", logType)
        .CommandText = "INSERT INTO Archives ([TimeStamp], [Declarant], [FileName], [User], [Operation]) VALUES (?,?,?,?,?)"
        .ExecuteNonQuery()

        ' The third parameter is reused for Workstation and the last two are dropped, so the three
        ' placeholders of the details query bind TimeStamp, Declarant and Workstation in that
        ' order.
        parArchive.Value = OverallContext.Workstation
        .RemoveParameter("par5")
        .RemoveParameter("par4")

        Dim sqlArchive As String = "INSERT INTO ArchiveDetails ([TimeStamp],[Declarant],[ReturnNumber], [Workstation],[ReturnPeriod],[ReturnFlow],[ReturnType],[SendDate]) " + _
                                                      "SELECT ? AS [TimeStamp] , ? as [Declarant], ReturnNumber, ? as [Workstation], ReturnPeriod, ReturnFlow, ReturnType, SendDate FROM {0}  " + _
                                                      "WHERE {1}"


        ' Each key is a declarant id-and-code and each value is an ArrayList of return numbers;
        ' one details insert runs for each entry.
        Dim declarantEnum As IDictionaryEnumerator = declarantsList.GetEnumerator
        Do While declarantEnum.MoveNext
          Dim entryDec As DictionaryEntry = CType(declarantEnum.Current, DictionaryEntry)

          Dim sourceTables As String
          Dim declarantIdAndCode As String = entryDec.Key.ToString

          ' For "I" the headers are read from that declarant's ReturnHeaders table inside the
          ' archive file; otherwise they come from the ReturnHeaders table of the declarant's
          ' deployed Psi database.
          If logType = "I" Then
            sourceTables = _
             String.Format(CultureInfo.InvariantCulture, "[{0}].[ReturnHeaders_{1}]", Strings.Utility.AddSqlPassword(fileArchive), declarantIdAndCode)
          Else
            sourceTables = String.Format(CultureInfo.InvariantCulture, _
                                                             "[{0}].ReturnHeaders", Strings.Utility.AddSqlPassword(Deployment.Deploy("Psi", declarantIdAndCode)))
          End If
          ' This overwrites the Declarant value that the Archives insert used, so each details row
          ' carries its own declarant.
          parDec.Value = declarantIdAndCode
          Dim whereClause As String = GetWhereClause(CType(entryDec.Value, ArrayList))
          .CommandText = String.Format(CultureInfo.InvariantCulture, _
                                                            sqlArchive, sourceTables, whereClause)

          .ExecuteNonQuery()
        Loop
        Return
      End With

    Catch ex As Exception

      ' Every error is reported with the file and the last command text, but only critical ones
      ' are rethrown; rows inserted before a non-critical failure stay in the tables.
      EH.Handler.Report(ex, fileArchive, pritalorCommand.CommandText)

      If EH.Handler.IsCritical(ex) Then
        Throw New EH.AppException(ex, fileArchive, pritalorCommand.CommandText)
      End If

    Finally
      ' This runs on success, on failure and after the early Return, so the command is always
      ' disposed.
      If pritalorCommand IsNot Nothing Then

        pritalorCommand.Dispose()
        pritalorCommand = Nothing

      End If
    End Try

  End Sub

  ''' <summary>
  ''' Builds an OR chain over ReturnNumber; for example, {12, 15} gives "ReturnNumber=12 OR
  ''' ReturnNumber=15".
  ''' </summary>
  Public Shared Function GetWhereClause(ByVal headers As ArrayList) As String

    If headers Is Nothing Then Return Nothing

    Dim whereClause As String = String.Empty
    Dim headerNumber As Integer

    For Each headerNumber In headers
      whereClause = whereClause + String.Format(CultureInfo.InvariantCulture, _
                                                         "ReturnNumber={0} OR ", headerNumber)
    Next

    ' Cuts off the four characters of the trailing " OR " that the last pass of the loop leaves.
    Return whereClause.Substring(0, whereClause.Length - 4)
  End Function


  Public Shared Function GetFileArchive(ByVal forWriting As Boolean) As String

    Dim thesePreferences As New IDEP.Settings.Preferences

    ' The last chosen archive path supplies the starting folder; with no saved path, the user's
    ' Personal folder is used.
    Dim initialDirectory As String = thesePreferences.MruArchive
    If Not (initialDirectory Is Nothing) Then
      initialDirectory = IO.Path.GetDirectoryName(initialDirectory)
    Else
      initialDirectory = _
         Environment.GetFolderPath(Environment.SpecialFolder.Personal)
    End If

    Dim Id As String
    Dim myDate As Date = Date.Now
    ' The suggested name is the declarant id, an underscore, the date as ddMMyyyy and ".mdb".
    If OverallContext.TpdActive Then
      Id = OverallContext.LocalSetting("TpdDeclarant")
    Else
      Id = PsiContext.CurrentId
    End If
    Dim suggestedFile As String = _
       IO.Path.Combine(initialDirectory, _
                                   Id + "_" + myDate.ToString("ddMMyyyy", CultureInfo.InvariantCulture) + ".mdb")
    Dim fileArchive As String = _
       FileSystem.Prompt.GetFile(suggestedFile, _
                                               Localisation.ResourceManager.GetCaption("SelectArchive"), _
                                               FileSystem.FileType.Access, forWriting)

    'Do not try and archive to the iDEP or iTAP folders
    If Operations.Warnings.WarnProtectedDirectory(fileArchive) Then
      Return Nothing
    End If

    ' A cancelled prompt returns Nothing and leaves the saved path unchanged.
    If fileArchive Is Nothing Then Return Nothing
    thesePreferences.MruArchive = fileArchive
    Return fileArchive

  End Function


  ''' <summary>
  ''' Either list window may be closed, so each actor is refreshed only if it is found.
  ''' </summary>
  Public Shared Sub RefreshHeaderAndArchiveList()
    Dim actor As ListActor = _
       MainWindow.FindActor(GetType(ReturnListActor))
    If actor IsNot Nothing Then
      actor.RefreshList(True)
    End If

    actor = MainWindow.FindActor(GetType(DeArchiveListActor))
    If actor IsNot Nothing Then
      actor.RefreshList(True)
    End If
  End Sub

  ''' <summary>
  ''' The private constructor prevents instances, so all members are called through the class.
  ''' </summary>
  Private Sub New()
  End Sub

End Class


End Namespace
