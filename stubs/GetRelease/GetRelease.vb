' Stand-in for the release installer (GetRelease.exe) that the upgrade site serves and the program
' downloads beside idep.ini into its temporary folder and runs as
'   GetRelease.exe /l LANG /t "BASE" /u     (install the new release)
'   GetRelease.exe /l LANG /t "BASE" /f     (install features)
' There is no release to install here. It records its command line in $STUB_LOG (default
' $TMPDIR/stubs.log); with /u it marks the release installed: the idep.ini it was downloaded with
' becomes <BASE>/<MS>/setup/idep.ini of each member state folder that has a setup folder. Exit code 0.
Module GetRelease

    Function Main(ByVal args As String()) As Integer
        Dim log As String = Environment.GetEnvironmentVariable("STUB_LOG")
        If String.IsNullOrEmpty(log) Then log = Path.Combine(Path.GetTempPath(), "stubs.log")
        File.AppendAllText(log, "GetRelease " & String.Join(" ", args) & Environment.NewLine)
        Dim target As String = Nothing
        For i As Integer = 0 To args.Length - 2
            If args(i) = "/t" Then target = args(i + 1)
        Next
        Dim ini As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "idep.ini")
        If Array.IndexOf(args, "/u") >= 0 AndAlso target IsNot Nothing AndAlso File.Exists(ini) Then
            For Each folder As String In Directory.GetDirectories(target)
                Dim setup As String = Path.Combine(folder, "setup")
                If Directory.Exists(setup) Then File.Copy(ini, Path.Combine(setup, "idep.ini"), True)
            Next
        End If
        Return 0
    End Function

End Module
