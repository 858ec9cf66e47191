Imports System.Reflection

Namespace Idep

  ''' <summary>
  ''' The CN8 browser (jobs 2 and 37) on the shipped Cn8Data (EN, this year and last), started
  ''' through the login dialog's CN8 choice. Every load of the nomenclature reports the error of
  ''' XmlLoadSave.FilterCn8 (CryptoIO's placeholder key); the browser then shows what it loaded.
  ''' </summary>
  Public Class Cn8Tests

    ''' <summary>
    ''' Ticks the login dialog's CN8 choice as the dialog's first messages pass, before the
    ''' harness fills in and confirms the dialog.
    ''' </summary>
    Private Class Cn8AtLogin
      Implements IMessageFilter
      Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        Dim login As Global.IDEP.Views.Login = Application.OpenForms.OfType(Of Global.IDEP.Views.Login)().FirstOrDefault()
        If login IsNot Nothing AndAlso login.IsHandleCreated Then
          login.Cn8Mode = True
          Application.RemoveMessageFilter(Me)
        End If
        Return False
      End Function
    End Class

    ''' <summary>Runs a command of the browser window's own menu (tool bar and context menu).</summary>
    Private Shared Sub Command(ByVal key As String)
      Dim list As CN8.Views.List = Application.OpenForms.OfType(Of CN8.Views.List)().First()
      Dim item As MenuItem = list.ContextMenu.MenuItems.Cast(Of MenuItem)().First(Function(m) TypeOf m Is MenuHandling.MenuItem AndAlso CType(m, MenuHandling.MenuItem).Key = key)
      item.PerformClick()
      Application.DoEvents()
    End Sub

    ''' <summary>The codes (column 0) of the rows the browser window shows.</summary>
    Private Shared Function Codes() As List(Of String)
      Dim grid As Gui.Grid.ListGrid = Application.OpenForms.OfType(Of CN8.Views.List)().First().Grid
      Return Enumerable.Range(0, grid.DataView.Count).Select(Function(i) grid.DataView(i).Row(0).ToString()).ToList()
    End Function

    <Fact(Skip:="Waits for the harness: the session loops back to the login dialog after a CN8 session")>
    Public Sub Cn8ChoiceAtLoginBrowsesTheNomenclature()
      Using s As New Session()
        Application.AddMessageFilter(New Cn8AtLogin())
        s.OnDialog(Of Global.IDEP.Prompting.Views.PromptView)(Sub(p)
                                                                p.SelectedOption = (DateTime.Now.Year - 1).ToString()
                                                                p.DialogResult = DialogResult.OK
                                                              End Sub)
        s.Run("CONSULT", "CONSULT",
          Sub()
            Assert.True(Global.IDEP.Main.Cn8Mode)
            Assert.NotNull(s.Window(Of CN8.Views.List)())
            Dim browser As CN8.Browser = CN8.Browser.Instance
            Assert.Equal(DateTime.Now.Year, browser.Year)
            ' Official text of this year: the new code of the year is there, flagged N.
            Assert.Contains("0105 11 91", Codes())
            ' Hierarchy: only the sections, then back to the full list.
            Command("HierarchicalSearch")
            Assert.True(Codes().All(Function(c) c = ""))
            Assert.Equal(6, Codes().Count)
            Command("HierarchicalSearch")
            ' Self-explanatory text, keyed by the spaced code a line takes with F2.
            Command("ToggleView")
            Assert.Equal("01", Codes()(0))
            Assert.Equal("Pure-bred breeding horses", CN8.Browser.Description("01012100", DateTime.Now.Year, True))
            ' Last year's nomenclature has no 0105 11 91.
            Command("ToggleYear")
            Assert.Equal(DateTime.Now.Year - 1, browser.Year)
            Assert.DoesNotContain("0105 11 91", Codes())
            ' Introductory text is the first text row; chapter texts are keyed chapter * 1000 + 2.
            Assert.StartsWith("Introduction.", CType(browser(CN8.ViewMode.Texts), CN8.Schemas.Cn8Data.TextsDataTable)(0).Text)
            Assert.StartsWith("Chapter 84", browser.GetChapterText(84002D))
          End Sub)
        Assert.True(s.LoggedIn)
        Assert.Contains(s.Messages, Function(m) m.Contains("CN8.Browser.GetRequiredData"))
      End Using
    End Sub

    ''' <summary>The keyword rules FilterCn8 applies to the self-explanatory text (English stemmer).</summary>
    <Fact>
    Public Sub KeywordsKeepOneWordPerStemAndSkipExcludedParts()
      CN8.XmlLoadSave.ConfigureLanguageFeatures(Culture.EU.Language.English)
      Dim keywords As New Hashtable(StringComparer.InvariantCultureIgnoreCase)
      Dim synonyms As New Hashtable(StringComparer.InvariantCultureIgnoreCase) From {{"Cars", "Automobiles"}}
      CN8.XmlLoadSave.LookupKeywords("Live horses (excl. for slaughter) 10% horse", keywords, synonyms, CN8.XmlLoadSave.LookupAction.Browser, 0)
      CN8.XmlLoadSave.LookupKeywords("New motor cars", keywords, synonyms, CN8.XmlLoadSave.LookupAction.Browser, 0)
      Assert.False(keywords.ContainsKey("Slaughter"))
      Assert.Equal("Cars", keywords("Automobiles"))
      Dim droplist As New Hashtable(StringComparer.InvariantCultureIgnoreCase)
      CN8.XmlLoadSave.FilterKeywords(keywords, droplist)
      ' "Horses" and "Horse" share a stem: the shorter stays.
      Assert.True(droplist.ContainsKey("Horses"))
      Assert.False(droplist.ContainsKey("Horse"))
    End Sub

  End Class

End Namespace
