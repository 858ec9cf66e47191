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

End Class
