' Calls Dynamic.dll's public members on inputs of its own and prints what they return:
'   dotnet build examples/Dynamic/DynamicExample.vbproj && mono examples/Dynamic/bin/Debug/net48/DynamicExample.exe
Module Program

    Sub Main()
        ' The codes mix upper and lower case and include one naming no member state and one of
        ' three letters, so the output shows what each conversion gives for them.
        For Each code As String In {"DK", "de", "XX", "DKK"}
            Dim state As EU.MemberState = EU.ConvertMemberState(code)
            ' CInt(state) prints the enum's number, and converting that number back shows whether
            ' it gives the same member state.
            Console.WriteLine("member state {0}: {1} (number {2} is {3}), {4}, currency {5}, EMU {6}", code, state, CInt(state),
                              EU.ConvertMemberState(CInt(state)), EU.NativeMemberStateName(state), EU.CurrencyCode(state), EU.IsEmuMember(state))
        Next
        For Each code As String In {"EN", "da", "xx"}
            Dim language As EU.Language = EU.ConvertLanguage(code)
            Console.WriteLine("language {0}: {1}, code {2}, {3}", code, language, EU.ConvertLanguage(language), EU.NativeLanguageName(language))
        Next
        ' The second call asks for more characters than "DK" has.
        Console.WriteLine("Left(""Intrastat"", 5) = {0}, Left(""DK"", 5) = {1}", Dynamic.Strings.Utility.Left("Intrastat", 5), Dynamic.Strings.Utility.Left("DK", 5))
        ' One input has a decimal point and no unit, the other a decimal comma followed by text.
        Console.WriteLine("ToDecimal(""1234.50"") = {0}, ToDecimal(""12,5 kg"") = {1}", Dynamic.Jalvedor.Alternative.ToDecimal("1234.50"), Dynamic.Jalvedor.Alternative.ToDecimal("12,5 kg"))
        Dim version As New Dynamic.SystemSupport.VersionInfo()
        Console.WriteLine("Dynamic.dll: {0}, version {1} ({2}), year {3}; OS {4}", Dynamic.SystemSupport.VersionInfo.Summary, version.Version, version.CanonicalVersion,
                          version.Year, Dynamic.SystemSupport.VersionInfo.OSVersionShort())
    End Sub

End Module
