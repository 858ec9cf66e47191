Imports EH
Imports Localisation
Namespace HelpSupport
'''<summary>Provides support for HTML help</summary>
Public NotInheritable Class Utility
    Private Sub New()
        'Do not allow instantiation
    End Sub
    Private Shared _helpFile As String
    Private Shared _available As Boolean

#Region "Properties"
    Public Shared ReadOnly Property HelpFile() As String
        Get
            Return _helpFile
        End Get
    End Property
#End Region

#Region "Methods"
    'Initialise the Help Support class with the .chm file
    'specified by helpFile
    Public Shared Sub Initialise(ByVal helpFile As String)
        ' Nothing leaves the earlier state untouched.
        If helpFile Is Nothing Then Exit Sub
        _helpFile = helpFile
        ' Availability is based on the original path and does not change if the path is later
        ' redirected to a temp copy.
        _available = IO.File.Exists(_helpFile)
        If _available AndAlso _helpFile.Length > 3 Then
            'Get the location of the help file
            Dim helpRoot As String = IO.Path.GetPathRoot(_helpFile)
            ' This starts as True, so a root that matches no listed drive (for example a network
            ' share path) counts as not fixed and is copied.
            Dim hpRemovable As Boolean = True 'Not known to be on a fixed drive

            'Get the 'default' temp location; the .chm file is copied there if not on a 'fixed' drive
            Dim tempLocation As String = IO.Path.GetTempPath
            Dim tempRoot As String = IO.Path.GetPathRoot(tempLocation)
            ' This stays 0 when the temp root is not among the drives, and then the copy is
            ' skipped.
            Dim tempFree As Long
            Dim drv As IO.DriveInfo
            'Collect the drive info
            For Each drv In IO.DriveInfo.GetDrives
                If drv.Name.Equals(helpRoot, StringComparison.InvariantCultureIgnoreCase) Then
                    hpRemovable = Not (drv.DriveType = IO.DriveType.Fixed)
                End If
                If drv.Name.Equals(tempRoot, StringComparison.InvariantCultureIgnoreCase) Then
                    tempFree = drv.TotalFreeSpace
                End If
            Next
            'Copy the file if it is not on a fixed drive and the temp drive has enough free space
            If hpRemovable AndAlso tempFree > 31400000 Then
                ' The copy needs more than 31,400,000 free bytes on the temp drive. Example:
                ' E:\Help\app.chm becomes app.chm inside the temp folder.
                Dim hpTemp As String = IO.Path.Combine(tempLocation, IO.Path.GetFileName(_helpFile))
                ' A previous copy is reused only when its last-write time equals the source's.
                ' Otherwise CopyFile overwrites it.
                If IO.File.Exists(hpTemp) Then
                    'Previous copy - check for match
                    If IO.File.GetLastWriteTime(hpTemp).Equals(IO.File.GetLastWriteTime(_helpFile)) Then
                        'Use existing file
                        _helpFile = hpTemp
                        Exit Sub
                    End If
                End If
                'Copy the file to the temp folder
                If FileSystem.Utility.CopyFile(_helpFile, hpTemp) Then
                    ' If the copy fails, _helpFile keeps the original path.
                    _helpFile = hpTemp
                End If
            End If
        End If
    End Sub
    'Terminate the Help Support class
    Public Shared Sub Terminate()
        ' State is cleared first, so later help calls find no help even if closing the window
        ' fails.
        _helpFile = Nothing
        _available = False
        Try
            SystemSupport.Utility.KillWindow("HH Parent")
        Catch ex As Exception
            EH.Handler.Report(ex)
            ' Only critical exceptions propagate. Others are reported and dropped.
            If EH.Handler.IsCritical(ex) Then Throw
        End Try
    End Sub

    'Show the help Table of Contents in the parent control
    Public Shared Sub ShowTableOfContents(ByVal parent As Control)
        Try
            ' Unlike ShowHelpTopic, missing help is reported to the user here.
            If Not _available Then
                Message.ShowInformation("NoHelp", _helpFile)
                Exit Sub
            End If
            Help.ShowHelp(parent, _helpFile, HelpNavigator.TableOfContents)
        Catch ex As Exception
            EH.Handler.Ignore(ex)
            If EH.Handler.IsCritical(ex) Then Throw
            Message.ShowInformation("NoHelp", "Table of Contents")
        End Try
    End Sub
    'Check to see if the specified topic exists
    Public Shared Function TopicExists(ByVal topic As String) As Boolean
        Dim loc As String = ResourceManager.GetTopic(topic)
        Return loc IsNot Nothing AndAlso loc.Length > 0
    End Function

    'Bring up a help topic in the parent
    Public Shared Sub ShowHelpTopic(ByVal parent As Control, ByVal topic As String)
        ShowHelpTopic(parent, topic, Nothing)
    End Sub
    Public Shared Sub ShowHelpTopic(ByVal parent As Control, ByVal topic As String, ByVal bookmark As String)
        'Get the page and display it
        Dim helpPage As String = Nothing
        Try
            If topic Is Nothing Then Exit Sub
            ' When help is missing this exits without a message.
            If Not _available Then Exit Sub 'No help available
            Dim loc As String = Localisation.ResourceManager.GetTopic(topic)
            If loc Is Nothing OrElse loc.Length = 0 Then
                'No such topic in Help Manager
                Message.ShowInformation("NoHelp", topic)
                Exit Sub
            End If
            'Work out the page
            If loc.IndexOf(".") >= 0 Then
                ' A location containing a period is used as a full page name. The bookmark is
                ' appended only when no '#' is present: "a.htm" with "b" gives "a.htm#b", and an
                ' existing '#' wins.
                If bookmark Is Nothing Then
                    helpPage = loc
                ElseIf loc.IndexOf("#") >= 0 Then
                    helpPage = loc
                Else
                    helpPage = loc & "#" & bookmark
                End If
            Else
                ' Without a period, ".htm" is added: "intro" gives "intro.htm", and with bookmark
                ' "b" gives "intro.htm#b". "intro#x" with any bookmark gives "intro.htm#x" and
                ' ignores the argument.
                If bookmark Is Nothing Then
                    helpPage = loc & ".htm"
                ElseIf loc.IndexOf("#") >= 0 Then
                    helpPage = loc.Replace("#", ".htm#")
                Else
                    helpPage = loc & ".htm" & "#" & bookmark
                End If
            End If
            If helpPage Is Nothing Then
                Help.ShowHelp(parent, _helpFile, HelpNavigator.Index)
            Else
                Help.ShowHelp(parent, _helpFile, HelpNavigator.Topic, helpPage)
            End If
        Catch ex As Exception
            EH.Handler.Ignore(ex)
            If EH.Handler.IsCritical(ex) Then Throw
            Message.ShowInformation("NoHelp", topic, helpPage)
        End Try
    End Sub
#End Region

End Class
End Namespace
