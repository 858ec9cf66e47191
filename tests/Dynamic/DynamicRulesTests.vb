' Dynamic.dll's rules for input it can't convert (examples/Dynamic calls the same members).
Public Class DynamicRulesTests

  <Fact>
  Public Sub UnknownCodesGiveUndefinedLeftStopsAtTheEndBadNumbersGiveZero()
    Assert.Equal(Dynamic.Culture.EU.MemberState.Undefined, Dynamic.Culture.EU.ConvertMemberState("XX"))
    Assert.Equal(Dynamic.Culture.EU.MemberState.Undefined, Dynamic.Culture.EU.ConvertMemberState("DKK"))
    Assert.Equal(Dynamic.Culture.EU.Language.Undefined, Dynamic.Culture.EU.ConvertLanguage("E"))
    Assert.Equal("DK", Dynamic.Strings.Utility.Left("DK", 5))
    Assert.Equal(0D, Dynamic.Jalvedor.Alternative.ToDecimal("12,5 kg"))
  End Sub

  ' Slovenia (2007) and Latvia (2014) adopted the euro before Lithuania, marked as a member;
  ' IDEP.exe keeps its own copy of the table (a partner's currency defaults to EUR by it).
  <Fact>
  Public Sub LatviaAndSloveniaAreEuroMembers()
    Assert.True(Dynamic.Culture.EU.IsEmuMember(Dynamic.Culture.EU.MemberState.LV))
    Assert.True(Dynamic.Culture.EU.IsEmuMember(Dynamic.Culture.EU.MemberState.SI))
    Assert.True(Global.Culture.EU.IsEmuMember(Global.Culture.EU.MemberState.LV))
    Assert.True(Global.Culture.EU.IsEmuMember(Global.Culture.EU.MemberState.SI))
  End Sub

End Class
