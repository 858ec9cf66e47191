Namespace Idep

  ''' <summary>
  ''' The entry controls as the windows use them: a field's value shown in its MaskEntry after the
  ''' program sets it, in the one window designed at another DPI (Register, scaled on load), and
  ''' Yes/No captions in an EnumEntry.
  ''' </summary>
  Public Class ControlsTests

    ''' <summary>
    ''' PT needs registration: Maintenance > Registration, Generate product code. The code shows
    ''' whole in the product code box, and the entry's caption stays its caption.
    ''' </summary>
    <Fact>
    Public Sub GeneratedProductCodeShowsInItsEntry()
      Using s As New Session()
        For Each other As String In {"DK", "SE"}
          Directory.Delete(Path.Combine(s.BaseFolder, other), True)
        Next
        Dim code, shown, caption As String
        Dim fits As Boolean
        s.OnDialog(Of Global.IDEP.Screens.Register)(
          Sub(f)
            Session.FindControl(Of Button)(f, "btnGenerateProductCode").PerformClick()
            Dim entry As EntryControls.MaskEntry = Session.FindControl(Of EntryControls.MaskEntry)(f, "fldProductCode")
            Dim box As TextBox = Session.FindControl(Of TextBox)(entry, "txtField")
            code = CStr(entry.Field.AnyValue)
            shown = box.Text
            caption = entry.Text
            fits = TextRenderer.MeasureText(box.Text, box.Font).Width <= box.ClientSize.Width
            Session.FindControl(Of Button)(f, "btnCancel").PerformClick()
          End Sub)
        s.Run(Sub() s.Menu("Registration"))
        Assert.Matches("^0[0-9A-F]{3}-[0-9A-F]{4}-[0-9A-F]{4}$", code)
        Assert.Equal(code, shown)
        Assert.Equal("Product code", caption)
        Assert.True(fits, "the product code box is too narrow for the code")
      End Using
    End Sub

    ''' <summary>Parties > Set TPD: the Yes/No combo offers "No" and "Yes", without access-key marks.</summary>
    <Fact>
    Public Sub YesNoComboShowsPlainCaptions()
      Using s As New Session()
        Dim shown As String() = Nothing
        s.OnDialog(Of Global.IDEP.Views.TpdDetails)(
          Sub(f)
            Dim entry As EntryControls.EnumEntry = Session.FindControl(Of EntryControls.EnumEntry)(f, "pckTpdSwitch")
            shown = DirectCast(entry.Field, Validation.EnumField).PickList.View.Cast(Of Caching.CacheItem)().Select(Function(i) i.Description).ToArray()
            f.DialogResult = DialogResult.Cancel
          End Sub)
        s.Run(Sub() s.Menu("SetTPD"))
        Assert.Equal({"No", "Yes"}, shown)
      End Using
    End Sub

  End Class

End Namespace
